Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' Jobs 25-30: the Outbound (Обзвон) view against the stand-in server's seeded campaigns
''' (1 "Опрос клиентов" active, 3 contacts; 2 "Акция выходного дня" paused, 2 contacts).
''' </summary>
<Collection("UI")>
Public Class OutboundTests
    ''' <summary>
    ''' The collection fixture shared by every test. Its Output is the server's printed log, which
    ''' the tests read by taking its length as a mark and checking only the text added after that
    ''' mark.
    ''' </summary>
    Private ReadOnly _server As ServerFixture

    ''' <summary>
    ''' xUnit passes in the one fixture of the "UI" collection. Campaign statuses and saved results
    ''' therefore carry over from test to test, which is why tests that change a status put it back
    ''' in a Finally block.
    ''' </summary>
    Public Sub New(server As ServerFixture)
        _server = server
    End Sub

    <Fact>
    Public Sub OpeningTheViewShowsTheFirstCampaignAndSwitchingReloadsIt()
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            OpenOutbound(form)
            Dim combo = Peek(Of ComboBox)(form, "_outboundCampaignSelect")
            Assert.Equal(2, combo.Items.Count)
            Assert.Equal("Опрос клиентов", DirectCast(combo.SelectedItem, OutboundCampaign).Name)
            Assert.Equal("Режим: Progressive • Макс. попыток: 3", Text(form, "_outboundModeLabel"))
            Assert.Equal("Статус: active", Text(form, "_outboundCampaignStateLabel"))
            Assert.Equal("Окно: 09:00 - 18:00 • Дни: Пн,Вт,Ср,Чт,Пт", Text(form, "_outboundWindowLabel"))
            Assert.StartsWith("Всего: 3 • Ожидают: ", Text(form, "_outboundSummaryLabel"))
            Assert.StartsWith("Анна Смирнова: ", Text(form, "_outboundOperatorLabel"))
            Dim contact = Peek(Of OutboundContact)(form, "_outboundCurrentContact")
            Assert.Equal(contact.FullName, Text(form, "_outboundContactName"))
            ' Showing a contact also loads its attempt history. The logged query carries the id of
            ' whichever contact is current, and the user it was made as.
            Assert.Contains($"GET /api/obzvon/campaigns/1/attempts/?contact_id={contact.Id} user=op1", _server.Output)
            ' An operator may not pauseButton or resumeButton.
            Assert.False(Peek(Of Button)(form, "_outboundPauseButton").Visible)
            Assert.False(Peek(Of Button)(form, "_outboundResumeButton").Visible)

            ' Changing the selection starts an asynchronous reload. The summary prefix "Всего: 2"
            ' marks it as done because the second campaign has two contacts, so the mode and
            ' window labels are only checked after that point.
            combo.SelectedIndex = 1
            PumpUntil(Function() Text(form, "_outboundSummaryLabel").StartsWith("Всего: 2 •"), "second campaign summary")
            Assert.Equal("Режим: Preview • Макс. попыток: 2", Text(form, "_outboundModeLabel"))
            Assert.Equal("Окно: 10:00 - 20:00 • Дни: Сб,Вс", Text(form, "_outboundWindowLabel"))
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshShowsAStatusChangedOnTheServer()
        ' A separate service signed in as the supervisor. It changes server state behind the
        ' form's back, so the form only sees the change after a refresh.
        Dim sup = Backend("sup", "suppass")
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            OpenOutbound(form)
            Try
                ' Wait keeps the message loop running while the status call completes. NotNull
                ' checks that the call returned a result.
                Assert.NotNull(Wait(sup.SetOutboundCampaignStatusAsync(1, "paused")))
                Peek(Of Button)(form, "_outboundRefreshButton").PerformClick()
                PumpUntil(Function() Text(form, "_outboundCampaignStateLabel") = "Статус: paused", "refreshed status")
                Assert.False(Peek(Of Button)(form, "_outboundNextButton").Enabled)
                Assert.False(Peek(Of Button)(form, "_outboundCallButton").Enabled)
            Finally
                ' Puts campaign 1 back to active even when an assertion fails, because later tests
                ' open the view expecting to get a contact from it.
                Wait(sup.SetOutboundCampaignStatusAsync(1, "active"))
            End Try
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub SupervisorPausesAndResumesTheCampaign()
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "sup", "suppass")
            OpenOutbound(form)
            Dim pauseButton = Peek(Of Button)(form, "_outboundPauseButton")
            Dim resumeButton = Peek(Of Button)(form, "_outboundResumeButton")
            Assert.True(pauseButton.Visible)
            Assert.False(resumeButton.Visible)

            ' Resume becoming visible is the signal that the pause round-trip finished. The label,
            ' the Next button and the server log are checked only after that.
            pauseButton.PerformClick()
            PumpUntil(Function() resumeButton.Visible, "resume button")
            Assert.False(pauseButton.Visible)
            Assert.Equal("Статус: paused", Text(form, "_outboundCampaignStateLabel"))
            Assert.False(Peek(Of Button)(form, "_outboundNextButton").Enabled)
            Assert.Contains("campaign 1 'Опрос клиентов' -> paused by sup", _server.Output)

            ' The list keeps the new status: switching away and back still shows it.
            Dim combo = Peek(Of ComboBox)(form, "_outboundCampaignSelect")
            ' Switching to the second campaign and back shows that the paused status is kept in
            ' the form's campaign list, not just on the labels of the current view.
            combo.SelectedIndex = 1
            PumpUntil(Function() Text(form, "_outboundSummaryLabel").StartsWith("Всего: 2 •"), "second campaign")
            combo.SelectedIndex = 0
            PumpUntil(Function() Text(form, "_outboundSummaryLabel").StartsWith("Всего: 3 •"), "first campaign again")
            Assert.Equal("Статус: paused", Text(form, "_outboundCampaignStateLabel"))
            Assert.True(resumeButton.Visible)

            resumeButton.PerformClick()
            PumpUntil(Function() pauseButton.Visible, "pause button")
            Assert.Equal("Статус: active", Text(form, "_outboundCampaignStateLabel"))
            Assert.True(Peek(Of Button)(form, "_outboundNextButton").Enabled)
            Assert.Contains("campaign 1 'Опрос клиентов' -> active by sup", _server.Output)
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub NextContactLoadsAContactWithItsStoredFieldValues()
        ' A supervisor leaves a note on one contact and hands it back to the pool.
        Dim sup = Backend("sup", "suppass")
        ' The supervisor takes whichever contact the server hands out next for campaign 1 and
        ' starts an attempt on it, so there is an attempt id to save against.
        Dim held = Wait(sup.GetOutboundNextContactAsync(1)).Contact
        Dim attempt = Wait(sup.StartOutboundAttemptAsync(1, held.Id))
        ' A six-character random suffix makes the note unique, so the field assertion cannot be
        ' satisfied by a value left over from an earlier run.
        Dim note = "note-" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.True(Wait(sup.SaveOutboundResultAsync(1, attempt.AttemptId, 3, New List(Of Integer), "",
            New List(Of OutboundFieldValue) From {New OutboundFieldValue With {.FieldId = 2, .Value = note}},
            "Ended", 1, 1, "x", 0)).Success)

        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            OpenOutbound(form)
            Dim nextButton = Peek(Of Button)(form, "_outboundNextButton")
            ' Campaign 1 has three contacts, so four tries are enough to reach the held one. The
            ' loop exits as soon as the current contact has the held id.
            For i = 1 To 4
                If Peek(Of OutboundContact)(form, "_outboundCurrentContact").Id = held.Id Then Exit For
                Dim before = Peek(Of OutboundContact)(form, "_outboundCurrentContact")
                nextButton.PerformClick()
                ' IsNot compares references, so any newly loaded contact object ends the wait,
                ' even one with the same id.
                PumpUntil(Function() Peek(Of OutboundContact)(form, "_outboundCurrentContact") IsNot before, "next contact")
            Next
            Assert.Equal(held.Id, Peek(Of OutboundContact)(form, "_outboundCurrentContact").Id)
            Assert.Equal(held.FullName, Text(form, "_outboundContactName"))
            ' _outboundFieldInputs maps a field id to its input control. Key 2 is the field the
            ' note was saved on above.
            Assert.Equal(note, Peek(Of Dictionary(Of Integer, Control))(form, "_outboundFieldInputs")(2).Text)
            Assert.Contains("Перезвонить", Text(form, "_outboundHistoryLabel"))
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub CallDialsTheServersNumberAndEndsInWrapUp()
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            OpenOutbound(form)
            ' CallAndHangUp returns only after the form sets _outboundAwaitingWrapup, so the
            ' checks below see the state after the call has ended.
            CallAndHangUp(form)
            Assert.True(Peek(Of Boolean)(form, "_outboundAwaitingWrapup"))
            Assert.Equal("Статус: Постобработка", Text(form, "_outboundOperatorStateLabel"))
            Assert.False(Peek(Of Button)(form, "_outboundCallButton").Enabled)
            Assert.False(Peek(Of Button)(form, "_outboundNextButton").Enabled)
            Assert.True(Peek(Of Button)(form, "_outboundSaveButton").Enabled)
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub SaveNeedsADispositionThenSendsTheWrapUpAndReloads()
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            OpenOutbound(form)
            Dim contact = CallAndHangUp(form)
            Dim attemptId = Peek(Of Integer)(form, "_outboundCurrentAttemptId")
            ' The number of contacts marked "Готово" before saving, to compare against once the
            ' save has reloaded the summary.
            Dim done = Count(Text(form, "_outboundSummaryLabel"), "Готово")
            Dim save = Peek(Of Button)(form, "_outboundSaveButton")
            Dim boxes As New List(Of String)

            ' Without a disposition nothing is sent.
            Dim watcher = WatchMessageBoxes(boxes)
            save.PerformClick()
            PumpUntil(Function() boxes.Count = 1, "refusal")
            Assert.Equal("Выберите результат звонка.", boxes(0))
            ' The doubled braces give a literal "{". This checks that no save_result body for this
            ' attempt reached the server.
            Assert.DoesNotContain($"save_result/ user=op1 {{""attempt_id"":{attemptId},", _server.Output)

            ' These picks map to the regex below: the second disposition is expected as
            ' disposition_id 2, the second retry choice as retry_delay_sec 300, the first tag as
            ' tag_ids [1], and field 2's input as value "field-30".
            Peek(Of ComboBox)(form, "_outboundDispositionCombo").SelectedIndex = 1
            Peek(Of ComboBox)(form, "_outboundRetryCombo").SelectedIndex = 1
            Peek(Of CheckedListBox)(form, "_outboundTagsList").SetItemChecked(0, True)
            Peek(Of TextBox)(form, "_outboundCommentBox").Text = "wrap-up comment"
            Peek(Of Dictionary(Of Integer, Control))(form, "_outboundFieldInputs")(2).Text = "field-30"
            ' Marks the log here so the regex and the completion check look only at what this save
            ' produced.
            Dim mark = _server.Output.Length
            save.PerformClick()
            PumpUntil(Function() boxes.Count = 2, "saved message")
            Assert.Equal("Сохранено.", boxes(1))
            ' Either a new contact loads or the campaign reports none left. Both end the wait,
            ' since earlier tests may already have completed campaign 1's contacts.
            PumpUntil(Function() Peek(Of OutboundContact)(form, "_outboundCurrentContact") IsNot contact OrElse
                                 Text(form, "_outboundStatusLabel") = "Нет контактов для обзвона.", "next contact")
            Dim sent = _server.Output.Substring(mark)
            ' duration_sec must be 1 or more; CallAndHangUp holds the call about 1.2 seconds
            ' before hanging up. call_uniqueid must be two dot-separated digit groups.
            Assert.Matches($"""attempt_id"":{attemptId},""disposition_id"":2,""tag_ids"":\[1\],""comment"":""wrap-up comment"",.*""value"":""field-30""}}\],""sip_status"":""[^""]+"",""duration_sec"":[1-9]\d*,""wrap_up_sec"":\d+,""call_uniqueid"":""\d+\.\d+"",""retry_delay_sec"":300}}", sent)
            Assert.Contains($"-> contact {contact.Id} completed", sent)
            ' The summary is fetched again before the next contact is requested.
            Assert.True(sent.IndexOf("GET /api/obzvon/summary/") < sent.IndexOf("/next_contact/"))
            Assert.Equal(done + 1, Count(Text(form, "_outboundSummaryLabel"), "Готово"))
            ' The wrap-up inputs are cleared for the next contact.
            Assert.Null(Peek(Of ComboBox)(form, "_outboundDispositionCombo").SelectedItem)
            ' Disposing stops the timer, so it no longer closes message boxes that later tests
            ' expect to see.
            watcher.Dispose()
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub APausedOrExhaustedCampaignOffersNoContact()
        Dim sup = Backend("sup", "suppass")
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            OpenOutbound(form)
            Dim combo = Peek(Of ComboBox)(form, "_outboundCampaignSelect")
            Try
                ' Paused: the server's refusal shows and the first campaign's contact is gone.
                Wait(sup.SetOutboundCampaignStatusAsync(2, "paused"))
                combo.SelectedIndex = 1
                PumpUntil(Function() Text(form, "_outboundStatusLabel") = "Кампания на паузе", "paused message")
                ' FindForm returning the main form shows that the status label is still attached
                ' to the form while it displays the refusal.
                Assert.Same(form, Peek(Of Label)(form, "_outboundStatusLabel").FindForm())
                Assert.Equal("Контакт не выбран", Text(form, "_outboundContactName"))
                Assert.False(Peek(Of Button)(form, "_outboundCallButton").Enabled)

                ' Exhausted: every contact gets a final result, then the view says so.
                Wait(sup.SetOutboundCampaignStatusAsync(2, "active"))
                ' Drains campaign 2. Each contact the server offers is started and saved, until
                ' next_contact reports IsEmpty.
                Do
                    Dim nextResult = Wait(sup.GetOutboundNextContactAsync(2))
                    If nextResult.IsEmpty Then Exit Do
                    Dim attempt = Wait(sup.StartOutboundAttemptAsync(2, nextResult.Contact.Id))
                    Assert.True(Wait(sup.SaveOutboundResultAsync(2, attempt.AttemptId, 6, New List(Of Integer), "",
                        New List(Of OutboundFieldValue), "Ended", 1, 1, "x", 0)).Success)
                Loop
                Peek(Of Button)(form, "_outboundRefreshButton").PerformClick()
                ' Refresh brings the selection back to index 0. Waiting for that and for loading
                ' to end keeps the refresh from overriding the switch to index 1 that follows.
                PumpUntil(Function() combo.SelectedIndex = 0 AndAlso Not Peek(Of Boolean)(form, "_outboundLoading"), "refresh")
                combo.SelectedIndex = 1
                PumpUntil(Function() Text(form, "_outboundStatusLabel") = "Нет контактов для обзвона.", "empty message")
                Assert.Equal("Контакт не выбран", Text(form, "_outboundContactName"))
                Assert.Null(Peek(Of OutboundContact)(form, "_outboundCurrentContact"))
            Finally
                ' Leaves campaign 2 paused for the tests that run after this one.
                Wait(sup.SetOutboundCampaignStatusAsync(2, "paused"))
            End Try
            Shut(form)
        End Using
    End Sub

    ' ---- helpers ----

    Private Sub OpenOutbound(form As Form1)
        ' Returns only once loading has ended and a contact is shown. If campaign 1 has no
        ' contacts left, this times out after 20 seconds instead of returning.
        Peek(Of Button)(form, "btnNavOutbound").PerformClick()
        PumpUntil(Function() Not Peek(Of Boolean)(form, "_outboundLoading") AndAlso
                             Peek(Of OutboundContact)(form, "_outboundCurrentContact") IsNot Nothing, "outbound view")
    End Sub

    ''' <summary>Clicks Звонить, waits for the answer, hangs up from the banner and waits for wrap-up.</summary>
    Private Function CallAndHangUp(form As Form1) As OutboundContact
        ' The call button is pressed only after the phone reports it is registered.
        PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
        Dim contact = Peek(Of OutboundContact)(form, "_outboundCurrentContact")
        Dim mark = _server.Output.Length
        Peek(Of Button)(form, "_outboundCallButton").PerformClick()
        ' In the server's log the answered number is 998 followed by the contact's phone. Only
        ' output after the mark counts, so an earlier call cannot satisfy the wait.
        PumpUntil(Function() _server.Output.Substring(mark).Contains($"998{contact.Phone} answered"), "answered call")
        Assert.Matches($"obzvon: attempt \d+ for contact {contact.Id} by op1, dialing {contact.Phone}", _server.Output.Substring(mark))
        Assert.Equal("Статус: В звонке", Text(form, "_outboundOperatorStateLabel"))
        ' Keeps the call up for over a second, so the wrap-up sent later reports a nonzero
        ' duration.
        Pump(1200)
        ' Calls the banner's private hang-up handler directly, with no sender.
        Invoke(form, "BannerHangup_Click", Nothing, EventArgs.Empty)
        PumpUntil(Function() Peek(Of Boolean)(form, "_outboundAwaitingWrapup"), "wrap-up")
        Return contact
    End Function

    ''' <summary>
    ''' Reads the Text of any control field found by name on the form or one of its base types.
    ''' </summary>
    Private Function Text(form As Form1, field As String) As String
        Return Peek(Of Control)(form, field).Text
    End Function

    ''' <summary>
    ''' Pulls the number after "name: " from the summary; for example "Готово: 4" gives 4. If the
    ''' name is missing, Parse gets an empty string and throws.
    ''' </summary>
    Private Shared Function Count(summary As String, name As String) As Integer
        Return Integer.Parse(Regex.Match(summary, name & ": (\d+)").Groups(1).Value)
    End Function

    ''' <summary>A ChatService of its own, signed in as another user.</summary>
    Private Function Backend(user As String, password As String) As ChatService
        ' Each call builds its own ChatService with its own login, so these calls do not go
        ' through the form's session.
        Dim service As New ChatService()
        service.Initialize(_server.Url)
        Wait(service.LoginAsync(user, password))
        Return service
    End Function

    ''' <summary>Waits for a task while the message loop keeps running.</summary>
    Private Shared Function Wait(Of T)(task As Task(Of T)) As T
        ' Pumps the message loop instead of blocking, so continuations posted to the UI thread can
        ' still run. Result then rethrows a failure inside an AggregateException.
        PumpUntil(Function() task.IsCompleted, "backend call")
        Return task.Result
    End Function

    ''' <summary>Closes every message box that shows and keeps its text.</summary>
    Private Shared Function WatchMessageBoxes(texts As List(Of String)) As Timer
        ' A WinForms timer ticks on the UI thread, including inside a message box's own modal
        ' loop. That is how it can close boxes while the test is waiting.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   ' Message boxes are matched by the name of their form type.
                                   ' ToList copies the matches first, so closing one does not
                                   ' change the collection being looped over.
                                   For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible).ToList()
                                       ' The message is taken to be the first non-empty private
                                       ' string field that differs from the box's caption.
                                       Dim text = box.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic) _
                                           .Where(Function(f) f.FieldType Is GetType(String)) _
                                           .Select(Function(f) CStr(f.GetValue(box))) _
                                           .FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s) AndAlso s <> box.Text)
                                       texts.Add(text)
                                       box.Close()
                                   Next
                               End Sub
        ' The timer runs until the caller disposes the returned instance.
        timer.Start()
        Return timer
    End Function
End Class
