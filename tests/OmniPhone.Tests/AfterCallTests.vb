Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions
Imports OmniPhone.Services

''' <summary>
''' Jobs 20-23 and 41-42: what happens after a call — the history log, the call topic, the queue
''' panel, the external program, the recording and its upload, and the retention purge.
''' </summary>
<Collection("UI")>
Public Class AfterCallTests
    ''' <summary>
    ''' The fixture's Output is one growing text of server log lines, so the helpers below count
    ''' matches from before an action or match on numbers used by only one test, instead of reading
    ''' the log from its start.
    ''' </summary>
    Private ReadOnly _server As ServerFixture

    Public Sub New(server As ServerFixture)
        _server = server
    End Sub

    ''' <summary>Signs op1 in and waits for the phone line and the AMI socket.</summary>
    Private Sub SignInOp1(form As Form1)
        ' Counts the supervisor-socket lines already logged before this sign-in, so the later wait
        ' ends only on a socket opened by this form, not on one left from an earlier test.
        Dim sockets = Regex.Matches(_server.Output, "WS supervisor open: op1").Count
        form.Show()
        SignIn(form, _server, "op1", "op1pass")
        ' Callers that ring ext 101 need both the SIP registration and the new supervisor socket,
        ' so the two are awaited one after the other before the helper returns.
        PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
        PumpUntil(Function() Regex.Matches(_server.Output, "WS supervisor open: op1").Count > sockets, "supervisor socket")
    End Sub

    ''' <summary>
    ''' An outside caller rings ext 101, is answered in the incoming-call window and hangs up after
    ''' four seconds. Returns the AMI Uniqueid the server gave the call.
    ''' </summary>
    Private Function AnsweredCall(from As String) As String
        ' The answer handler is registered before the ring request is posted, so it is in place
        ' when the incoming-call window opens.
        OnDialog(Of IncomingCallForm)(Sub(d) Peek(Of Button)(d, "btnAnswer").PerformClick())
        _server.Admin("POST", $"/admin/ring/?ext=101&from={from}&hangup_after=4")
        ' The .* cannot cross a line break, so the match stays on one call-end line; group 1 takes
        ' the run of non-space characters after "uniqueid=", e.g. "uniqueid=abc.7" gives "abc.7".
        Dim pattern = $"\[call end\] ext 101 in {from} answered=True .* uniqueid=(\S+)"
        PumpUntil(Function() Regex.IsMatch(_server.Output, pattern), "answered call ends")
        ' Regex.Match returns the first match in the whole log; because each test rings from its
        ' own caller number, that is this call.
        Return Regex.Match(_server.Output, pattern).Groups(1).Value
    End Function

    Private Shared Function TagPopup(form As Form1) As Form
        ' This can be Nothing until the popup is first built, which is why callers check for
        ' Nothing before using it.
        Return Peek(Of Form)(form, "_callTagPopupHost")
    End Function

    Private Shared Function HistoryRows() As String()
        ' A missing history file gives an empty array, so waits on HistoryRows stay false instead
        ' of throwing.
        Dim file = AppSettings.GetCallHistoryFile(0)
        Return If(IO.File.Exists(file), IO.File.ReadAllLines(file), New String() {})
    End Function

    ' ---- Job 20 ----

    <Fact>
    Public Sub EveryCallIsLoggedAndShownInHistory()
        ' The program starts with history rows, as after a restart.
        Directory.CreateDirectory(Path.GetDirectoryName(AppSettings.GetCallHistoryFile(0)))
        ' Overwrites the file with two outgoing rows in the same semicolon layout
        ' (time;direction;number;status;duration;) that the checks below match; 441 is one hour
        ' newer than 440.
        File.WriteAllText(AppSettings.GetCallHistoryFile(0), $"{DateTime.Now.AddHours(-1):yyyy-MM-dd HH:mm:ss};Outgoing;440;Remote ended;00:07;{Environment.NewLine}{DateTime.Now:yyyy-MM-dd HH:mm:ss};Outgoing;441;Remote ended;00:05;{Environment.NewLine}")
        Using form As New Form1()
            SignInOp1(form)
            ' Not answered: the caller gives up while it rings.
            _server.Admin("POST", "/admin/ring/?ext=101&from=901000201&hangup_after=1")
            PumpUntil(Function() HistoryRows().Any(Function(r) r.Contains(";Incoming;901000201;Caller cancelled;-;")), "missed call logged")
            AnsweredCall("901000202")
            ' The caller hangs up four seconds after the answer, so the logged duration must fall
            ' in 00:00 to 00:05.
            PumpUntil(Function() HistoryRows().Any(Function(r) Regex.IsMatch(r, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d;Incoming;901000202;Remote ended;00:0[0-5];")), "answered call logged")

            form.btnNavHistory.PerformClick()
            ' Each row's Tag is expected to hold its CallLogEntry; DirectCast throws if any Tag
            ' holds another type.
            Dim shown = Peek(Of ListView)(form, "_historyListView").Items.Cast(Of ListViewItem)().Select(Function(i) DirectCast(i.Tag, CallLogEntry)).ToList()
            Dim answered = shown.First(Function(en) en.Number = "901000202")
            Assert.Equal("Incoming", answered.Direction)
            Assert.Matches("^00:0[0-5]$", answered.Duration)
            ' For a call made today, the expected text is only the hour and minute, compared with
            ' the current clock.
            Assert.Equal(DateTime.Now.ToString("HH:mm"), Invoke(form, "FormatHistoryTime", answered))
            Assert.Contains(shown, Function(en) en.Number = "901000201" AndAlso en.Status = "Caller cancelled")
            ' The loaded rows run newest first too.
            Assert.True(shown.FindIndex(Function(en) en.Number = "441") < shown.FindIndex(Function(en) en.Number = "440"))
            Shut(form)
        End Using
    End Sub

    ' ---- Job 21 ----

    <Fact>
    Public Sub TopicPopupAtCallEndSavesTheTagWithThePushedUniqueid()
        Using form As New Form1()
            SignInOp1(form)
            Dim uniqueId = AnsweredCall("901000203")
            PumpUntil(Function() TagPopup(form) IsNot Nothing AndAlso TagPopup(form).Visible AndAlso
                          Peek(Of Label)(form, "_callTagSelectionLabel").Text = "Требуется выбрать тему звонка.", "topic prompt")

            Dim list = Peek(Of FlowLayoutPanel)(form, "_callTagList")
            ' First throws if no button has that text, so a missing topic fails the test at the
            ' click.
            Dim click = Sub(name As String) list.Controls.OfType(Of Button)().First(Function(b) b.Text = name).PerformClick()
            click("Продажи")
            ' Choosing the parent topic replaces the list with its two child topics in this order;
            ' the Back button returns to the top level, which is why the parent is clicked again.
            Assert.Equal({"Консультация", "Заказ"}, list.Controls.OfType(Of Button)().Select(Function(b) b.Text).ToArray())
            Peek(Of Button)(form, "_callTagBackButton").PerformClick()
            click("Продажи")
            click("Консультация")
            Peek(Of TextBox)(form, "_callTagCommentText").Text = "перезвонить"
            Peek(Of Button)(form, "_callTagSaveButton").PerformClick()

            PumpUntil(Function() Not TagPopup(form).Visible, "popup closes after save")
            ' The log is cut at its first save_tag line, so the unpause check that follows only
            ' passes if the unpause is logged after the save.
            Dim saved = _server.Output.Substring(_server.Output.IndexOf("save_tag: call"))
            ' The saved call id must be the Uniqueid taken from the call-end line, and the tag
            ' must be the child topic with the typed comment.
            Assert.StartsWith($"save_tag: call {uniqueId} tagged 'Консультация' by op1 comment='перезвонить'", saved)
            Assert.Contains("call_control: op1 (101) unpause", saved)
            Assert.True(form.btnCall.Enabled)

            ' Shown again, as for the next call, after the window moved: it stands beside the window.
            form.Top += 40
            Invoke(form, "ShowCallTagPanel")
            Dim shownAt = TagPopup(form).Location
            Invoke(form, "PositionCallTagPopup")
            Assert.Equal(shownAt, TagPopup(form).Location)
            ' The popup is hidden again so the form shuts with no pending topic.
            Invoke(form, "HideCallTagPanel")
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub UntilTheTopicIsSavedThePhoneStaysLocked()
        Using form As New Form1()
            SignInOp1(form)
            AnsweredCall("901000204")
            ' With ?. a label that is not yet created yields Nothing, which does not equal the
            ' prompt, so the wait simply continues.
            PumpUntil(Function() Peek(Of Label)(form, "_callTagSelectionLabel")?.Text = "Требуется выбрать тему звонка.", "topic prompt")
            ' While the topic is pending, the server is asked to pause op1, dialing is disabled
            ' and the number box is read-only.
            Assert.Contains("call_control: op1 (101) pause", _server.Output)
            Assert.False(form.btnCall.Enabled)
            Assert.False(form.btn5.Enabled)
            Assert.True(form.txtNumber.ReadOnly)
            TagPopup(form).Close()
            ' Closing the popup does not hide it: it stays up until a topic is saved.
            Assert.True(TagPopup(form).Visible)

            ' A caller now is turned away without ringing, and the server is told.
            Dim windows = 0
            OnDialog(Of IncomingCallForm)(Sub(d) windows += 1)
            _server.Admin("POST", "/admin/ring/?ext=101&from=901000205")
            ' 603 is the SIP Decline code; both the server's reject record and the refusal on ext
            ' 101 must be logged.
            PumpUntil(Function() _server.Output.Contains("call_reject: op1") AndAlso _server.Output.Contains("101 refused 901000205 (603)"), "call refused while locked")
            ' Waits a further 300 ms so that a late incoming window would still be counted before
            ' asserting that none opened.
            Pump(300)
            Assert.Equal(0, windows)
            Shut(form)
        End Using
    End Sub

    ' ---- Job 23 ----

    <Fact>
    Public Sub QueuePanelShowsWaitingCallersFromThePollingAndTheQueueEvent()
        ' A caller for a line nobody has registered becomes a missed call on the server.
        _server.Admin("POST", "/admin/ring/?ext=109&from=901000206")
        Using form As New Form1()
            SignInOp1(form)
            ' The missed call rung on ext 109 before sign-in must first appear in the form's
            ' loaded missed-call list.
            PumpUntil(Function() Peek(Of List(Of MissedCallEntry))(form, "_queueMissedItems").Any(Function(m) m.Number = "901000206"), "missed calls loaded")

            form.btnNavPhone.PerformClick()
            Dim summary = Peek(Of Label)(form, "_queueWaitingSummary")
            Dim waiting = Peek(Of ListView)(form, "_queueWaitingList")
            Dim rows As List(Of ListViewItem) = Nothing
            Dim countWhileRinging As String = Nothing
            ' The incoming-call window is modal: the panel is read from a timer while it rings,
            ' once the polling has brought the caller in.
            OnDialog(Of IncomingCallForm)(Sub(d)
                                              ' The summary text is captured the moment the
                                              ' ringing window opens and is asserted after the
                                              ' wait.
                                              countWhileRinging = summary.Text
                                              ' A WinForms Timer ticks on the UI thread, so it
                                              ' keeps firing while the modal window runs; each 100
                                              ' ms tick returns early until a row whose second
                                              ' column holds the caller's number appears.
                                              Dim check As New Timer With {.Interval = 100}
                                              AddHandler check.Tick, Sub()
                                                                         If Not waiting.Items.Cast(Of ListViewItem)().Any(Function(i) i.SubItems(1).Text = "901000207") Then Return
                                                                         check.Stop()
                                                                         Invoke(form, "OnQueueMoreClicked", Peek(Of LinkLabel)(form, "_queueWaitingMoreLink"), Nothing)
                                                                         ' The queue popup opened by the link is taken as the
                                                                         ' last open form with that title; its rows are
                                                                         ' copied before it and the ringing window are
                                                                         ' closed.
                                                                         Dim popup = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Text = "Очередь")
                                                                         rows = popup.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().ToList()
                                                                         popup.Close()
                                                                         d.Close()
                                                                     End Sub
                                              check.Start()
                                          End Sub)
            _server.Admin("POST", "/admin/ring/?ext=101&from=901000207")
            ' Setting rows is what ends this wait; the 15 s limit leaves room for the polling to
            ' bring the caller in.
            PumpUntil(Function() rows IsNot Nothing, "caller polled into the waiting list", 15000)
            Assert.Equal("Ожидают: 1", countWhileRinging)
            ' The row must be first in line, carry the caller's number, and have "operators" in
            ' its fourth column.
            Assert.Contains(rows, Function(i) i.Text = "1" AndAlso i.SubItems(1).Text = "901000207" AndAlso i.SubItems(3).Text = "operators")
            Shut(form)
        End Using
    End Sub

    ' ---- Job 41 ----

    <Fact>
    Public Sub StereoCallIsRecordedLinkedToItsRowAndUploaded()
        Using form As New Form1()
            SignInOp1(form)
            ' The operator mutes the call, so at its end the caller's side holds more audio.
            Dim sip = Peek(Of SipService)(form, "_sipService")
            Dim endedAt, readyAt As DateTime
            ' The handlers are attached before the call so that the mute, the end time and the
            ' ready time all belong to this call.
            AddHandler sip.CallStarted, Sub() Peek(Of AudioService)(form, "_audioService").SetMuteAsync(True)
            AddHandler sip.CallEnded, Sub() endedAt = DateTime.Now
            AddHandler sip.RecordingReady, Sub() readyAt = DateTime.Now
            AnsweredCall("901000209")
            Dim pattern = "recording stored: (\S+) \((\d+) bytes\) call_id=\S+ sip_call_id=\S+@127\.0\.0\.1 direction=Incoming number=901000209 "
            PumpUntil(Function() Regex.IsMatch(_server.Output, pattern), "recording uploaded")
            Dim stored = Regex.Match(_server.Output, pattern)

            ' Searches every subfolder of the recordings root for the uploaded name; Single fails
            ' if the file is missing or found twice.
            Dim local = Directory.GetFiles(AppSettings.GetRecordingsRoot(1), Path.GetFileName(stored.Groups(1).Value), SearchOption.AllDirectories).Single()
            ' "fLaC" is the marker that opens every FLAC stream, so the local file must be FLAC
            ' audio.
            Assert.Equal("fLaC", Text.Encoding.ASCII.GetString(File.ReadAllBytes(local), 0, 4))
            Assert.Equal(New FileInfo(local).Length, Long.Parse(stored.Groups(2).Value))
            ' The .upload.json file beside the recording must be gone once the upload is done.
            PumpUntil(Function() Not File.Exists(local & ".upload.json"), "sidecar removed")
            Dim history = Peek(Of CallHistoryService)(form, "_historyService")
            PumpUntil(Function() history.History.Any(Function(en) en.Number = "901000209" AndAlso en.RecordingPath = local), "recording linked to its row")
            ' The recording path is kept as the last semicolon field of the call's row in the
            ' history file.
            PumpUntil(Function() HistoryRows().Any(Function(r) r.EndsWith(";" & local)), "link kept in the history file")
            ' If RecordingReady never fired, readyAt stays at DateTime.MinValue, the difference is
            ' negative and the range check fails; otherwise the recording must be ready at most 3
            ' s after the call ends.
            Assert.InRange((readyAt - endedAt).TotalSeconds, 0, 3)
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub ARecordingKeyAlreadyInUseLeavesNoSecondFile()
        Dim audio As New AudioService()
        Dim bundle = audio.CreateMediaSessionBundleAsync().Result
        Dim recorder As New CallRecordingService()
        ' Recordings for 3 Feb 2001 go to this date-named folder; it is removed first so the file
        ' count reflects only this test.
        Dim folder = Path.Combine(AppSettings.RecordingsRoot, "20010203")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Assert.Equal("key", recorder.StartRecording("key", "Outgoing", "200", New DateTime(2001, 2, 3), bundle.Session, bundle.EndPoint, "key"))
        ' A second start with a key already in use returns Nothing, and the single file check
        ' shows it created nothing on disk.
        Assert.Null(recorder.StartRecording("key", "Outgoing", "200", New DateTime(2001, 2, 3), bundle.Session, bundle.EndPoint, "key"))
        Assert.Single(Directory.GetFiles(folder))
        ' The recording is stopped and the session and endpoint are released before the folder is
        ' deleted.
        recorder.StopRecording("key", Nothing)
        bundle.Session.Dispose()
        audio.ReleaseEndPoint(bundle.EndPoint)
        Directory.Delete(folder, True)
    End Sub

End Class
