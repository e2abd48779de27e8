Imports System.IO
Imports System.Net.Http
Imports Microsoft.Win32
Imports OmniPhone.Services

''' <summary>
''' Jobs 37-40, 42 and 52-60: history and recordings, settings, integration, notification sounds,
''' window modes, update check, About, Exit and the status banner, driven through the main form.
''' </summary>
<Collection("UI")>
Public Class AppTests
    Implements IDisposable

    ''' <summary>
    ''' Fixture shared across the "UI" collection; its Output keeps everything the server has
    ''' printed so far, and Admin sends control requests, whose reply text some tests search.
    ''' </summary>
    Private ReadOnly _server As ServerFixture
    ''' <summary>
    ''' The tests write rows into this history file and expect Form1 to list them, so Cleanup must
    ''' remove it for each test to start with an empty history.
    ''' </summary>
    Private ReadOnly _historyFile As String = AppSettings.GetCallHistoryFile(0)
    Private ReadOnly _recordings As String = AppSettings.GetRecordingsRoot(0)

    ''' <summary>
    ''' xUnit builds a new instance for every test and disposes it afterwards, so Cleanup runs both
    ''' before and after each test, and a test that fails part-way still leaves no files or registry
    ''' values behind.
    ''' </summary>
    Public Sub New(server As ServerFixture)
        _server = server
        Cleanup()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cleanup()
    End Sub

    ''' <summary>Removes the history, recordings and settings these tests write.</summary>
    Private Sub Cleanup()
        ' Directory.Delete throws on a missing folder, hence the Exists guards; the True argument
        ' removes the per-day folders and every recording inside them.
        If File.Exists(_historyFile) Then File.Delete(_historyFile)
        If Directory.Exists(_recordings) Then Directory.Delete(_recordings, True)
        ' CreateSubKey opens the key or creates it, and DeleteValue with False ignores names that
        ' are absent, so a clean registry needs no special case.
        Using key = Registry.CurrentUser.CreateSubKey(AppSettings.RegistryPath)
            ' Every setting that a test in this class saves is listed here, so the next test and
            ' the next Form1 read their defaults again; a setting added to these tests must be
            ' added to this list too.
            For Each name In {"Ringtone", "RecordingRetentionDays", "CallHistoryRetentionDays", "MicrophoneIndex", "SpeakerIndex",
                              "ExternalAppPath", "ExternalAppArgs", "ExternalAppEnabled", "ExternalAppTrigger", "NotificationSoundEnabled",
                              "CallEndedSoundEnabled", "FreeWindowModeEnabled", "AlwaysOnTopEnabled", "WindowWidth", "WindowHeight", "WindowExpandedWidth"}
                key.DeleteValue(name, False)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The folder is created first because WriteAllLines fails on a missing directory; the whole
    ''' file is replaced, so each call sets the full history.
    ''' </summary>
    Private Sub WriteHistory(ParamArray lines As String())
        Directory.CreateDirectory(Path.GetDirectoryName(_historyFile))
        File.WriteAllLines(_historyFile, lines)
    End Sub

    ''' <summary>
    ''' Matches the time column of a history row: 24-hour clock, whole seconds only, so any
    ''' milliseconds in the value are dropped (12:00:00.400 becomes 12:00:00).
    ''' </summary>
    Private Shared Function Stamp(time As DateTime) As String
        Return time.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>A call_*.flac named as CallRecordingService names it, started at the given time.</summary>
    Private Function WriteRecording(startedAt As DateTime) As String
        ' The day folder comes from the start time, and the file name keeps milliseconds plus a
        ' fresh GUID, so two recordings that start in the same millisecond still get distinct
        ' paths, e.g. a start at 11:58:30.000 gives call_<day>_115830_000_<guid>.flac.
        Dim folder = Path.Combine(_recordings, startedAt.ToString("yyyyMMdd"))
        Directory.CreateDirectory(folder)
        Dim file = Path.Combine(folder, $"call_{startedAt:yyyyMMdd_HHmmss_fff}_{Guid.NewGuid():N}.flac")
        ' The tests that use these files only compare their paths and check that they exist; the
        ' bytes just make the file non-empty.
        IO.File.WriteAllBytes(file, {&H66, &H4C, &H61, &H43})
        Return file
    End Function

    ''' <summary>Runs action on the first open form that matches, as soon as it shows.</summary>
    Private Shared Sub WhenForm(match As Func(Of Form, Boolean), action As Action(Of Form))
        ' A WinForms timer ticks on the UI thread only while messages are pumped, which a modal
        ' dialog's own loop does, so the watcher fires even while the code that opened the dialog
        ' is blocked in it.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   ' Only visible forms count, so the action never runs on a form
                                   ' that has been created but not yet shown.
                                   Dim found = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso match(f))
                                   If found Is Nothing Then Return
                                   ' Stopping and disposing before the action means it runs
                                   ' exactly once, even if the action pumps messages while it
                                   ' closes the form.
                                   timer.Stop()
                                   timer.Dispose()
                                   action(found)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Closes the next MessageBox (a Form under Mono) and hands back its text.</summary>
    Private Shared Function NextMessageBox() As Func(Of String)
        ' The closure's text stays Nothing until the box has been seen and closed, so callers poll
        ' the returned function; it must be armed before the click that opens the box, because
        ' that click blocks until the box closes.
        Dim text As String = Nothing
        WhenForm(Function(f) f.GetType().Name = "MessageBoxForm",
                 Sub(f)
                     text = Peek(Of String)(f, "msgbox_text")
                     f.Close()
                 End Sub)
        Return Function() text
    End Function

    Private Shared Function HistoryList(form As Form1) As ListView
        ' Every history test goes through this ListView, so a renamed field breaks them all in one
        ' place.
        Return Peek(Of ListView)(form, "_historyListView")
    End Function

    Private Shared Sub ClickHistoryRow(form As Form1, item As ListViewItem, button As Rectangle)
        ' Aims at the centre of the button rectangle so that the form's MouseUp hit test lands on
        ' the button, e.g. a rectangle at X 300, width 24 gives a click at X 312.
        Dim center = New Point(button.X + button.Width \ 2, button.Y + button.Height \ 2)
        ' A left click with a click count of 1 and no wheel delta is passed straight to the form's
        ' MouseUp handler.
        Invoke(form, "History_MouseUp", HistoryList(form), New MouseEventArgs(MouseButtons.Left, 1, center.X, center.Y, 0))
    End Sub

    <Fact>
    Public Sub HistoryListsCallsByDayAndFilterAndSearchNarrowThem()
        Dim now = DateTime.Now
        ' Rows are time;direction;number;result;duration; the one from three days ago must land
        ' alone in the second group and the two from now in the first.
        WriteHistory($"{Stamp(now.AddDays(-3))};Incoming;901110001;Missed;-;",
                     $"{Stamp(now)};Outgoing;901110002;Answered;00:42;",
                     $"{Stamp(now)};Incoming;901110003;Answered;01:30;")
        Using form As New Form1()
            form.Show()
            form.btnNavHistory.PerformClick()
            Dim list = HistoryList(form)
            Assert.Equal(3, list.Items.Count)
            Assert.Equal({"Сегодня", "Ранее"}, list.Groups.Cast(Of ListViewGroup)().Select(Function(g) g.Header))
            Assert.Equal("901110001", list.Groups(1).Items.Cast(Of ListViewItem)().Single().Text)

            ' Setting SelectedItem runs the filter at once; only the two incoming rows remain, and
            ' they are sorted before comparing because their display order is not under test.
            form.cmbHistoryFilter.SelectedItem = "Входящие"
            Assert.Equal({"901110001", "901110003"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(t) t))
            ' The search acts on top of the direction filter: among the incoming rows only
            ' 901110003 contains "0003".
            Peek(Of TextBox)(form, "_historySearchBox").Text = "0003"
            Assert.Equal("901110003", list.Items.Cast(Of ListViewItem)().Single().Text)
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub HistoryCallButtonCallsTheNumberBack()
        ' The number is stored without a country code; the assertion below expects 998 to be
        ' prepended when it is dialled, giving 998901234567 at the PBX.
        WriteHistory($"{Stamp(DateTime.Now)};Incoming;901234567;Answered;00:10;")
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            ' The call button only reaches the PBX once the form has registered, so the click
            ' waits for that first.
            PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
            form.btnNavHistory.PerformClick()
            Dim item = HistoryList(form).Items(0)
            ClickHistoryRow(form, item, CType(Invoke(form, "GetHistoryCallButtonBounds", item), Rectangle))
            PumpUntil(Function() _server.Output.Contains("101 -> 998901234567"), "call back at the PBX")
            ' The hang-up task is not awaited; the test polls HasActiveCall instead so that later
            ' tests start with a free line.
            Peek(Of SipService)(form, "_sipService").HangupAsync()
            PumpUntil(Function() Not Peek(Of SipService)(form, "_sipService").HasActiveCall, "hang-up")
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub PlayButtonOpensThePlayerOnThatCallsRecording()
        ' The row's time is the call's end; the recording started a duration earlier.
        ' Midday keeps the call and its recording in one day's folder.
        Dim ended = DateTime.Today.AddHours(12)
        ' With the 01:30 duration, this file starts exactly one duration before the row's end
        ' time; the second file, 30 minutes earlier, is far outside any match window.
        Dim recording = WriteRecording(ended.AddSeconds(-90))
        WriteRecording(ended.AddMinutes(-30))
        WriteHistory($"{Stamp(ended)};Incoming;901234567;Answered;01:30;")
        Using form As New Form1()
            form.Show()
            form.btnNavHistory.PerformClick()
            Dim item = HistoryList(form).Items(0)
            ' The rectangle comes from the form itself, so the click follows whatever layout the
            ' row is drawn with.
            Dim play = CType(Invoke(form, "GetHistoryPlayButtonBounds", item, True), Rectangle)
            ' Under Mono the player has no Media Foundation: it opens and shows its own error.
            Dim message = NextMessageBox()
            ClickHistoryRow(form, item, play)
            ' Read straight after the click, so the player field is expected to be set
            ' synchronously by the click handler.
            Dim player = Peek(Of RecordingPlayerForm)(form, "_recordingPlayer")
            Assert.Equal(recording, Peek(Of String)(player, "_filePath"))
            PumpUntil(Function() message() IsNot Nothing, "player error")
            Assert.StartsWith("Ошибка: ", message())
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub HistoryContextMenuCopiesTheNumber()
        WriteHistory($"{Stamp(DateTime.Now)};Outgoing;901555666;Answered;00:05;")
        Using form As New Form1()
            form.Show()
            form.btnNavHistory.PerformClick()
            Dim list = HistoryList(form)
            ' The first context-menu item acts on the selected row, so a row is selected before
            ' the item is clicked.
            list.Items(0).Selected = True
            list.ContextMenuStrip.Items(0).PerformClick()
            Assert.Equal("901555666", Clipboard.GetText())
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndReadBackAtTheNextStart()
        ' Only the path is saved and compared afterwards; the file itself is never created.
        Dim ringtone = Path.Combine(Path.GetTempPath(), "omniphone-ring.wav")
        Using form As New Form1()
            form.Show()
            ' OnDialog is armed before the menu click that opens the dialog; the empty device
            ' lists are also why _micIndex reads back as -1 after saving.
            OnDialog(Of SettingsForm)(Sub(dialog)
                                          Assert.Equal(0, Peek(Of ComboBox)(dialog, "cmbMicrophones").Items.Count)
                                          Assert.Equal(0, Peek(Of ComboBox)(dialog, "cmbSpeakers").Items.Count)
                                          Peek(Of Button)(dialog, "btnTabRecording").PerformClick()
                                          Assert.True(Peek(Of Panel)(dialog, "pnlRecording").Visible)
                                          Assert.False(Peek(Of Panel)(dialog, "pnlAudio").Visible)
                                          dialog.RingtonePath = ringtone
                                          Peek(Of NumericUpDown)(dialog, "nudRecordingRetentionDays").Value = 20
                                          Peek(Of NumericUpDown)(dialog, "nudHistoryRetentionDays").Value = 10
                                          Peek(Of Button)(dialog, "btnSave").PerformClick()
                                      End Sub)
            form.mnuSettings.PerformClick()
            Shut(form)
        End Using
        ' This second instance is never shown, so the values it holds must come from what the
        ' first one stored, through the registry values that Cleanup clears.
        Using form As New Form1()
            Assert.Equal(ringtone, Peek(Of String)(form, "_ringtonePath"))
            Assert.Equal(20, Peek(Of Integer)(form, "_recordingRetentionDays"))
            Assert.Equal(10, Peek(Of Integer)(form, "_callHistoryRetentionDays"))
            Assert.Equal(-1, Peek(Of Integer)(form, "_micIndex"))
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub SavingAShorterRetentionPurgesOldRecordingsAndHistory()
        ' Creation time and write time are both set ten days back, so the file is over the new
        ' five-day limit whichever of the two times the purge looks at.
        Dim old = DateTime.Now.AddDays(-10)
        Dim oldRecording = WriteRecording(old)
        File.SetCreationTime(oldRecording, old)
        File.SetLastWriteTime(oldRecording, old)
        Dim newRecording = WriteRecording(DateTime.Now.AddMinutes(-1))
        WriteHistory($"{Stamp(old)};Incoming;901000010;Missed;-;",
                     $"{Stamp(DateTime.Now)};Incoming;901000011;Answered;00:30;")
        Using form As New Form1()
            form.Show()
            form.btnNavHistory.PerformClick()
            ' Both rows are present before saving, which shows that it is the save with the
            ' shorter retention that purges them, not loading the form.
            Assert.Equal(2, HistoryList(form).Items.Count)
            OnDialog(Of SettingsForm)(Sub(dialog)
                                          Peek(Of NumericUpDown)(dialog, "nudRecordingRetentionDays").Value = 5
                                          Peek(Of NumericUpDown)(dialog, "nudHistoryRetentionDays").Value = 5
                                          Peek(Of Button)(dialog, "btnSave").PerformClick()
                                      End Sub)
            form.mnuSettings.PerformClick()
            Assert.False(File.Exists(oldRecording))
            Assert.True(File.Exists(newRecording))
            Assert.Equal("901000011", HistoryList(form).Items.Cast(Of ListViewItem)().Single().Text)
            ' Column 2 of a row is the number, so the file on disk must also keep only the recent
            ' row.
            Assert.Equal("901000011", File.ReadAllLines(_historyFile).Single().Split(";"c)(2))
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub IntegrationAppIsSavedAndStartedWhenACallIsAnswered()
        ' A GUID makes the marker unique to this run; the script creates it when it runs, which is
        ' how the test sees that the app was started.
        Dim marker = Path.Combine(Path.GetTempPath(), $"omniphone-crm-{Guid.NewGuid():N}")
        Dim script = marker & ".sh"
        File.WriteAllText(script, $"#!/bin/sh{vbLf}echo started > '{marker}'{vbLf}")
        ' On Unix a script has to be executable before it can be started as a process.
        Process.Start("chmod", $"+x ""{script}""").WaitForExit()
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
            OnDialog(Of IntegrationForm)(Sub(dialog)
                                             Peek(Of TextBox)(dialog, "txtPath").Text = script
                                             ' Index 1 is the trigger that this test expects to
                                             ' fire when a call is answered.
                                             Peek(Of ComboBox)(dialog, "cmbTrigger").SelectedIndex = 1
                                             Peek(Of Button)(dialog, "btnSave").PerformClick()
                                         End Sub)
            form.mnuFile.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Интеграция").PerformClick()
            Assert.Equal(script, SettingsHelper.LoadExternalAppPath())
            Assert.True(SettingsHelper.LoadExternalAppEnabled())

            ' The answer handler is armed before the ring; the caller hangs up three seconds
            ' later, and the test waits for that too, so the next test does not find a call still
            ' up.
            OnDialog(Of IncomingCallForm)(Sub(dialog) Peek(Of Button)(dialog, "btnAnswer").PerformClick())
            _server.Admin("POST", "/admin/ring/?ext=101&from=901234567&hangup_after=3")
            PumpUntil(Function() File.Exists(marker), "external app on answer")
            PumpUntil(Function() Not Peek(Of SipService)(form, "_sipService").HasActiveCall, "caller hangs up")
            Shut(form)
        End Using
        ' Deleted only after the form has closed, since the marker is written by a separate
        ' process.
        File.Delete(marker)
        File.Delete(script)
    End Sub

    <Fact>
    Public Sub NotificationSoundChoicesAreSavedAndReadBack()
        Using form As New Form1()
            form.Show()
            OnDialog(Of NotificationForm)(Sub(dialog)
                                              ' Only the ringing-sound box is cleared, so the
                                              ' call-ended sound must keep its default of on after
                                              ' the restart.
                                              Peek(Of CheckBox)(dialog, "chkSound").Checked = False
                                              Peek(Of Button)(dialog, "btnSave").PerformClick()
                                          End Sub)
            form.mnuFile.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Уведомления").PerformClick()
            Assert.False(Peek(Of Boolean)(form, "_notificationSoundEnabled"))
            Shut(form)
        End Using
        Using form As New Form1()
            Assert.False(Peek(Of Boolean)(form, "_notificationSoundEnabled"))
            Assert.True(Peek(Of Boolean)(form, "_callEndedSoundEnabled"))
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub FreeModeAndAlwaysOnTopAndWindowSizeAreRemembered()
        Using form As New Form1()
            form.Show()
            ' The window starts fixed-size; free mode makes it sizeable, and the second menu item
            ' sets TopMost.
            Assert.Equal(FormBorderStyle.FixedSingle, form.FormBorderStyle)
            Peek(Of ToolStripMenuItem)(form, "_mnuFreeWindowMode").PerformClick()
            Peek(Of ToolStripMenuItem)(form, "_mnuAlwaysOnTop").PerformClick()
            Assert.Equal(FormBorderStyle.Sizable, form.FormBorderStyle)
            Assert.True(form.TopMost)
            form.btnNavHistory.PerformClick()
            ' Resized while History is open, so the width saved is the expanded width; DoEvents
            ' lets the resize handlers record it before the form closes.
            form.Size = New Size(form.Width + 60, form.Height + 40)
            Application.DoEvents()
            Dim size = form.Size
            Shut(form)
            Using reopened As New Form1()
                reopened.Show()
                Application.DoEvents()
                Assert.Equal(FormBorderStyle.Sizable, reopened.FormBorderStyle)
                Assert.True(reopened.TopMost)
                ' Height is restored at once, but the width only matches after History is opened
                ' again, because the expanded width is remembered apart from the collapsed one.
                Assert.Equal(size.Height, reopened.Height)
                reopened.btnNavHistory.PerformClick()
                Assert.Equal(size.Width, reopened.Width)
                Shut(reopened)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NavigationAndCloseItemCollapseAndExpandTheRightPanel()
        Using form As New Form1()
            form.Show()
            ' Opening a view widens the form, clicking the same view's button again collapses it
            ' back to exactly this width, and clicking a different view's button only switches
            ' views.
            Dim collapsed = form.Width
            Assert.False(form.pnlRight.Visible)
            form.btnNavHistory.PerformClick()
            Assert.True(form.pnlRight.Visible)
            Assert.True(form.Width > collapsed)
            form.btnNavContacts.PerformClick()
            Assert.True(form.pnlViewContacts.Visible)
            form.btnNavContacts.PerformClick()
            Assert.False(form.pnlRight.Visible)
            Assert.Equal(collapsed, form.Width)
            form.btnNavHistory.PerformClick()
            form.mnuCloseView.PerformClick()
            Assert.False(form.pnlRight.Visible)
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateCheckAnswersNoUpdateServerErrorAndNewerVersion()
        Using form As New Form1()
            form.Show()
            ' The check must first refuse while signed out, then report no update once signed in,
            ' then offer the version the server announces, and finally fail when the server
            ' rejects the session.
            Dim message = NextMessageBox()
            form.mnuCheckUpdates.PerformClick()
            PumpUntil(Function() message() IsNot Nothing, "not signed in")
            Assert.Equal("Сначала выполните вход в OmniPhone.", message())

            SignIn(form, _server, "op1", "op1pass")
            message = NextMessageBox()
            form.mnuCheckUpdates.PerformClick()
            PumpUntil(Function() message() IsNot Nothing, "no update")
            Assert.Equal("Установлена последняя версия.", message())

            _server.Admin("POST", "/admin/app_update/?update_enabled=1&latest_version=9.9.9&release_notes=fixes")
            Dim offer As String = Nothing
            ' The offer window is found by its title; setting DialogResult to Cancel closes it
            ' without accepting.
            WhenForm(Function(f) f.Text = "Обновление OmniPhone",
                     Sub(f)
                         ' Joins the text of every text box on the offer window, so the version
                         ' and the notes can be found whichever box holds them.
                         offer = String.Join("|", f.Controls.OfType(Of TextBox)().Select(Function(t) t.Text))
                         f.DialogResult = DialogResult.Cancel
                     End Sub)
            form.mnuCheckUpdates.PerformClick()
            PumpUntil(Function() offer IsNot Nothing, "update offer")
            Assert.Contains("v9.9.9", offer)
            Assert.Contains("fixes", offer)
            ' Turns the update flag off again so that the next check, and the tests after this
            ' one, see no newer version.
            _server.Admin("POST", "/admin/app_update/?update_enabled=0&latest_version=1.0.0")

            ' The server refuses a session it does not know.
            Dim client = Peek(Of HttpClient)(Peek(Of Object)(form, "_chatService"), "_httpClient")
            client.DefaultRequestHeaders.Remove("Cookie")
            client.DefaultRequestHeaders.Add("Cookie", "sessionid=expired")
            message = NextMessageBox()
            form.mnuCheckUpdates.PerformClick()
            PumpUntil(Function() message() IsNot Nothing, "update error")
            Assert.Equal("Не удалось проверить обновления.", message())
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersion()
        Using form As New Form1()
            form.Show()
            ' Only Major.Minor.Build are compared; the revision number is not part of the expected
            ' text.
            Dim version = GetType(Form1).Assembly.GetName().Version
            Dim message = NextMessageBox()
            form.mnuAbout.PerformClick()
            PumpUntil(Function() message() IsNot Nothing, "about")
            Assert.StartsWith($"OmniPhone v{version.Major}.{version.Minor}.{version.Build}", message())
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub ExitUnregistersWaitsAndCloses()
        ' There is no Using here, since Exit disposes the form itself and the test waits for
        ' IsDisposed.
        Dim form As New Form1()
        form.Show()
        SignIn(form, _server, "op1", "op1pass")
        PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
        PumpUntil(Function() _server.Admin("GET", "/admin/state/").Contains("""101"":"), "registered at the PBX")
        Dim watch = Stopwatch.StartNew()
        ' Exit does not close at once: the form is still alive and shows the unregistering status,
        ' then closes no sooner than about 1.9 s later, after extension 101 has left the PBX
        ' state.
        form.mnuExit.PerformClick()
        Assert.False(form.IsDisposed)
        Assert.Equal("Unregistering...", form.lblStatus.Text)
        PumpUntil(Function() form.IsDisposed, "exit")
        Assert.True(watch.ElapsedMilliseconds >= 1900)
        Assert.DoesNotContain("""101"":", _server.Admin("GET", "/admin/state/"))
        PumpUntil(Function() _server.Output.Contains("WS supervisor closed: op1"), "sockets closed")
    End Sub

    <Fact>
    Public Sub StatusBannerCloseHidesIt()
        Using form As New Form1()
            form.Show()
            ' The banner is given an English status and must show the Russian text; clicking the
            ' close label hides the whole panel.
            Invoke(form, "UpdateStatusBanner", "Call Error", Color.DarkRed)
            Dim banner = Peek(Of Panel)(form, "_statusBannerPanel")
            Assert.True(banner.Visible)
            Assert.Equal("Ошибка звонка", Peek(Of Label)(form, "_statusBannerLabel").Text)
            Invoke(Peek(Of Label)(form, "_statusBannerClose"), "OnClick", EventArgs.Empty)
            Assert.False(banner.Visible)
            Shut(form)
        End Using
    End Sub

    ''' <summary>
    ''' The rules that find a row's recording: a single file within 120 s of the call's start is
    ''' taken; of several, only one within 10 s; files further away give no ▶ button.
    ''' </summary>
    <Fact>
    Public Sub RecordingIsLocatedOnlyWhenItsStartMatchesTheCall()
        ' Ended is 12:00:00.400 and start is 11:59:00.400, but Stamp drops the .400, so the row is
        ' read as ending at 12:00:00; the files are at 12:00:40.4, 11:59:04.4 and 11:54:00.4, and
        ' the first row's start (11:59:00) is 100.4 s and 4.4 s from the first two, so only the
        ' second is within 10 s.
        Dim ended = DateTime.Today.AddHours(12).AddMilliseconds(400)
        Dim start = ended.AddSeconds(-60)
        WriteRecording(start.AddSeconds(100))
        Dim exact = WriteRecording(start.AddSeconds(4))
        WriteRecording(start.AddSeconds(-300))
        WriteHistory($"{Stamp(ended)};Incoming;901000020;Answered;01:00;",
                     $"{Stamp(start.AddSeconds(82))};Incoming;901000021;Answered;00:30;",
                     $"{Stamp(start.AddSeconds(-260))};Incoming;901000022;Answered;00:10;")
        Using form As New Form1()
            form.Show()
            form.btnNavHistory.PerformClick()
            ' Keyed by number, which is unique across the three rows; an empty string means the
            ' row gets no ▶ button.
            Dim paths = HistoryList(form).Items.Cast(Of ListViewItem)().ToDictionary(
                Function(i) i.Text, Function(i) CStr(Invoke(form, "GetHistoryRecordingPath", i.Tag)))
            Assert.Equal(exact, paths("901000020"))
            ' Started 52 s after the first: two files 48 s away, neither within 10 s.
            Assert.Equal("", paths("901000021"))
            ' Started 270 s before it: only the file 30 s earlier is within 120 s.
            Assert.EndsWith(".flac", paths("901000022"))
            Assert.NotEqual(exact, paths("901000022"))
            Shut(form)
        End Using
    End Sub
End Class
