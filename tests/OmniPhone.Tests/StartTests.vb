''' <summary>
''' The start: the main form, made as My.MyApplication makes it, opens with its dial pad and
''' navigation bar.
''' </summary>
<Collection("UI")>
Public Class StartTests

    <Fact>
    Public Sub MainFormShowsDialPadAndNavigationBar()
        Using form As New Form1()
            form.Show()
            Application.DoEvents()
            For Each name In {"btn0", "btn5", "btnHash", "btnNavPhone", "btnNavContacts", "btnNavHistory", "btnNavMessages", "btnNavStats"}
                Dim found = form.Controls.Find(name, True)
                Assert.True(found.Length = 1 AndAlso found(0).Visible, name)
            Next
            Assert.Equal("OmniPhone", form.Text)
            form.Close()
        End Using
    End Sub
End Class
