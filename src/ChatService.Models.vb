''' <summary>
''' Plain data holders that the service fills and returns. AppUpdateInfo reports an update check
''' through a success flag with error text, version strings, a download URL and release notes.
''' CallStats carries call counts, percentages and state durations. All string properties start
''' non-null, so readers can use them without null checks.
''' </summary>
Public Class AppUpdateInfo
    Public Property Success As Boolean
    Public Property ErrorMessage As String = ""
    Public Property UpdateEnabled As Boolean = True
    Public Property LatestVersion As String = ""
    Public Property MinimumVersion As String = ""
    Public Property DownloadUrl As String = ""
    Public Property ReleaseNotes As String = ""
End Class

''' <summary>
''' Each duration is kept twice, as raw seconds and as a display string starting at "0 м". Nothing
''' here keeps the two in step, so code that sets one must also set the other. The percent fields
''' are plain integers with no range check.
''' </summary>
Public Class CallStats
    Public Property TotalCalls As Integer
    Public Property TotalAnswered As Integer
    Public Property TotalPercent As Integer
    Public Property IncomingTotal As Integer
    Public Property IncomingAnswered As Integer
    Public Property IncomingPercent As Integer
    Public Property OutgoingTotal As Integer
    Public Property OutgoingAnswered As Integer
    Public Property OutgoingPercent As Integer
    Public Property TalkTimeSeconds As Integer
    Public Property TalkTimeStr As String = "0 м"
    Public Property BusyTimeSeconds As Integer
    Public Property BusyTimeStr As String = "0 м"
    Public Property AwayTimeSeconds As Integer
    Public Property AwayTimeStr As String = "0 м"
    Public Property IdleTimeSeconds As Integer
    Public Property IdleTimeStr As String = "0 м"
    Public Property RejectedTotal As Integer
    Public Property RejectedPercent As Integer
    Public Property TalkPercent As Integer
    Public Property BusyPercent As Integer
    Public Property AwayPercent As Integer
    Public Property IdlePercent As Integer
    ''' <summary>
    ''' StartShift and WorkTime start as "-", not empty, so an unfilled shift shows a visible
    ''' placeholder.
    ''' </summary>
    Public Property StartShift As String = "-"
    Public Property WorkTime As String = "-"
    Public Property WorkTimeSeconds As Integer ' Время с начала смены в секундах
End Class
