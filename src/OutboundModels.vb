''' <summary>
''' Plain data classes for outbound calling campaigns: a campaign and its settings, contacts with
''' their field values, attempt history, dispositions, tags, and result objects that carry Success
''' and Message. OutboundCampaignConfig groups a campaign with its dispositions, tags and fields.
''' Its list properties, like a contact's FieldValues, start as empty lists rather than Nothing.
''' Only RetryOption has behaviour, which is an override of ToString.
''' </summary>
Public Class OutboundCampaign
    Public Property Id As Int32
    Public Property Name As String
    Public Property Status As String
    Public Property Mode As String
    Public Property MaxAttempts As Int32
    Public Property RetryDelays As String
    ''' <summary>
    ''' The call window times, the days and RetryDelays are kept as raw strings, and nothing in
    ''' these classes parses or validates them.
    ''' </summary>
    Public Property CallWindowStart As String
    Public Property CallWindowEnd As String
    Public Property CallWindowDays As String
End Class
Public Class OutboundField
    Public Property Id As Int32
    Public Property Name As String
    Public Property FieldType As String
    Public Property IsRequired As Boolean
    Public Property Options As String
    Public Property SortOrder As Int32
End Class
Public Class OutboundFieldValue
    Public Property FieldId As Int32
    Public Property Value As String
End Class
Public Class OutboundContact
    Public Property Id As Int32
    Public Property FullName As String
    Public Property Phone As String
    Public Property Status As String
    Public Property AttemptsCount As Int32
    ''' <summary>
    ''' This property is nullable, so a contact with no set time has Nothing here rather than a
    ''' default date.
    ''' </summary>
    Public Property NextCallAt As Date?
    ''' <summary>
    ''' It starts as an empty list, so values can be added without a null check.
    ''' </summary>
    Public Property FieldValues As New List(Of OutboundFieldValue)
End Class
Public Class OutboundCampaignConfig
    Public Property Campaign As OutboundCampaign
    Public Property Dispositions As New List(Of OutboundDisposition)
    Public Property Tags As New List(Of OutboundTag)
    Public Property Fields As New List(Of OutboundField)
End Class
Public Class OutboundNextContactResult
    Public Property Success As Boolean
    Public Property IsEmpty As Boolean
    Public Property Message As String
    Public Property Contact As OutboundContact
End Class
Public Class OutboundStartResult
    Public Property Success As Boolean
    Public Property AttemptId As Int32
    Public Property Message As String
    Public Property DialNumber As String

End Class
Public Class OutboundAttemptHistory
    Public Property Id As Int32
    Public Property StartedAt As Date?
    Public Property EndedAt As Date?
    Public Property SipStatus As String
    Public Property DurationSec As Int32
    Public Property WrapUpSec As Int32
    Public Property Disposition As String
    Public Property OperatorName As String
    Public Property Comment As String
End Class
Public Class OutboundDisposition
    Public Property Id As Int32
    Public Property Name As String
    Public Property IsFinal As Boolean
    Public Property IsActive As Boolean
    Public Property SortOrder As Int32
End Class
Public Class OutboundTag
    Public Property Id As Int32
    Public Property Name As String
    Public Property IsActive As Boolean
    Public Property SortOrder As Int32
End Class
Public Class OutboundSaveResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property ContactStatus As String
End Class
Public Class RetryOption
    Public Property Seconds As Int32
    Public Property Label As String

    ''' <summary>
    ''' Returning Label makes list and combo controls show the label text. It returns Nothing if
    ''' Label was never set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Label
    End Function
End Class
