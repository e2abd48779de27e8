Imports Microsoft.Win32

''' <summary>
''' Jobs 1-7: sign-in, registration, presence and log-out, driven through the main form.
''' </summary>
<Collection("UI")>
Public Class SessionTests
    Private ReadOnly _server As ServerFixture

    Public Sub New(server As ServerFixture)
        _server = server
    End Sub

    ''' <summary>What the server printed since mark (a length of Output taken before).</summary>
    Private Function Since(mark As Integer) As String
        Return _server.Output.Substring(mark)
    End Function

    ''' <summary>Opens the status menu from the status card and clicks one of its items.</summary>
    Private Shared Sub PickStatus(form As Form1, item As String)
        Invoke(form, "lblRegStatus_Click", form.lblRegStatus, EventArgs.Empty)
        Peek(Of ToolStripMenuItem)(form, item).PerformClick()
    End Sub

    ' Jobs 1 and 3: sign-in loads the chat and call data, opens both sockets and registers the
    ' phone from the login's sip_config.
    <Fact>
    Public Sub SignInConnectsChatAndRegistersThePhone()
        Dim mark = _server.Output.Length
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
            Assert.Equal("Онлайн", form.lblRegStatus.Text)
            PumpUntil(Function() Since(mark).Contains("WS supervisor open: op1") AndAlso Since(mark).Contains("WS chat open: op1"), "both sockets")
            PumpUntil(Function() Peek(Of Boolean)(form, "_callTagsLoaded"), "call topics")
            PumpUntil(Function() Peek(Of System.Collections.IList)(form, "_chatContacts")?.Count = 2, "chat contacts")
            Assert.Contains("101 registered", Since(mark))
            ' A server address with no port puts the sockets on port 7001.
            Assert.Equal("wss://pbx.example:7001/ws/chat/", Invoke(New ChatWebSocketClient(), "BuildWebSocketUrl", "https://pbx.example"))

            ' After the chat socket drops, the Messages view signs in again on the session that
            ' still holds, and the chat list reloads.
            Dim chatList = Peek(Of ListView)(Peek(Of ChatPanel)(form, "_chatPanel"), "lstContacts")
            Peek(Of ChatPanel)(form, "_chatPanel").SetContacts(New List(Of Chat.ChatContact)())
            Invoke(form, "OnChatDisconnected", Nothing, "Server closed connection")
            form.btnNavPhone.PerformClick()
            Control.CheckForIllegalCrossThreadCalls = True
            Try
                SignIn(form, _server, "op1", "op1pass")
                PumpUntil(Function() chatList.Items.Count = 3, "chat list reloaded")
            Finally
                Control.CheckForIllegalCrossThreadCalls = False
            End Try
            Shut(form)
        End Using
    End Sub

    ' Job 1, error paths: a wrong password shows the server's message in the login dialog and
    ' changes nothing; an empty field is refused by the dialog itself.
    <Fact>
    Public Sub WrongPasswordShowsServerMessageAndEmptyFieldIsRefused()
        Dim mark = _server.Output.Length
        Dim shownError As String = Nothing
        Dim emptyError As String = Nothing
        Dim done = False
        Using form As New Form1()
            form.Show()
            OnDialog(Of ChatLoginForm)(
                Sub(dialog)
                    Peek(Of TextBox)(dialog, "txtServer").Text = _server.Url
                    Peek(Of TextBox)(dialog, "txtUsername").Text = "op1"
                    Peek(Of TextBox)(dialog, "txtPassword").Text = "wrong"
                    Peek(Of Button)(dialog, "btnLogin").PerformClick()
                    OnDialog(Of ChatLoginForm)(
                        Sub(again)
                            shownError = Peek(Of Label)(again, "lblStatus").Text
                            Peek(Of TextBox)(again, "txtPassword").Text = ""
                            Peek(Of Button)(again, "btnLogin").PerformClick()
                            emptyError = Peek(Of Label)(again, "lblStatus").Text
                            Assert.True(again.Visible)
                            Peek(Of Button)(again, "btnCancel").PerformClick()
                            done = True
                        End Sub)
                End Sub)
            form.btnNavMessages.PerformClick()
            PumpUntil(Function() done, "second login dialog")
            Pump(300)
            Assert.Equal("Неверный логин или пароль", shownError)
            Assert.Equal("Введите пароль", emptyError)
            Assert.False(Peek(Of Boolean)(form, "_isChatLoggedIn"))
            Assert.False(Peek(Of Boolean)(form, "_isRegistered"))
            Assert.Equal("Оффлайн", form.lblRegStatus.Text)
            Assert.Equal(1, System.Text.RegularExpressions.Regex.Matches(Since(mark), "POST /api/login/").Count)
            Assert.DoesNotContain("REGISTER", Since(mark))
            Shut(form)
        End Using
    End Sub

    ' Job 2: with "remember" ticked the next start signs in and registers by itself.
    <Fact>
    Public Sub RememberedSignInHappensAtTheNextStart()
        Try
            Using first As New Form1()
                first.Show()
                OnDialog(Of ChatLoginForm)(Sub(dialog)
                                               Peek(Of TextBox)(dialog, "txtServer").Text = _server.Url
                                               Peek(Of TextBox)(dialog, "txtUsername").Text = "op2"
                                               Peek(Of TextBox)(dialog, "txtPassword").Text = "op2pass"
                                               Peek(Of CheckBox)(dialog, "chkRemember").Checked = True
                                               Peek(Of Button)(dialog, "btnLogin").PerformClick()
                                           End Sub)
                first.btnNavMessages.PerformClick()
                PumpUntil(Function() Peek(Of Boolean)(first, "_isRegistered"), "first registration")
                Shut(first)
            End Using

            Dim mark = _server.Output.Length
            Using second As New Form1()
                second.Show()
                PumpUntil(Function() Peek(Of Boolean)(second, "_isRegistered"), "registration at start")
                Assert.True(Peek(Of Boolean)(second, "_isChatLoggedIn"))
                Assert.Empty(Application.OpenForms.OfType(Of ChatLoginForm)())
                Assert.Contains("""username"":""op2""", Since(mark))
                Assert.Equal("Онлайн", second.lblRegStatus.Text)
                Shut(second)
            End Using
        Finally
            Registry.CurrentUser.DeleteSubKeyTree("Software\OmniPhone\Chat", False)
        End Try
    End Sub

    ' Job 4: the status menu, picked before signing in, opens the login; Away then pauses the
    ' operator on the server and Online unpauses it.
    <Fact>
    Public Sub StatusMenuSignsInThenAwayPausesAndOnlineUnpauses()
        Dim mark = _server.Output.Length
        Using form As New Form1()
            form.Show()
            OnDialog(Of ChatLoginForm)(Sub(dialog)
                                           Peek(Of TextBox)(dialog, "txtServer").Text = _server.Url
                                           Peek(Of TextBox)(dialog, "txtUsername").Text = "op1"
                                           Peek(Of TextBox)(dialog, "txtPassword").Text = "op1pass"
                                           Peek(Of Button)(dialog, "btnLogin").PerformClick()
                                       End Sub)
            PickStatus(form, "_statusItemOnline")
            PumpUntil(Function() Since(mark).Contains("call_control: op1 (101) unpause"), "unpause after registration")
            Assert.Equal("Онлайн", form.lblRegStatus.Text)

            mark = _server.Output.Length
            PickStatus(form, "_statusItemAway")
            PumpUntil(Function() Since(mark).Contains("call_control: op1 (101) pause"), "pause")
            Assert.Equal("Отошел", form.lblRegStatus.Text)

            mark = _server.Output.Length
            PickStatus(form, "_statusItemOnline")
            PumpUntil(Function() Since(mark).Contains("call_control: op1 (101) unpause"), "unpause")
            Assert.Equal("Онлайн", form.lblRegStatus.Text)
            Shut(form)
        End Using
    End Sub

    ' Job 5 (and the unregister of job 3): Offline logs out of the server and unregisters the phone.
    <Fact>
    Public Sub OfflineLogsOutAndUnregisters()
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
            Dim mark = _server.Output.Length
            PickStatus(form, "_statusItemOffline")
            PumpUntil(Function() Since(mark).Contains("101 unregistered"), "REGISTER Expires 0")
            PumpUntil(Function() Since(mark).Contains("WS chat closed: op1"), "chat socket closed")
            Assert.Equal("Оффлайн", form.lblRegStatus.Text)
            Assert.False(Peek(Of Boolean)(form, "_isChatLoggedIn"))
            Assert.False(Peek(Of Timer)(form, "tmrKeepAlive").Enabled)
            Shut(form)
        End Using
    End Sub

    ' Job 6: while registered the 20-second keep-alive runs and each tick sends OPTIONS.
    <Fact>
    Public Sub KeepAliveSendsOptionsWhileRegistered()
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
            Dim timer = Peek(Of Timer)(form, "tmrKeepAlive")
            Assert.True(timer.Enabled)
            Assert.Equal(20000, timer.Interval)
            Dim mark = _server.Output.Length
            Invoke(form, "tmrKeepAlive_Tick", timer, EventArgs.Empty)
            PumpUntil(Function() Since(mark).Contains("<< OPTIONS sip:127.0.0.1:" & _server.SipPort), "OPTIONS")
            Shut(form)
        End Using
    End Sub

    ' Job 7: a registration the server refuses shows on the status card and the banner.
    <Fact>
    Public Sub RefusedRegistrationShowsOnCardAndBanner()
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
            Assert.False(Peek(Of Panel)(form, "_statusBannerPanel").Visible)
            Dim mark = _server.Output.Length
            Invoke(form, "ShowSipLoginDialog", "127.0.0.1:" & _server.SipPort, "101", "not-the-password")
            PumpUntil(Function() form.lblRegStatus.Text = "Ошибка регистрации", "failed state on the card")
            Assert.Contains("REGISTER 101: wrong password", Since(mark))
            Assert.False(Peek(Of Boolean)(form, "_isRegistered"))
            Assert.True(Peek(Of Panel)(form, "_statusBannerPanel").Visible)
            Assert.Equal("Ошибка регистрации", Peek(Of Label)(form, "_statusBannerLabel").Text)

            ' The port given apart from the server is the one registered with.
            mark = _server.Output.Length
            Invoke(form, "DoRegister", "127.0.0.1", "101", "sip101", CStr(_server.SipPort), "UDP")
            PumpUntil(Function() Since(mark).Contains("101 registered"), "registration on the given port")
            Shut(form)
        End Using
    End Sub
End Class
