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
            For Each button As Control In {form.btn0, form.btn5, form.btnHash, form.btnNavPhone, form.btnNavContacts, form.btnNavHistory, form.btnNavMessages, form.btnNavStats}
                Assert.True(button.Visible)
            Next
            Assert.Equal("OmniPhone", form.Text)
            Shut(form)
        End Using
    End Sub
End Class
