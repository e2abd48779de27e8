' Keeps a per-operator call log: an in-memory binding list, newest first, backed by a
' semicolon-separated text file that is appended to on each new entry and rewritten when entries
' are pruned or linked to a recording. Callers either track a live call with StartCall then
' EndCall (ResetTracking clears it), or add finished entries directly. Each of the three ways to
' add an entry passes the shared two-second duplicate check. The operator id picks the file and is
' also written to AppSettings.CurrentOperatorId; changing it clears and reloads the list.
' Filtering and statistics read the same list, and each change raises HistoryChanged.
Imports System.IO
Imports System.Text
Imports System.ComponentModel

Namespace Services
''' <summary>
''' One log row, with every field kept as text. Time holds "HH:mm:ss" for entries added this session
''' but the full "yyyy-MM-dd HH:mm:ss" stamp for rows read from the file or rewritten. RecordingPath
''' stays unset on new entries until a recording is attached.
''' </summary>
Public Class CallLogEntry
    ''' <summary>Время записи звонка</summary>
    Public Property Time As String
    ''' <summary>Направление звонка (Incoming/Outgoing)</summary>
    Public Property Direction As String
    ''' <summary>Номер телефона</summary>
    Public Property Number As String
    ''' <summary>Статус звонка</summary>
    Public Property Status As String
    ''' <summary>Продолжительность</summary>
    Public Property Duration As String
    ''' <summary>Путь к файлу записи</summary>
    Public Property RecordingPath As String
End Class

''' <summary>
''' Статистика звонков
''' </summary>
Public Class CallStats
    ''' <summary>Общее количество звонков</summary>
    Public Property Total As Integer
    ''' <summary>Входящие звонки</summary>
    Public Property Incoming As Integer
    ''' <summary>Исходящие звонки</summary>
    Public Property Outgoing As Integer
    ''' <summary>Пропущенные звонки</summary>
    Public Property Missed As Integer
    ''' <summary>Процент входящих</summary>
    Public ReadOnly Property IncomingPercent As Integer
        Get
            ' Each share uses the whole count as its base and rounds through CInt, which rounds
            ' halves to even: 1 incoming of 3 gives 33, 2 of 3 gives 67. Missed calls are also
            ' counted in a direction, so the three shares need not add to 100.
            If Total <= 0 Then Return 0
            Return CInt(Incoming * 100.0 / Total)
        End Get
    End Property

    ''' <summary>Процент исходящих</summary>
    Public ReadOnly Property OutgoingPercent As Integer
        Get
            If Total <= 0 Then Return 0
            Return CInt(Outgoing * 100.0 / Total)
        End Get
    End Property

    ''' <summary>Процент пропущенных</summary>
    Public ReadOnly Property MissedPercent As Integer
        Get
            If Total <= 0 Then Return 0
            Return CInt(Missed * 100.0 / Total)
        End Get
    End Property
End Class

''' <summary>
''' Сервис для управления историей звонков
''' </summary>
Public Class CallHistoryService
    ''' <summary>
    ''' New entries and rows loaded from the file are both inserted at index 0, so the list runs
    ''' newest first.
    ''' </summary>
    Private ReadOnly _callHistory As New BindingList(Of CallLogEntry)
    ''' <summary>
    ''' Set by StartCall and cleared by ResetTracking, and only exposed through CallStartTime;
    ''' EndCall takes its duration from its argument instead.
    ''' </summary>
    Private _callStartTime As DateTime?
    Private _currentCallDirection As String = "-"
    Private _currentCallNumber As String = "-"
    ''' <summary>
    ''' Set once EndCall logs, so a second EndCall for the same tracked call is ignored until
    ''' StartCall or ResetTracking clears it.
    ''' </summary>
    Private _callLogged As Boolean = False
    ''' <summary>
    ''' Signature and time of the last accepted entry, shared by EndCall and both AddEntry methods
    ''' through ShouldSkipDuplicate.
    ''' </summary>
    Private _lastEntrySignature As String = ""
    Private _lastEntryAt As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Zero or positive after NormalizeOperatorId; it selects the history file through
    ''' AppSettings.GetCallHistoryFile.
    ''' </summary>
    Private _operatorId As Integer = 0

    Public Event HistoryChanged As EventHandler

    ''' <summary>Получить историю звонков</summary>
    Public ReadOnly Property History As BindingList(Of CallLogEntry)
        Get
            ' The live list, not a copy, so bound controls see inserts and clears directly.
            Return _callHistory
        End Get
    End Property

    ''' <summary>Время начала текущего звонка</summary>
    Public ReadOnly Property CallStartTime As DateTime?
        Get
            Return _callStartTime
        End Get
    End Property

    ''' <summary>Направление текущего звонка</summary>
    Public ReadOnly Property CurrentCallDirection As String
        Get
            Return _currentCallDirection
        End Get
    End Property

    ''' <summary>Номер текущего звонка</summary>
    Public ReadOnly Property CurrentCallNumber As String
        Get
            Return _currentCallNumber
        End Get
    End Property

    ''' <summary>
    ''' The file for the given operator is read here, once, after AppSettings.CurrentOperatorId has
    ''' been updated to match.
    ''' </summary>
    Public Sub New(Optional operatorId As Integer = 0)
        _operatorId = NormalizeOperatorId(operatorId)
        AppSettings.CurrentOperatorId = _operatorId
        LoadHistoryFromFile()
    End Sub

    ''' <summary>Изменить текущего оператора и перечитать историю</summary>
    Public Sub SetOperatorId(operatorId As Integer)
        Dim normalized = NormalizeOperatorId(operatorId)
        ' The comparison uses normalized ids, so -5 and 0 count as the same operator and cause no
        ' reload. The list is cleared first because loading adds to it.
        If normalized = _operatorId Then Return

        _operatorId = normalized
        AppSettings.CurrentOperatorId = _operatorId
        _callHistory.Clear()
        LoadHistoryFromFile()
        RaiseEvent HistoryChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Начать отслеживание нового звонка</summary>
    Public Sub StartCall(direction As String, number As String)
        ' Starting a call resets _callLogged but not the duplicate signature, so a matching
        ' direction, number and status within two seconds of the previous entry is still dropped.
        _currentCallDirection = direction
        _currentCallNumber = number
        _callStartTime = DateTime.Now
        _callLogged = False
    End Sub

    ''' <summary>Завершить звонок и записать его в историю</summary>
    Public Sub EndCall(status As String, Optional duration As TimeSpan? = Nothing)
        ' If the entry is skipped as a duplicate, _callLogged stays false, so a later EndCall for
        ' the same call can still log it.
        If _callLogged Then Return
        If ShouldSkipDuplicate(_currentCallDirection, _currentCallNumber, status) Then Return

        ' A call of an hour or more gets its hours too: 1 h 2 min 5 s is shown as "1:02:05".
        Dim durationText As String = If(duration.HasValue, duration.Value.ToString(If(duration.Value.TotalHours >= 1, "h\:mm\:ss", "mm\:ss")), "-")
        Dim entry As New CallLogEntry With {
            .Time = DateTime.Now.ToString("HH:mm:ss"),
            .Direction = _currentCallDirection,
            .Number = _currentCallNumber,
            .Status = status,
            .Duration = durationText
        }
        ' Memory is updated before the file; if the save fails, the entry lives in the list only
        ' until the next reload.
        _callHistory.Insert(0, entry)
        _callLogged = True
        SaveEntryToFile(entry)
        RaiseEvent HistoryChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Добавить запись в историю без отслеживания</summary>
    Public Sub AddEntry(direction As String, number As String, status As String)
        ' Works like EndCall but ignores the tracked call, so it neither needs nor changes
        ' _callLogged; the duration is always "-".
        If ShouldSkipDuplicate(direction, number, status) Then Return

        Dim entry As New CallLogEntry With {
            .Time = DateTime.Now.ToString("HH:mm:ss"),
            .Direction = direction,
            .Number = number,
            .Status = status,
            .Duration = "-"
        }
        _callHistory.Insert(0, entry)
        SaveEntryToFile(entry)
        RaiseEvent HistoryChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Добавить запись с длительностью</summary>
    Public Sub AddEntryWithDuration(direction As String, number As String, status As String, duration As TimeSpan?)
        If ShouldSkipDuplicate(direction, number, status) Then Return

        ' Under an hour the format has no hours: 65 seconds becomes "01:05"; with no duration the
        ' text is "-".
        Dim durationText As String = If(duration.HasValue, duration.Value.ToString(If(duration.Value.TotalHours >= 1, "h\:mm\:ss", "mm\:ss")), "-")
        Dim entry As New CallLogEntry With {
            .Time = DateTime.Now.ToString("HH:mm:ss"),
            .Direction = direction,
            .Number = number,
            .Status = status,
            .Duration = durationText
        }
        _callHistory.Insert(0, entry)
        SaveEntryToFile(entry)
        RaiseEvent HistoryChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns the tracked call to its placeholders, "-" for direction and number, so an EndCall
    ''' without a preceding StartCall logs those.
    ''' </summary>
    Public Sub ResetTracking()
        _callStartTime = Nothing
        _currentCallDirection = "-"
        _currentCallNumber = "-"
        _callLogged = False
    End Sub

    ''' <summary>
    ''' The window runs from the last accepted entry, because skipped entries do not update it:
    ''' same-signature entries at 0 s, 1.5 s and 2.5 s keep the first and third. A different
    ''' signature in between resets the comparison, so A, B, A within two seconds are all kept.
    ''' </summary>
    Private Function ShouldSkipDuplicate(direction As String, number As String, status As String) As Boolean
        Dim signature As String = $"{direction}|{number}|{status}"
        Dim nowAt As DateTime = DateTime.Now
        If signature = _lastEntrySignature AndAlso (nowAt - _lastEntryAt).TotalSeconds < 2 Then
            Return True
        End If
        _lastEntrySignature = signature
        _lastEntryAt = nowAt
        Return False
    End Function

    ''' <summary>Получить отфильтрованные записи истории</summary>
    ''' <param name="filter">Фильтр для записей</param>
    Public Function GetFiltered(filter As String) As BindingList(Of CallLogEntry)
        ' "Все звонки" или filter не задан — возвращаем весь список (не копию)
        If filter = "Все звонки" OrElse String.IsNullOrEmpty(filter) Then
            Return _callHistory
        End If

        ' Для конкретных фильтров — создаём отфильтрованный список
        Dim filtered As New BindingList(Of CallLogEntry)
        For Each entry In _callHistory
            ' Filter names are compared exactly; any name not listed falls to Case Else and yields
            ' an empty list. The result is a new list holding the same entry objects, so editing
            ' its entries changes the history.
            Select Case filter
                Case "Входящие"
                    If entry.Direction <> "Incoming" Then Continue For
                Case "Исходящие"
                    If entry.Direction <> "Outgoing" Then Continue For
                Case "Пропущенные", "Все пропущенные"
                    If Not IsMissedEntry(entry) Then Continue For
                Case "Входящие пропущ."
                    If entry.Direction <> "Incoming" OrElse Not IsMissedEntry(entry) Then Continue For
                Case "Исходящие не дозв."
                    If entry.Direction <> "Outgoing" OrElse Not IsMissedEntry(entry) Then Continue For
                Case Else
                    Continue For
            End Select
            filtered.Add(entry)
        Next
        Return filtered
    End Function

    ''' <summary>
    ''' A lowercased status containing "miss", "cancel" or "reject" counts as missed, so "Missed",
    ''' "Cancelled" and "Rejected" all match; a null entry or status does not.
    ''' </summary>
    Private Function IsMissedEntry(entry As CallLogEntry) As Boolean
        If entry Is Nothing OrElse entry.Status Is Nothing Then Return False
        Dim s = entry.Status.ToLower()
        Return s.Contains("miss") OrElse s.Contains("cancel") OrElse s.Contains("reject")
    End Function

    ''' <summary>Получить статистику звонков</summary>
    Public Function GetStats() As CallStats
        ' Total counts every entry, including ones whose direction is neither Incoming nor
        ' Outgoing and so adds to neither direction count.
        Dim stats As New CallStats With {
            .Total = _callHistory.Count,
            .Incoming = 0,
            .Outgoing = 0,
            .Missed = 0
        }
        For Each [call] In _callHistory
            If [call].Direction = "Incoming" Then stats.Incoming += 1
            If [call].Direction = "Outgoing" Then stats.Outgoing += 1
            ' The same test as IsMissedEntry, written inline.
            If [call].Status IsNot Nothing AndAlso
               ([call].Status.ToLower().Contains("miss") OrElse
                [call].Status.ToLower().Contains("cancel") OrElse
                [call].Status.ToLower().Contains("reject")) Then
                stats.Missed += 1
            End If
        Next
        Return stats
    End Function

    ''' <summary>Нормализовать id оператора</summary>
    Private Function NormalizeOperatorId(operatorId As Integer) As Integer
        ' Zero and all negative ids collapse to 0, so they share one history file.
        Return If(operatorId > 0, operatorId, 0)
    End Function

    ''' <summary>Получить путь к файлу истории для текущего оператора</summary>
    Private Function GetHistoryFilePath() As String
        Return AppSettings.GetCallHistoryFile(_operatorId)
    End Function

    ''' <summary>Загрузить историю из файла</summary>
    Private Sub LoadHistoryFromFile()
        ' Any read error ends loading silently and keeps the rows already added.
        Try
            Dim historyPath As String = GetHistoryFilePath()
            If Not File.Exists(historyPath) Then Return

            ' Each line needs at least five semicolon fields; shorter lines are skipped, and a
            ' sixth field, when present, is the recording path.
            For Each line In File.ReadAllLines(historyPath)
                If String.IsNullOrWhiteSpace(line) Then Continue For
                Dim parts = line.Split(";"c)
                If parts.Length >= 5 Then
                    Dim entry As New CallLogEntry With {
                        .Time = parts(0),
                        .Direction = parts(1),
                        .Number = parts(2),
                        .Status = parts(3),
                        .Duration = parts(4),
                        .RecordingPath = If(parts.Length >= 6, parts(5), "")
                    }
                    ' The file runs oldest first, so each row goes on top, as new entries do.
                    _callHistory.Insert(0, entry)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Сохранить запись в файл</summary>
    Private Sub SaveEntryToFile(entry As CallLogEntry)
        Try
            Dim historyPath As String = GetHistoryFilePath()
            Dim dir = Path.GetDirectoryName(historyPath)
            If Not String.IsNullOrWhiteSpace(dir) Then
                Directory.CreateDirectory(dir)
            End If

            ' The file gets the full date and time of saving, while the in-memory entry keeps only
            ' "HH:mm:ss"; the two agree again after a reload or rewrite.
            Dim line = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss};{entry.Direction};{entry.Number};{entry.Status};{entry.Duration};{If(entry.RecordingPath, "")}{Environment.NewLine}"
            File.AppendAllText(historyPath, line)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Очистить записи старше указанного количества дней</summary>
    Public Sub CleanupRetentionDays(retentionDays As Integer)
        ' A negative retention does nothing. With 0, only entries stamped at or after this moment
        ' are kept, and that includes entries whose time cannot be parsed, since those read as
        ' now.
        If retentionDays < 0 Then Return
        Dim threshold = DateTime.Now.AddDays(-retentionDays)
        Dim retained As New List(Of CallLogEntry)()

        For Each entry In _callHistory
            If entry Is Nothing Then Continue For
            ' Kept entries get their time rewritten in full form, so a session entry "14:05:00"
            ' becomes today's date at 14:05:00. With retentionDays 30, an entry 31 days old falls
            ' before the threshold and is dropped.
            Dim entryTime As DateTime = ParseEntryTime(entry.Time)
            If entryTime >= threshold Then
                entry.Time = entryTime.ToString("yyyy-MM-dd HH:mm:ss")
                retained.Add(entry)
            End If
        Next

        ' The list is rebuilt in its original newest-first order, then the file is rewritten to
        ' match.
        _callHistory.Clear()
        For Each entry In retained
            _callHistory.Add(entry)
        Next

        RewriteHistoryFile(retained)
        RaiseEvent HistoryChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Перезаписать файл истории</summary>
    Private Sub RewriteHistoryFile(entries As IEnumerable(Of CallLogEntry))
        Dim historyPath As String = GetHistoryFilePath()
        Dim dir = Path.GetDirectoryName(historyPath)
        If Not String.IsNullOrWhiteSpace(dir) Then
            Directory.CreateDirectory(dir)
        End If

        ' With nothing to keep, the file is deleted rather than left empty; a failed delete is
        ' ignored.
        If entries Is Nothing OrElse Not entries.Any() Then
            Try
                If File.Exists(historyPath) Then
                    File.Delete(historyPath)
                End If
            Catch
            End Try
            Return
        End If

        ' The list runs newest first; the file is written oldest first, as appending leaves it.
        Dim builder As New StringBuilder()
        For Each entry In entries.Reverse()
            If entry Is Nothing Then Continue For
            Dim entryTime As DateTime = ParseEntryTime(entry.Time)
            Dim normalizedTime As String = entryTime.ToString("yyyy-MM-dd HH:mm:ss")
            ' Normalizing also updates each entry's Time in memory.
            entry.Time = normalizedTime
            builder.AppendLine($"{normalizedTime};{entry.Direction};{entry.Number};{entry.Status};{entry.Duration};{If(entry.RecordingPath, "")}")
        Next

        ' Write errors are not caught here: AttachRecording catches them, while
        ' CleanupRetentionDays passes them on before raising HistoryChanged.
        File.WriteAllText(historyPath, builder.ToString())
    End Sub

    Public Sub AttachRecording(info As RecordingInfo)
        If info Is Nothing OrElse String.IsNullOrWhiteSpace(info.FilePath) Then Return

        ' Entries are stamped when the call ends, so the target is the recording's end, which is
        ' start plus length; with no positive length the start is used.
        Dim targetTime As DateTime = info.StartedAt
        If info.DurationSeconds > 0 Then
            targetTime = info.StartedAt.AddSeconds(info.DurationSeconds)
        End If

        Dim candidate As CallLogEntry = Nothing
        Dim smallestDelta As Double = Double.MaxValue

        ' Candidates are entries with no recording yet whose direction and number match. The list
        ' runs newest first and only a strictly smaller gap replaces the choice, so on a tie the
        ' newer entry wins.
        For Each entry In _callHistory
            If entry Is Nothing Then Continue For
            If Not String.IsNullOrWhiteSpace(entry.RecordingPath) Then Continue For
            If Not DirectionMatches(entry.Direction, info.Direction) Then Continue For
            If Not NumberMatches(entry.Number, info.Number) Then Continue For

            Dim delta = Math.Abs((ParseEntryTime(entry.Time) - targetTime).TotalSeconds)
            If delta < smallestDelta Then
                smallestDelta = delta
                candidate = entry
            End If
        Next

        ' The best gap must be at most 300 seconds. A recording started at 10:00:00 and lasting 90
        ' s targets 10:01:30, so an entry at 10:01:32 (gap 2) is linked, while one at 10:08:00
        ' (gap 390) is not.
        If candidate IsNot Nothing AndAlso smallestDelta <= 300 Then
            ' The file is rewritten so the link survives a reload. A failed write leaves the link
            ' in memory only.
            candidate.RecordingPath = info.FilePath
            Try
                RewriteHistoryFile(_callHistory)
            Catch
            End Try
            RaiseEvent HistoryChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Private Function ParseEntryTime(value As String) As DateTime
        ' Blank or unparseable text reads as the current moment; a time-only value such as
        ' "14:05:00" parses onto today's date.
        If String.IsNullOrWhiteSpace(value) Then Return DateTime.Now
        Dim parsed As DateTime
        If DateTime.TryParse(value, parsed) Then
            Return parsed
        End If
        Return DateTime.Now
    End Function

    Private Function DirectionMatches(entryDirection As String, infoDirection As String) As Boolean
        ' A blank direction on either side matches anything; otherwise the test is trimmed,
        ' case-insensitive equality.
        If String.IsNullOrWhiteSpace(entryDirection) OrElse String.IsNullOrWhiteSpace(infoDirection) Then Return True
        Return String.Equals(entryDirection.Trim(), infoDirection.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function NumberMatches(entryNumber As String, infoNumber As String) As Boolean
        Dim digitsEntry = ExtractDigits(entryNumber)
        Dim digitsInfo = ExtractDigits(infoNumber)

        ' A number with no digits matches any number.
        If String.IsNullOrWhiteSpace(digitsEntry) OrElse String.IsNullOrWhiteSpace(digitsInfo) Then Return True
        If digitsEntry = digitsInfo Then Return True
        ' A suffix match lets a local form match a full one: "345-67-89" gives 3456789, which ends
        ' 79123456789.
        If digitsEntry.EndsWith(digitsInfo) OrElse digitsInfo.EndsWith(digitsEntry) Then Return True

        ' Numbers that differ only in prefix still match on their last seven digits. "+7 912
        ' 345-67-89" and "8 912 345-67-89" give 79123456789 and 89123456789; neither is a suffix
        ' of the other, but both end in 3456789.
        If digitsEntry.Length >= 7 AndAlso digitsInfo.Length >= 7 Then
            Dim suffixEntry = digitsEntry.Substring(digitsEntry.Length - 7)
            Dim suffixInfo = digitsInfo.Substring(digitsInfo.Length - 7)
            If suffixEntry = suffixInfo Then Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Keeps only characters that Char.IsDigit accepts; null or blank input gives an empty string.
    ''' </summary>
    Private Function ExtractDigits(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Return New String(value.Where(Function(ch) Char.IsDigit(ch)).ToArray())
    End Function

    ''' <summary>Очистить всю историю</summary>
    Public Sub ClearHistory()
        ' Memory is cleared first, and HistoryChanged is raised even if deleting the file fails.
        _callHistory.Clear()
        Try
            Dim historyPath As String = GetHistoryFilePath()
            If File.Exists(historyPath) Then File.Delete(historyPath)
        Catch
        End Try
        RaiseEvent HistoryChanged(Me, EventArgs.Empty)
    End Sub
End Class
End Namespace
