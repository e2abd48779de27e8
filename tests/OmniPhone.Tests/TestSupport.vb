Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test runs in this one collection: WinForms wants one thread at a time, and they share the
''' stand-in server.
''' </summary>
<CollectionDefinition("UI")>
Public Class UiCollection
    Implements ICollectionFixture(Of ServerFixture)
End Class

''' <summary>
''' Starts stubs/Server (dotnet run) on free loopback ports and stops it at the end. The program's own
''' saved settings and files are cleared first, so every run starts like a fresh install.
''' </summary>
Public Class ServerFixture
    Implements IDisposable

    Public ReadOnly HttpPort As Integer = FreePort(SocketType.Stream, ProtocolType.Tcp)
    Public ReadOnly SipPort As Integer = FreePort(SocketType.Dgram, ProtocolType.Udp)
    Private ReadOnly _output As New StringBuilder()
    Private ReadOnly _process As Process

    Public ReadOnly Property Url As String
        Get
            Return $"http://127.0.0.1:{HttpPort}"
        End Get
    End Property

    ''' <summary>Everything the server printed so far.</summary>
    Public ReadOnly Property Output As String
        Get
            SyncLock _output
                Return _output.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub New()
        ' On a machine without a sound card Mono's system sounds never return, each holding a pool
        ' thread, until the pool starves; ALSA's null device plays them instead.
        Dim nullSound = Path.Combine(Path.GetTempPath(), "omniphone-null-sound.conf")
        File.WriteAllText(nullSound, "pcm.!default { type null }")
        Environment.SetEnvironmentVariable("ALSA_CONFIG_PATH", nullSound)
        Registry.CurrentUser.DeleteSubKeyTree("Software\OmniPhone", False)
        Dim appData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OmniPhone")
        If Directory.Exists(appData) Then Directory.Delete(appData, True)

        Dim root = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(root, "stubs", "Server"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim info As New ProcessStartInfo("dotnet", $"run --project ""{Path.Combine(root, "stubs", "Server")}"" -- {HttpPort} {SipPort}") With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .RedirectStandardInput = True
        }
        _process = Process.Start(info)
        AddHandler _process.OutputDataReceived, AddressOf OnOutput
        AddHandler _process.ErrorDataReceived, AddressOf OnOutput
        _process.BeginOutputReadLine()
        _process.BeginErrorReadLine()

        Dim deadline = DateTime.Now.AddSeconds(120)
        While True
            Try
                Admin("GET", "/admin/state/")
                Exit While
            Catch ex As WebException When DateTime.Now < deadline AndAlso Not _process.HasExited
                Threading.Thread.Sleep(500)
            End Try
        End While
    End Sub

    Private Sub OnOutput(sender As Object, e As DataReceivedEventArgs)
        If e.Data Is Nothing Then Return
        SyncLock _output
            _output.AppendLine(e.Data)
        End SyncLock
    End Sub

    ''' <summary>Calls one of the server's admin endpoints and returns its body.</summary>
    Public Function Admin(method As String, pathAndQuery As String) As String
        Using client As New WebClient()
            If method = "GET" Then Return client.DownloadString(Url & pathAndQuery)
            Return client.UploadString(Url & pathAndQuery, method, "")
        End Using
    End Function

    Private Shared Function FreePort(kind As SocketType, protocol As ProtocolType) As Integer
        Using socket As New Socket(AddressFamily.InterNetwork, kind, protocol)
            socket.Bind(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(socket.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' dotnet run leaves the server itself as its child.
            Process.Start("pkill", $"-P {_process.Id}").WaitForExit()
            _process.Kill()
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' Drives the real forms: pumps the message loop, answers modal dialogs, reads private state.
''' </summary>
Public Module Ui

    Public Sub PumpUntil(condition As Func(Of Boolean), what As String, Optional timeoutMs As Integer = 20000)
        Dim watch = Stopwatch.StartNew()
        ' A message box that pops up meanwhile runs its own loop inside DoEvents; past the deadline
        ' it is closed, so the wait ends as a failure instead of hanging the run.
        Using guard As New Timer With {.Interval = 500}
            AddHandler guard.Tick, Sub()
                                       If watch.ElapsedMilliseconds <= timeoutMs Then Return
                                       For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                           dialog.Close()
                                       Next
                                   End Sub
            guard.Start()
            While Not condition()
                If watch.ElapsedMilliseconds > timeoutMs Then Throw New TimeoutException(what)
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
        End Using
    End Sub

    Public Sub Pump(milliseconds As Integer)
        Dim watch = Stopwatch.StartNew()
        PumpUntil(Function() watch.ElapsedMilliseconds >= milliseconds, "pump", milliseconds + 10000)
    End Sub

    ''' <summary>
    ''' Closes the main form as a user does and waits until it is gone: a registered phone first
    ''' unregisters, and the closed form drops its sockets.
    ''' </summary>
    Public Sub Shut(form As Form1)
        form.Close()
        PumpUntil(Function() form.IsDisposed, "close", 30000)
        ' A dialog a test waited for in vain must not be answered in the next test.
        For Each waiting In _dialogWaits.ToList()
            waiting.Dispose()
        Next
        _dialogWaits.Clear()
    End Sub

    Private ReadOnly _dialogWaits As New List(Of Timer)

    ''' <summary>Runs action on the dialog of type T as soon as it shows (it may be modal).</summary>
    Public Sub OnDialog(Of T As Form)(action As Action(Of T))
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                   If dialog Is Nothing OrElse Not dialog.Visible Then Return
                                   timer.Stop()
                                   timer.Dispose()
                                   _dialogWaits.Remove(timer)
                                   action(dialog)
                               End Sub
        _dialogWaits.Add(timer)
        timer.Start()
    End Sub

    Private Function Member(target As Object, name As String) As MemberInfo
        Dim type = target.GetType()
        While type IsNot Nothing
            Dim found = type.GetMember(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
            If found.Length > 0 Then Return found(0)
            type = type.BaseType
        End While
        Throw New MissingMemberException(target.GetType().Name, name)
    End Function

    ''' <summary>Reads a private field or property.</summary>
    Public Function Peek(Of T)(target As Object, name As String) As T
        Dim m = Member(target, name)
        If TypeOf m Is FieldInfo Then Return CType(DirectCast(m, FieldInfo).GetValue(target), T)
        Return CType(DirectCast(m, PropertyInfo).GetValue(target), T)
    End Function

    ''' <summary>Calls a private method.</summary>
    Public Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Return DirectCast(Member(target, name), MethodInfo).Invoke(target, args)
    End Function

    ''' <summary>
    ''' Signs in the way a user does: the Messages view opens the login dialog, which is filled in
    ''' and sent.
    ''' </summary>
    Public Sub SignIn(form As Form1, server As ServerFixture, user As String, password As String)
        ' A phone left open by a failed test would still hold the line.
        For Each leftover In Application.OpenForms.OfType(Of Form1)().Where(Function(f) f IsNot form).ToList()
            Shut(leftover)
        Next
        OnDialog(Of ChatLoginForm)(Sub(dialog)
                                       Peek(Of TextBox)(dialog, "txtServer").Text = server.Url
                                       Peek(Of TextBox)(dialog, "txtUsername").Text = user
                                       Peek(Of TextBox)(dialog, "txtPassword").Text = password
                                       Peek(Of Button)(dialog, "btnLogin").PerformClick()
                                   End Sub)
        form.btnNavMessages.PerformClick()
        PumpUntil(Function() Peek(Of Boolean)(form, "_isChatLoggedIn"), "sign-in")
    End Sub
End Module
