''' <summary>
''' Jobs 1-7: sign-in, registration, presence and log-out, driven through the main form.
''' </summary>
<Collection("UI")>
Public Class SessionTests
    Private ReadOnly _server As ServerFixture

    Public Sub New(server As ServerFixture)
        _server = server
    End Sub

    <Fact>
    Public Sub SignInConnectsChatAndRegistersThePhone()
        Using form As New Form1()
            form.Show()
            SignIn(form, _server, "op1", "op1pass")
            PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
            Assert.Equal("Онлайн", form.lblRegStatus.Text)
            PumpUntil(Function() _server.Output.Contains("/ws/supervisor/"), "supervisor socket")
            form.Close()
        End Using
    End Sub
End Class
