' Appends text to SIP log files without blocking callers. Append queues entries into a bounded
' collection, and a single long-running worker, started on first use, writes them in order. Writes
' happen under a lock. The first write of each day truncates a log last written on an earlier day.
' On process exit the queue is closed and the worker gets a short time to drain it.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading

Namespace Services
    Public NotInheritable Class SipLogWriter
        Private Sub New()
        End Sub

        Private Class LogEntry
            Public Property Path As String
            Public Property Text As String
        End Class

        Private Const QueueCapacity As Integer = 10000
        ''' <summary>
        ''' Bounded at 10000 entries; TryAdd drops new entries rather than blocking when it is full.
        ''' </summary>
        Private Shared ReadOnly _queue As New BlockingCollection(Of LogEntry)(New ConcurrentQueue(Of LogEntry)(), QueueCapacity)
        Private Shared ReadOnly _fileLock As New Object()
        Private Shared ReadOnly _worker As New Lazy(Of Task)(AddressOf StartWorker)
        ''' <summary>
        ''' One date shared by all log paths, so the daily reset check runs once per day per
        ''' process, on whichever path is written first.
        ''' </summary>
        Private Shared _activeLogDate As Date? = Nothing

        Shared Sub New()
            AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit
        End Sub

        Public Shared Sub Append(path As String, text As String)
            If String.IsNullOrEmpty(text) Then Return
            Try
                Dim fullPath = ResolvePath(path)
                ' Reading Value starts the worker on the first Append; later calls reuse it.
                Dim worker = _worker.Value
                ' After CompleteAdding at shutdown this throws, and the surrounding Catch discards
                ' the entry.
                _queue.TryAdd(New LogEntry() With {.Path = fullPath, .Text = text})
            Catch
            End Try
        End Sub

        Private Shared Function StartWorker() As Task
            Return Task.Factory.StartNew(
                Sub() ProcessQueue(),
                CancellationToken.None,
                TaskCreationOptions.LongRunning,
                TaskScheduler.Default)
        End Function

        Private Shared Sub ProcessQueue()
            Try
                ' Blocks while the queue is empty and ends only after CompleteAdding once the
                ' remaining entries are written.
                For Each entry In _queue.GetConsumingEnumerable()
                    WriteEntry(entry)
                Next
            Catch
            End Try
        End Sub

        Private Shared Sub WriteEntry(entry As LogEntry)
            If entry Is Nothing OrElse String.IsNullOrEmpty(entry.Text) Then Return
            Try
                SyncLock _fileLock
                    ResetIfNewDay(entry.Path)
                    File.AppendAllText(entry.Path, entry.Text)
                End SyncLock
            Catch
            End Try
        End Sub

        Private Shared Function ResolvePath(path As String) As String
            ' A blank path falls back to "sip_log.txt", resolved against the current directory.
            Return IO.Path.GetFullPath(If(String.IsNullOrWhiteSpace(path), "sip_log.txt", path))
        End Function

        Private Shared Sub ResetIfNewDay(logPath As String)
            Dim today = Date.Today

            If _activeLogDate.HasValue AndAlso _activeLogDate.Value = today Then
                Return
            End If

            Dim dir = Path.GetDirectoryName(logPath)
            If Not String.IsNullOrWhiteSpace(dir) Then
                Directory.CreateDirectory(dir)
            End If

            If File.Exists(logPath) Then
                Dim lastWrite = File.GetLastWriteTime(logPath).Date
                ' Truncates only a log last written on an earlier day, so restarting on the same
                ' day keeps that day's entries.
                If lastWrite <> today Then
                    File.WriteAllText(logPath, "")
                End If
            End If

            _activeLogDate = today
        End Sub

        Private Shared Sub OnProcessExit(sender As Object, e As EventArgs)
            Try
                _queue.CompleteAdding()
                If _worker.IsValueCreated Then
                    ' Waits at most 1500 ms, so entries still queued after that may be lost.
                    _worker.Value.Wait(1500)
                End If
            Catch
            End Try
        End Sub
    End Class
End Namespace
