' Stand-in for the OmniPhone back-end's database: the data read from seed.json plus what the
' server records while it runs (sessions, chat, pauses, recordings, outbound attempts). In memory.
Imports System.IO
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' Holds in memory the data read from a JSON file, plus what is recorded while the program runs.
''' Load deserializes the file with snake_case property names, case-insensitive matching and relaxed
''' escaping. Properties marked JsonIgnore are skipped on load, so sessions, chat messages,
''' attempts, tag saves, recordings, contact holders and operator pause state always start empty or
''' at their defaults. FindOperator and FindByExtension return the first match or Nothing. NextId
''' gives one more than the largest id, so an empty list gives 1.
''' </summary>
Public Class OperatorInfo
    Public Property Id As Integer
    Public Property Username As String
    Public Property Password As String
    Public Property Role As String
    Public Property Extension As String
    Public Property SipPassword As String
    Public Property FullName As String
    <JsonIgnore> Public Property Paused As Boolean
    <JsonIgnore> Public Property FirstLoginAt As DateTime?
    <JsonIgnore> Public Property Pauses As New List(Of PauseSpan)
    <JsonIgnore> Public Property Rejected As Integer
End Class

Public Class PauseSpan
    Public Property StartedAt As DateTime
    Public Property EndedAt As DateTime?
End Class

Public Class PhoneEntry
    Public Property Id As Integer
    Public Property Name As String
    Public Property Mobile As String
    Public Property Work As String
    Public Property Internal As String
End Class

Public Class CallTagInfo
    Public Property Id As Integer
    Public Property Name As String
    Public Property ParentId As Integer?
End Class

Public Class Disposition
    Public Property Id As Integer
    Public Property Name As String
    Public Property IsFinal As Boolean
    Public Property IsActive As Boolean
    Public Property SortOrder As Integer
End Class

Public Class OutTag
    Public Property Id As Integer
    Public Property Name As String
    Public Property IsActive As Boolean
    Public Property SortOrder As Integer
End Class

Public Class OutField
    Public Property Id As Integer
    Public Property Name As String
    Public Property FieldType As String
    Public Property IsRequired As Boolean
    Public Property Options As String
    Public Property SortOrder As Integer
End Class

Public Class FieldValue
    Public Property FieldId As Integer
    Public Property Value As String
End Class

Public Class OutContact
    Public Property Id As Integer
    Public Property FullName As String
    Public Property Phone As String
    Public Property Status As String
    Public Property AttemptsCount As Integer
    Public Property NextCallAt As DateTime?
    Public Property FieldValues As New List(Of FieldValue)
    <JsonIgnore> Public Property HeldBy As Integer
End Class

Public Class Campaign
    Public Property Id As Integer
    Public Property Name As String
    Public Property Status As String
    Public Property Mode As String
    Public Property MaxAttempts As Integer
    Public Property RetryDelays As String
    Public Property CallWindowStart As String
    Public Property CallWindowEnd As String
    Public Property CallWindowDays As String
    Public Property Dispositions As New List(Of Disposition)
    Public Property Tags As New List(Of OutTag)
    Public Property Fields As New List(Of OutField)
    Public Property Contacts As New List(Of OutContact)
End Class

Public Class Attempt
    Public Property Id As Integer
    Public Property CampaignId As Integer
    Public Property ContactId As Integer
    Public Property OperatorId As Integer
    Public Property StartedAt As DateTime
    Public Property EndedAt As DateTime?
    Public Property SipStatus As String = ""
    Public Property DurationSec As Integer
    Public Property WrapUpSec As Integer
    Public Property DispositionId As Integer?
    Public Property IsFinal As Boolean
    Public Property Comment As String = ""
    Public Property CallUniqueid As String = ""
    Public Property TagIds As New List(Of Integer)
End Class

Public Class AppUpdateInfo
    Public Property UpdateEnabled As Boolean
    Public Property LatestVersion As String
    Public Property MinimumVersion As String
    Public Property DownloadUrl As String
    Public Property ReleaseNotes As String
End Class

Public Class Announcement
    Public Property Id As Integer
    Public Property Title As String
    Public Property Body As String
    Public Property AuthorId As Integer
    Public Property AuthorName As String
    Public Property Importance As String
    Public Property IsPinned As Boolean
    Public Property CreatedAt As String
End Class

Public Class ChatMessage
    Public Property Id As Integer
    Public Property SenderId As Integer
    Public Property SenderName As String
    Public Property RecipientId As Integer
    Public Property RecipientName As String
    Public Property Text As String
    Public Property Timestamp As String
    Public Property IsRead As Boolean
End Class

Public Class TagSave
    Public Property TagId As Integer
    Public Property CallId As String
    Public Property Comment As String
    Public Property OperatorId As Integer
    Public Property SavedAt As DateTime
End Class

Public Class Recording
    Public Property FileName As String
    Public Property Size As Long
    Public Property CallId As String
    Public Property Direction As String
    Public Property Number As String
    Public Property OperatorId As Integer
End Class

Public Class Store
    Public Property Operators As New List(Of OperatorInfo)
    Public Property Phonebook As New List(Of PhoneEntry)
    Public Property ForceTagging As Boolean
    Public Property CallTags As New List(Of CallTagInfo)
    Public Property Campaigns As New List(Of Campaign)
    Public Property AppUpdate As New AppUpdateInfo
    Public Property RecordingMode As String
    Public Property Announcements As New List(Of Announcement)

    <JsonIgnore> Public ReadOnly Property Sessions As New Dictionary(Of String, Integer)
    <JsonIgnore> Public ReadOnly Property Messages As New List(Of ChatMessage)
    <JsonIgnore> Public ReadOnly Property Attempts As New List(Of Attempt)
    <JsonIgnore> Public ReadOnly Property TagSaves As New List(Of TagSave)
    <JsonIgnore> Public ReadOnly Property Recordings As New List(Of Recording)

    ' One lock guards every list above; handlers hold it only while they read or change data.
    <JsonIgnore> Public ReadOnly Property Sync As New Object

    Public Shared ReadOnly Json As New JsonSerializerOptions With {
        .PropertyNamingPolicy = JsonNamingPolicy.SnakeCaseLower,
        .PropertyNameCaseInsensitive = True,
        .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
    }

    Public Shared Function Load(path As String) As Store
        Return JsonSerializer.Deserialize(Of Store)(File.ReadAllText(path), Json)
    End Function

    Public Function FindOperator(id As Integer) As OperatorInfo
        Return Operators.FirstOrDefault(Function(o) o.Id = id)
    End Function

    Public Function FindByExtension(ext As String) As OperatorInfo
        Return Operators.FirstOrDefault(Function(o) o.Extension = ext)
    End Function

    Public Function NextId(Of T)(items As IEnumerable(Of T), idOf As Func(Of T, Integer)) As Integer
        Return If(items.Any(), items.Max(idOf), 0) + 1
    End Function
End Class
