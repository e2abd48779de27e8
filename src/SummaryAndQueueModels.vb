''' <summary>
''' Modelo de resumen de productividad outbound.
''' </summary>
Public Class OutboundSummary

    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so a new summary can be enumerated or appended
    ''' to without a null check.
    ''' </summary>
    Public Property Campaigns As List(Of OutboundSummaryRow) = New List(Of OutboundSummaryRow)()
    Public Property AttemptsToday As Integer
    Public Property CompletedToday As Integer
    Public Property OperatorName As String
    Public Property TalkTimeSec As Integer
    Public Property WrapUpSec As Integer
    Public Property AttemptsTotal As Integer
    Public Property CompletedTotal As Integer
    Public Property TalkTimeTotalSec As Integer
    Public Property WrapUpTotalSec As Integer
    ''' <summary>
    ''' The Org-prefixed properties mirror the eight operator counters above one for one, from
    ''' AttemptsToday through WrapUpTotalSec.
    ''' </summary>
    Public Property OrgAttemptsToday As Integer
    Public Property OrgCompletedToday As Integer
    Public Property OrgTalkTimeSec As Integer
    Public Property OrgWrapUpSec As Integer
    Public Property OrgAttemptsTotal As Integer
    Public Property OrgCompletedTotal As Integer
    Public Property OrgTalkTimeTotalSec As Integer
    Public Property OrgWrapUpTotalSec As Integer
    ''' <summary>
    ''' Like Campaigns, this starts as an empty list rather than Nothing.
    ''' </summary>
    Public Property DispositionStats As List(Of OutboundDispositionSummary) = New List(Of OutboundDispositionSummary)()

End Class

Public Class QueueStatusResult

    ''' <summary>
    ''' Not initialized, so this stays Nothing until assigned; check it before enumerating.
    ''' </summary>
    Public Property Queues As List(Of QueueStatusQueue)

End Class

Public Class QueueStatusQueue

    Public Property Name As String
    ''' <summary>
    ''' Also starts as Nothing.
    ''' </summary>
    Public Property Callers As List(Of QueueCaller)

End Class

Public Class QueueCaller

    ''' <summary>
    ''' Each caller stores its own queue name, separate from the Name of the QueueStatusQueue that
    ''' holds it.
    ''' </summary>
    Public Property QueueName As String
    Public Property Position As Integer
    Public Property WaitSeconds As Integer
    Public Property CallerNumber As String
    Public Property CallerName As String
    Public Property Destination As String

End Class

Public Class MissedCallsResult

    ''' <summary>
    ''' Stored separately from Items, so nothing in this class keeps it equal to Items.Count.
    ''' </summary>
    Public Property Total As Integer
    Public Property Items As List(Of MissedCallEntry)

End Class

Public Class MissedCallEntry

    Public Property Number As String
    Public Property CallerName As String
    Public Property WaitSeconds As Integer
    Public Property TimeLabel As String

End Class

''' <summary>
''' Element type of OutboundSummary.Campaigns; nothing here requires Pending, InProgress and
''' Completed to add up to Total.
''' </summary>
Public Class OutboundSummaryRow
    Public Property Id As Integer
    Public Property Name As String
    Public Property Total As Integer
    Public Property Pending As Integer
    Public Property InProgress As Integer
    Public Property Completed As Integer
End Class

''' <summary>
''' Element type of OutboundSummary.DispositionStats.
''' </summary>
Public Class OutboundDispositionSummary
    Public Property Id As Integer
    Public Property Name As String
    Public Property Today As Integer
    Public Property Total As Integer
End Class
