' Drives the outbound-calling panel: it refreshes operator and campaign counters, loads the next
' contact for the selected campaign together with its attempt history, and starts a dialing
' attempt for that contact. The methods share form state (the current campaign and contact plus
' the call-in-progress and awaiting-wrap-up flags) through which they gate one another. A contact
' must be loaded before a call can start. While a call or wrap-up is pending, neither a new
' contact nor a new call is taken.
Imports OmniPhone.Contracts
Imports System.Text.Json
Imports NAudio.CoreAudioApi
Imports NAudio.CoreAudioApi.Interfaces
Imports SIPSorceryMedia.Windows
Imports SIPSorcery.Media
Imports SIPSorceryMedia.Abstractions
Imports SIPSorcery.SIP
Imports SIPSorcery.Net
Imports SIPSorcery.Sys
Imports System.Text
Imports System.Net.Http
Imports System.Net.WebSockets
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Drawing.Drawing2D
Imports System.Security.Principal

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Fetches one summary from the backend and writes it into up to three labels; it does nothing
    ''' if no backend session can be ensured.
    ''' </summary>
    Private Async Function LoadOutboundSummaryAsync() As Task
        If Not Await EnsureBackendSessionAsync() Then
            Return
        End If
        Dim summary = Await _chatService.GetOutboundSummaryAsync()
        ' Returning here also skips the operator and disposition labels, so all three labels
        ' depend on the summary label existing.
        If Me._outboundSummaryLabel Is Nothing Then
            Return
        End If
        ' Matches the selected campaign by Id; with no campaign selected the predicate is false
        ' for every row, so current stays Nothing.
        Dim current = summary.Campaigns.FirstOrDefault(Function(row) _outboundCurrentCampaign IsNot Nothing AndAlso row.Id = _outboundCurrentCampaign.Id)
        If Me._outboundOperatorLabel IsNot Nothing Then
            Dim name = If(String.IsNullOrWhiteSpace(summary.OperatorName), "Оператор", summary.OperatorName)
            Dim talkToday = FormatDurationSec(summary.TalkTimeSec)
            Dim wrapToday = FormatDurationSec(summary.WrapUpSec)
            Dim talkTotal = FormatDurationSec(summary.TalkTimeTotalSec)
            Dim wrapTotal = FormatDurationSec(summary.WrapUpTotalSec)
            Dim orgTalkToday = FormatDurationSec(summary.OrgTalkTimeSec)
            Dim orgWrapToday = FormatDurationSec(summary.OrgWrapUpSec)
            Dim orgTalkTotal = FormatDurationSec(summary.OrgTalkTimeTotalSec)
            Dim orgWrapTotal = FormatDurationSec(summary.OrgWrapUpTotalSec)
            ' For example, 12 attempts and 7 completed today give "Name: 12/7 • Talk today/total •
            ' Wrap today/total".
            Me._outboundOperatorLabel.Text = $"{name}: {summary.AttemptsToday}/{summary.CompletedToday} • Talk {talkToday}/{talkTotal} • Wrap {wrapToday}/{wrapTotal}"
            If Me._outboundDispositionLabel IsNot Nothing Then
                ' An empty statistics list clears the label instead of leaving an earlier result
                ' visible.
                If summary.DispositionStats.Count = 0 Then
                    Me._outboundDispositionLabel.Text = ""
                Else
                    Dim builder As New StringBuilder()
                    builder.Append("Результаты: ")
                    Dim first = True
                    For Each row In summary.DispositionStats
                        ' The first flag puts separators only between entries, giving e.g.
                        ' "Результаты: A 2/5 • B 0/1".
                        If Not first Then builder.Append(" • ")
                        Dim dispo = If(String.IsNullOrWhiteSpace(row.Name), "-", row.Name)
                        builder.Append($"{dispo} {row.Today}/{row.Total}")
                        first = False
                    Next
                    Me._outboundDispositionLabel.Text = builder.ToString()
                End If
            End If
        End If
        If current Is Nothing Then
            Me._outboundSummaryLabel.Text = "Нет данных по кампании."
            Return
        End If
        Me._outboundSummaryLabel.Text = $"Всего: {current.Total} • Ожидают: {current.Pending} • В работе: {current.InProgress} • Готово: {current.Completed}"
    End Function

    Private Async Function LoadOutboundNextContactAsync() As Task
        ' While wrap-up is pending, the current contact is kept and no new one is requested.
        If _outboundCurrentCampaign Is Nothing OrElse _outboundAwaitingWrapup Then
            Return
        End If
        If Not Await EnsureBackendSessionAsync() Then
            Return
        End If
        Dim nextResult = Await _chatService.GetOutboundNextContactAsync(_outboundCurrentCampaign.Id)
        ' An empty queue is a valid outcome even when Success is false; any other failure or a
        ' null result shows the server message or a fallback.
        If nextResult Is Nothing OrElse (Not nextResult.Success AndAlso Not nextResult.IsEmpty) Then
            UpdateOutboundStatus(If(nextResult?.Message, "Не удалось получить контакт."))
            Return
        End If
        If nextResult.IsEmpty Then
            UpdateOutboundStatus("Нет контактов для обзвона.")
            ClearOutboundContactUi()
            Return
        End If
        ' The contact is stored before the history load because LoadOutboundAttemptHistoryAsync
        ' reads it.
        _outboundCurrentContact = nextResult.Contact
        UpdateOutboundContactUi(nextResult.Contact)
        ClearOutboundWrapupInputs()
        ApplyOutboundFieldValues(nextResult.Contact)
        Await LoadOutboundAttemptHistoryAsync()
        UpdateOutboundButtons()
        UpdateOutboundStatus("")
    End Function

    Private Async Function LoadOutboundAttemptHistoryAsync() As Task
        ' Without a campaign or contact, the history view is cleared by passing Nothing.
        If _outboundCurrentCampaign Is Nothing OrElse _outboundCurrentContact Is Nothing Then
            UpdateOutboundHistoryUi(Nothing)
            Return
        End If
        Dim attempts = Await _chatService.GetOutboundAttemptHistoryAsync(_outboundCurrentCampaign.Id, _outboundCurrentContact.Id)
        UpdateOutboundHistoryUi(attempts)
    End Function

    Private Async Sub OutboundCall_Click(sender As Object, e As EventArgs)
        If _outboundCurrentContact Is Nothing OrElse _outboundCurrentCampaign Is Nothing Then
            Return
        End If
        ' Guards against starting a second attempt while a call or its wrap-up is still open.
        If _outboundCallInProgress OrElse _outboundAwaitingWrapup Then
            Return
        End If
        If Not _isRegistered Then
            MessageBox.Show("Сначала зарегистрируйтесь.", "Обзвон", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        _outboundLastCallId = ""
        ' The attempt is registered on the backend before dialing; on failure the handler leaves
        ' all outbound state unchanged.
        Dim startResult = Await _chatService.StartOutboundAttemptAsync(_outboundCurrentCampaign.Id, _outboundCurrentContact.Id, "")
        If startResult Is Nothing OrElse Not startResult.Success Then
            MessageBox.Show("Не удалось начать попытку обзвона.", "Обзвон", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        _outboundCurrentAttemptId = startResult.AttemptId
        _outboundDialedNumber = _outboundCurrentContact.Phone
        ' Flags and UI are updated before dialing, so the buttons already reflect the running call
        ' while PlaceCallAsync is awaited.
        _outboundCallInProgress = True
        _outboundAwaitingWrapup = False
        UpdateOutboundStatus($"Попытка #{_outboundCurrentAttemptId}. Идет звонок...")
        UpdateOutboundButtons()
        UpdateOutboundOperatorState()
        ' A dial number returned by the server takes priority; otherwise the contact's phone is
        ' used, while _outboundDialedNumber still holds the contact's phone.
        Dim dialNumber = If(startResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(startResult.DialNumber), startResult.DialNumber, _outboundCurrentContact.Phone)
        Await PlaceCallAsync(dialNumber, True)
    End Sub
End Class
