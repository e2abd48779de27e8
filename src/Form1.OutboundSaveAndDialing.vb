' Saves the outcome of an outbound campaign call, refreshes queue data on a timer, and places SIP
' calls from the dial button. OutboundSave_Click reads form-level state: the campaign, contact,
' attempt id, call flags, wrap-up start and last call details. It gathers the wrap-up inputs,
' sends them through _chatService, then resets that state and moves to the next contact.
' RefreshQueueStatusAsync throttles two separate fetches with their own timestamps behind a
' re-entry flag. btnCall_Click and PlaceCallAsync both refuse to dial while a call is active or
' held, and PlaceCallAsync also requires registration.
Option Strict On
Option Explicit On

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' The guards run in order, and each one that fails shows a message and returns before the save
    ''' button is touched.
    ''' </summary>
    Private Async Sub OutboundSave_Click(sender As Object, e As EventArgs)
        If _outboundCurrentCampaign Is Nothing Then
            MessageBox.Show("Кампания не выбрана.", "Обзвон", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If _outboundCurrentContact Is Nothing Then
            MessageBox.Show("Контакт не выбран.", "Обзвон", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' An attempt id of zero or less means no attempt is recorded, so one is created on the
        ' spot; on success its id is kept for this save.
        If _outboundCurrentAttemptId <= 0 Then
            UpdateOutboundStatus("Попытка не найдена, создаю...")
            Dim ensured = Await _chatService.StartOutboundAttemptAsync(_outboundCurrentCampaign.Id, _outboundCurrentContact.Id, "")
            If ensured Is Nothing OrElse Not ensured.Success Then
                MessageBox.Show(If(ensured?.Message, "Сначала нажмите 'Звонить' и дождитесь завершения звонка."), "Обзвон", MessageBoxButtons.OK, MessageBoxIcon.Information)
                UpdateOutboundStatus("Нет активной попытки.")
                Return
            End If
            _outboundCurrentAttemptId = ensured.AttemptId
        End If
        ' Saving during a live call needs explicit confirmation; a successful save still clears
        ' _outboundCallInProgress below.
        If _outboundCallInProgress Then
            If MessageBox.Show("Звонок еще идет. Сохранить результат сейчас?", "Обзвон", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return
            End If
        End If

        ' Проверяем обязательность результата только если в кампании настроены результаты
        Dim selectedDispId? As Integer = Nothing
        Dim dispItem = TryCast(_outboundDispositionCombo.SelectedItem, OutboundDisposition)
        If dispItem IsNot Nothing Then selectedDispId = dispItem.Id

        ' A disposition is required only when a config exists and lists at least one; otherwise
        ' Nothing is sent as the disposition.
        If _outboundConfig IsNot Nothing AndAlso _outboundConfig.Dispositions.Count > 0 AndAlso Not selectedDispId.HasValue Then
            MessageBox.Show("Выберите результат звонка.", "Обзвон", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim tagIds As New List(Of Integer)()
        If _outboundTagsList IsNot Nothing Then
            ' Only checked items that are OutboundTag contribute ids; any other item type is
            ' skipped.
            For Each item In _outboundTagsList.CheckedItems
                Dim tag = TryCast(item, OutboundTag)
                If tag IsNot Nothing Then tagIds.Add(tag.Id)
            Next
        End If

        Dim fields As New List(Of OutboundFieldValue)()
        ' Every dynamic field produces an entry, even an empty one; a ComboBox contributes its
        ' selected item's ToString, and any other control type sends an empty string.
        For Each kvp In _outboundFieldInputs
            Dim value = ""
            If TypeOf kvp.Value Is TextBox Then
                value = CType(kvp.Value, TextBox).Text.Trim()
            ElseIf TypeOf kvp.Value Is ComboBox Then
                Dim selectedItem = CType(kvp.Value, ComboBox).SelectedItem
                If selectedItem IsNot Nothing Then value = selectedItem.ToString()
            End If
            fields.Add(New OutboundFieldValue() With {.FieldId = kvp.Key, .Value = value})
        Next

        Dim wrapupSeconds As Integer = 0
        ' MinValue means wrap-up timing never started, so 0 is sent. For example, a start 95.6 s
        ' ago gives CInt = 96; Math.Max keeps the value at 0 if the clock moved backwards.
        If _outboundWrapupStart <> DateTime.MinValue Then
            Dim elapsed = DateTime.Now - _outboundWrapupStart
            wrapupSeconds = CInt(Math.Max(0, elapsed.TotalSeconds))
        End If

        ' With no retry option selected, Nothing is sent as the retry delay.
        Dim retrySeconds? As Integer = Nothing
        Dim retryOption = TryCast(_outboundRetryCombo.SelectedItem, RetryOption)
        If retryOption IsNot Nothing Then retrySeconds = retryOption.Seconds

        UpdateOutboundStatus("Сохраняю результат...")
        ' The button text is restored on both the failure and success paths, and
        ' UpdateOutboundButtons recomputes the button state afterwards.
        If _outboundSaveButton IsNot Nothing Then
            _outboundSaveButton.Enabled = False
            _outboundSaveButton.Text = "Сохранение..."
        End If

        ' Ждём получения реального ID звонка, чтобы избежать неправильного 'unknown'
        If String.IsNullOrWhiteSpace(_outboundLastCallId) OrElse String.Equals(_outboundLastCallId, "unknown", StringComparison.OrdinalIgnoreCase) Then
            _outboundLastCallId = Await Me.WaitForHangupIdAsync()
        End If

        ' A missing comment box is sent as an empty string.
        Dim result = Await _chatService.SaveOutboundResultAsync(_outboundCurrentCampaign.Id, _outboundCurrentAttemptId, selectedDispId, tagIds, If(_outboundCommentBox?.Text, "").Trim(), fields, _outboundLastSipStatus, _outboundLastDurationSec, wrapupSeconds, _outboundLastCallId, retrySeconds)
        If result Is Nothing OrElse Not result.Success Then
            Dim errorText = If(result?.Message, "")
            If String.IsNullOrWhiteSpace(errorText) Then errorText = "Не удалось сохранить результат."
            MessageBox.Show(errorText, "Обзвон", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            UpdateOutboundStatus("Ошибка сохранения.")
            If _outboundSaveButton IsNot Nothing Then _outboundSaveButton.Text = "Сохранить"
            UpdateOutboundButtons()
            Return
        End If

        ' Zeroing the attempt id makes the next save take the create-attempt branch unless a new
        ' attempt id is set first.
        _outboundCurrentAttemptId = 0
        _outboundAwaitingWrapup = False
        _outboundCallInProgress = False
        _outboundLastSipStatus = ""
        _outboundLastDurationSec = 0
        _outboundLastCallId = ""
        _outboundDialedNumber = ""
        ClearOutboundWrapupInputs()
        UpdateOutboundStatus("Сохранено.")
        MessageBox.Show("Сохранено.", "Обзвон", MessageBoxButtons.OK, MessageBoxIcon.Information)
        If _outboundSaveButton IsNot Nothing Then _outboundSaveButton.Text = "Сохранить"
        UpdateOutboundOperatorState()
        UpdateOutboundButtons()
        ' The summary is reloaded before the next contact is loaded, and the two run in sequence.
        Await LoadOutboundSummaryAsync()

        ' Автоматически переходим к следующему контакту
        Await LoadOutboundNextContactAsync()
    End Sub

    Private Async Sub QueueStatusTimer_Tick(sender As Object, e As EventArgs)
        Await RefreshQueueStatusAsync(False)
    End Sub

    Private Async Function RefreshQueueStatusAsync(force As Boolean) As Task
        If _chatService Is Nothing OrElse Not _chatService.IsLoggedIn Then Return
        ' A tick that fires while an earlier refresh is still awaiting returns at once; Finally
        ' clears the flag even if a fetch throws.
        If _queueRefreshInProgress Then Return

        _queueRefreshInProgress = True
        Try
            Dim nowUtc = DateTime.UtcNow
            ' With force False, details are fetched only once the interval has passed; with
            ' QueueDetailsRefreshMs = 5000 and the last fetch 3 s ago, the details fetch is
            ' skipped.
            Dim refreshDetails = force OrElse ((nowUtc - _queueLastDetailsFetch).TotalMilliseconds >= AppSettings.QueueDetailsRefreshMs)
            Dim refreshMissed = force OrElse ((nowUtc - _queueLastMissedFetch).TotalMilliseconds >= AppSettings.MissedCallsRefreshMs)

            If refreshDetails Then
                Dim queueDetails = Await _chatService.GetQueueDetailsAsync()
                ApplyQueueDetails(queueDetails)
                ' The timestamp is taken after the fetch completes, so each interval counts from
                ' the end of the previous fetch.
                _queueLastDetailsFetch = DateTime.UtcNow
            End If

            If refreshMissed Then
                ' Missed calls are requested with a limit argument of 100.
                Dim missedCalls = Await _chatService.GetMissedCallsAsync(100)
                ApplyMissedCalls(missedCalls)
                _queueLastMissedFetch = DateTime.UtcNow
            End If
        Finally
            _queueRefreshInProgress = False
        End Try
    End Function

    Private Async Sub btnCall_Click(sender As Object, e As EventArgs) Handles btnCall.Click
        ' The tagging lock is checked here, so PlaceCallAsync is called with checkTagging False to
        ' avoid a second check.
        If IsTaggingLocked() Then
            MessageBox.Show("Сначала сохраните тему звонка.", "Тегирование", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim number = GetDialNumberText()

        Dim activeCall = _sipService IsNot Nothing AndAlso _sipService.HasActiveCall
        Dim heldCall = _sipService IsNot Nothing AndAlso _sipService.HasHeldCall
        If activeCall Then
            MessageBox.Show("Завершите текущий звонок перед новым.", "Звонок", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If heldCall Then
            MessageBox.Show("Вторая линия уже занята.", "Звонок", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' An empty number returns silently, after the busy-line messages have had their chance to
        ' show.
        If String.IsNullOrWhiteSpace(number) Then Return

        Await Me.PlaceCallAsync(number, False)
    End Sub

    ''' <summary>
    ''' Callers that have not checked the tagging lock pass True; the busy-line checks are repeated
    ''' so every caller gets them.
    ''' </summary>
    Private Async Function PlaceCallAsync(number As String, checkTagging As Boolean) As Task
        If String.IsNullOrWhiteSpace(number) Then Return
        If checkTagging AndAlso IsTaggingLocked() Then
            MessageBox.Show("Сначала сохраните тему звонка.", "Тегирование", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim activeCall = _sipService IsNot Nothing AndAlso _sipService.HasActiveCall
        Dim heldCall = _sipService IsNot Nothing AndAlso _sipService.HasHeldCall
        If activeCall Then
            MessageBox.Show("Завершите текущий звонок перед новым.", "Звонок", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If heldCall Then
            MessageBox.Show("Вторая линия уже занята.", "Звонок", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Without registration no dial is attempted, and the status label turns dark red.
        If Not _isRegistered Then
            MessageBox.Show(GetRegistrationUnavailableMessage(), "OmniPhone", MessageBoxButtons.OK, MessageBoxIcon.Information)
            lblStatus.Text = "Нет регистрации"
            lblStatus.BackColor = Color.DarkRed
            Return
        End If

        Try
            _lastDialNumberForBanner = NormalizeDisplayCallNumber(number)
            _isDialing = True
            UpdateCallButtonState()
            If _sipService Is Nothing Then Return

            Dim placed = Await _sipService.MakeCallAsync(number)
            ' When MakeCallAsync reports failure, the dialing flag falls back to whether the SIP
            ' service still reports an active call.
            If Not placed Then
                _isDialing = _sipService IsNot Nothing AndAlso _sipService.IsCallActive
                UpdateCallButtonState()
            End If
        Catch ex As Exception
            lblStatus.Text = "Call Error"
            UpdateStatusBanner("Call Error", Color.DarkRed)
            MessageBox.Show("Call Error: " & ex.Message)
            ' After an exception the active flag is re-read from the service and dialing is
            ' cleared, so the call button reflects the real line state.
            _isCallActive = _sipService IsNot Nothing AndAlso _sipService.IsCallActive
            _isDialing = False
            UpdateCallButtonState()
        End Try
    End Function

End Class
