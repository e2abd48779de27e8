Imports System.Collections
Imports OmniPhone.Services

''' <summary>
''' Jobs 8-19: calls from the main form, signed in and registered to the stand-in server.
''' </summary>
<Collection("UI")>
Public Class CallTests
    ''' <summary>
    ''' Fixture shared across the "UI" collection: tests compare against its Output from a mark
    ''' taken at their start, because that output also holds earlier tests' lines.
    ''' </summary>
    Private ReadOnly _server As ServerFixture

    Public Sub New(server As ServerFixture)
        _server = server
    End Sub

    ''' <summary>
    ''' Returns a shown, signed-in form that has already registered; the caller owns it and disposes
    ''' it through Using.
    ''' </summary>
    Private Function SignedIn() As Form1
        Dim form As New Form1()
        form.Show()
        SignIn(form, _server, "op1", "op1pass")
        PumpUntil(Function() Peek(Of Boolean)(form, "_isRegistered"), "registration")
        Return form
    End Function

    Private Function Sip(form As Form1) As SipService
        Return Peek(Of SipService)(form, "_sipService")
    End Function

    ''' <summary>Waits until the server prints text after the given mark of its output.</summary>
    Private Sub ServerSays(mark As Integer, text As String)
        ' Searching only past the mark means a line printed by an earlier test cannot satisfy the
        ' wait; the ordinal comparison matches the text exactly.
        PumpUntil(Function() _server.Output.IndexOf(text, mark, StringComparison.Ordinal) >= 0, text)
    End Sub

    Private Sub Dial(form As Form1, number As String)
        ' The number box gets focus before the text is set and Call is clicked, as when a user
        ' types; the wait ends only once the card shows the in-call status.
        form.txtNumber.Focus()
        form.txtNumber.Text = number
        form.btnCall.PerformClick()
        PumpUntil(Function() form.lblActiveStatus.Text = "Разговор", "call answered")
    End Sub

    Private Sub Ring(from As String, Optional hangupAfter As Integer = 0)
        ' hangup_after is added only when it is positive, e.g. Ring("901112255", 2) posts
        ' /admin/ring/?ext=101&from=901112255&hangup_after=2, while the default of 0 leaves the
        ' caller on the line.
        _server.Admin("POST", $"/admin/ring/?ext=101&from={from}" & If(hangupAfter > 0, $"&hangup_after={hangupAfter}", ""))
    End Sub

    Private Function BannerButton(form As Form1, name As String) As Button
        Return Peek(Of Button)(form, name)
    End Function

    <Fact>
    Public Sub EnterPlacesTheCallAndCardAndBannerShowIt()
        Using form = SignedIn()
            Dim mark = _server.Output.Length
            form.txtNumber.Focus()
            form.txtNumber.Text = "901234567"
            ' Enter goes straight to the KeyDown handler; the INVITE to 998901234567 shows that
            ' the nine-digit number was given the country code.
            Invoke(form, "Number_KeyDown", form.txtNumber, New KeyEventArgs(Keys.Enter))
            ServerSays(mark, "INVITE sip:998901234567@")
            PumpUntil(Function() form.lblActiveStatus.Text = "Разговор", "connected")
            ' A duration other than 00:00 shows that the call timer is running, not just that the
            ' call was set up.
            PumpUntil(Function() form.lblActiveDuration.Text <> "00:00", "running duration")
            Assert.Equal("901234567", form.lblActiveNumber.Text)
            Assert.Equal("901234567", Peek(Of Label)(form, "_callBannerNumber").Text)
            Dim status = Peek(Of Label)(form, "_callBannerStatus")
            Assert.StartsWith("Разговор  00:0", status.Text)
            ' The status line lies inside the banner, where it can be seen.
            Dim banner = Peek(Of Panel)(form, "_callBannerPanel")
            ' The label's rectangle is mapped to the screen and back into the banner, and Contains
            ' on a rectangle requires it to lie wholly inside.
            Assert.True(banner.ClientRectangle.Contains(banner.RectangleToClient(status.RectangleToScreen(status.ClientRectangle))))
            ' The Calls view, which the call opened, shows the call buttons too; its END hangs up.
            Dim view = form.pnlViewCalls
            ' Each button must be visible, on this form and wholly inside the Calls view; its text
            ' names the failing button in the assertion message.
            For Each button In {form.btnHold, form.btnTransfer, form.btnMute, form.btnHangup}
                Assert.True(button.Visible AndAlso button.FindForm() Is form AndAlso
                            view.ClientRectangle.Contains(view.RectangleToClient(button.RectangleToScreen(button.ClientRectangle))), button.Text)
            Next
            form.btnHangup.PerformClick()
            ServerSays(mark, "101 hung up")
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub DialPadKeysSendDtmfInACall()
        Using form = SignedIn()
            Dim mark = _server.Output.Length
            Dial(form, "200")
            ' The keys are pressed during the answered call to 200, and both digits must reach the
            ' server after the mark.
            form.btn5.PerformClick()
            form.btnHash.PerformClick()
            ServerSays(mark, "DTMF 5 from 101")
            ServerSays(mark, "DTMF # from 101")
            BannerButton(form, "_btnBannerHangup").PerformClick()
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub IncomingCallAnsweredFromTheWindow()
        Using form = SignedIn()
            Dim mark = _server.Output.Length
            Dim shown As String = Nothing
            OnDialog(Of IncomingCallForm)(Sub(dialog)
                                              shown = dialog.lblCaller.Text
                                              dialog.btnAnswer.PerformClick()
                                          End Sub)
            Ring("901112233")
            ServerSays(mark, "101 answered 901112233")
            PumpUntil(Function() form.lblActiveStatus.Text = "Разговор", "connected")
            Assert.Equal("901112233", shown)
            Assert.Equal("901112233", form.lblActiveNumber.Text)
            BannerButton(form, "_btnBannerHangup").PerformClick()
            ServerSays(mark, "101 hung up")
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub DeclineSends603AndThenTheFollowUpCall()
        Using form = SignedIn()
            Dim mark = _server.Output.Length
            ' Declining must send 603; the wait below then expects the program itself to dial 441
            ' and that call to connect.
            OnDialog(Of IncomingCallForm)(Sub(dialog) dialog.btnReject.PerformClick())
            Ring("901112244")
            ServerSays(mark, "101 refused 901112244 (603)")
            ServerSays(mark, "INVITE sip:441@")
            PumpUntil(Function() form.lblActiveNumber.Text = "441" AndAlso form.lblActiveStatus.Text = "Разговор", "follow-up call")
            BannerButton(form, "_btnBannerHangup").PerformClick()
            ServerSays(mark, "101 hung up")
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub CallerHangingUpWhileRingingClosesTheWindow()
        Using form = SignedIn()
            Dim mark = _server.Output.Length
            Dim shown = False
            OnDialog(Of IncomingCallForm)(Sub(dialog) shown = True)
            ' No answer handler is armed, so the window stays up until the caller gives up after
            ' two seconds.
            Ring("901112255", 2)
            ServerSays(mark, "901112255 hung up while ringing")
            Assert.True(shown)
            PumpUntil(Function() Not Application.OpenForms.OfType(Of IncomingCallForm)().Any(), "window closed")
            Assert.Equal("Call Cancelled", form.lblStatus.Text)
            ' Both the window and the SIP service's incoming-call state must be cleared once the
            ' caller has gone.
            Assert.False(Sip(form).HasIncomingCall)
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub RemoteHangupEndsTheCallInTheProgram()
        Using form = SignedIn()
            Dim mark = _server.Output.Length
            OnDialog(Of IncomingCallForm)(Sub(dialog) dialog.btnAnswer.PerformClick())
            Ring("901112266", 2)
            ServerSays(mark, "101 answered 901112266")
            PumpUntil(Function() Sip(form).HasActiveCall, "call up")
            ServerSays(mark, "901112266 hangs up")
            ' The banner must hide as well, so the form's own state follows a hang-up that the
            ' program did not start.
            PumpUntil(Function() Not Sip(form).HasActiveCall AndAlso Not Peek(Of Panel)(form, "_callBannerPanel").Visible, "call ended")
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub MuteFromTheBannerStopsTheMicrophone()
        Using form = SignedIn()
            Dial(form, "200")
            Dim mute = BannerButton(form, "_btnBannerMute")
            mute.PerformClick()
            Dim audio = Peek(Of AudioService)(form, "_audioService")
            ' Mute must change both the audio service and the banner button's colour; the test
            ' polls because the two may not change together.
            PumpUntil(Function() audio.IsMuted AndAlso mute.BackColor = AppTheme.RedDanger, "muted")
            mute.PerformClick()
            PumpUntil(Function() Not audio.IsMuted, "unmuted")
            BannerButton(form, "_btnBannerHangup").PerformClick()
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub HoldAndResumeFromTheBannerSendReInvites()
        Using form = SignedIn()
            Dim mark = _server.Output.Length
            Dial(form, "200")
            BannerButton(form, "_btnBannerHold").PerformClick()
            ' Hold sends a sendonly re-INVITE, which the server answers recvonly; Resume sends
            ' sendrecv and gets sendrecv back.
            ServerSays(mark, "re-INVITE sendonly -> answer recvonly")
            Assert.Equal("На удержании", form.lblActiveStatus.Text)
            BannerButton(form, "_btnBannerHold").PerformClick()
            ServerSays(mark, "re-INVITE sendrecv -> answer sendrecv")
            PumpUntil(Function() form.lblActiveStatus.Text <> "На удержании", "resumed")
            BannerButton(form, "_btnBannerHangup").PerformClick()
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub TransferFromTheBannerRefersTheCallAndItEnds()
        Using form = SignedIn()
            Dim mark = _server.Output.Length
            Dial(form, "200")
            ' The transfer box is modal, so this watcher has to run before the click; it types 102
            ' into the first text box and presses OK.
            Dim answer As New Timer With {.Interval = 50}
            AddHandler answer.Tick, Sub()
                                        Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Blind Transfer" AndAlso f.Visible)
                                        If box Is Nothing Then Return
                                        answer.Stop()
                                        box.Controls.OfType(Of TextBox)().First().Text = "102"
                                        box.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                                    End Sub
            answer.Start()
            BannerButton(form, "_btnBannerTransfer").PerformClick()
            ServerSays(mark, "transfers 200 to sip:102@")
            ' After the REFER, the program's own call leg is expected to end.
            PumpUntil(Function() Not Sip(form).HasActiveCall, "transferred leg ended")
            answer.Dispose()
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub NumbersAreCopiedFromTheCardBannerAndDialBox()
        Using form = SignedIn()
            ' The copy item copies the raw text, spaces and plus sign included, not the normalised
            ' number.
            form.txtNumber.Text = "+998 90 111"
            Clipboard.Clear()
            form.txtNumber.ContextMenuStrip.Items(0).PerformClick()
            Assert.Equal("+998 90 111", Clipboard.GetText())

            Dial(form, "901234567")
            Clipboard.Clear()
            Invoke(form, "CallNumberLabel_Click", Peek(Of Label)(form, "_callBannerNumber"), EventArgs.Empty)
            Assert.Equal("901234567", Clipboard.GetText())
            BannerButton(form, "_btnBannerHangup").PerformClick()
            Shut(form)
        End Using
    End Sub

    ' ---- rules and error paths ----

    <Fact>
    Public Sub BusyNumberIsRefusedAndAnEmptyNumberPlacesNoCall()
        Using form = SignedIn()
            Dim mark = _server.Output.Length
            form.txtNumber.Text = ""
            form.btnCall.PerformClick()
            ' Pumping for 300 ms gives a wrongly placed call time to show up in the output; none
            ' may appear after the mark.
            Pump(300)
            Assert.DoesNotContain("<< INVITE", _server.Output.Substring(mark))

            Dim statuses As New Concurrent.ConcurrentQueue(Of String)
            ' Every CallEnded status is queued, and the test waits for "Busy" among them.
            AddHandler Sip(form).CallEnded, Sub(sender, e) statuses.Enqueue(e.Status)
            form.txtNumber.Text = "100486"
            form.btnCall.PerformClick()
            ServerSays(mark, "100486 busy")
            PumpUntil(Function() statuses.Contains("Busy"), "busy status")
            Assert.False(Sip(form).HasActiveCall)

            ' A microphone that cannot be opened fails the answered call and frees the line.
            Dim audio = Peek(Of AudioService)(form, "_audioService")
            ' Index 5 names a microphone that cannot be opened, as the comment above says; the
            ' timer closes each "SIP Error" window that appears until it is disposed, and the
            ' index is reset afterwards.
            audio.MicrophoneIndex = 5
            Dim closer As New Timer With {.Interval = 50}
            AddHandler closer.Tick, Sub() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "SIP Error")?.Close()
            closer.Start()
            form.txtNumber.Text = "200"
            form.btnCall.PerformClick()
            PumpUntil(Function() form.lblStatus.Text = "Call Error", "call error")
            closer.Dispose()
            audio.MicrophoneIndex = -1
            ' After the failure no call slot and no audio endpoint may be left behind.
            Assert.False(Sip(form).HasAnyCallSlot)
            Assert.Empty(Peek(Of IList)(audio, "_endPoints"))
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub WhileTaggingLocksThePhoneAnIncomingCallIsRejectedWithANotice()
        Using form = SignedIn()
            Dim mark = _server.Output.Length
            ' With the lock on, an incoming call is refused with 603, the server logs a
            ' call_reject for op1, and no incoming-call window opens.
            Invoke(form, "ApplyTaggingLockState", True)
            Ring("901112277")
            ServerSays(mark, "101 refused 901112277 (603)")
            ServerSays(mark, "call_reject: op1")
            Assert.Empty(Application.OpenForms.OfType(Of IncomingCallForm)())
            Shut(form)
        End Using
    End Sub

    <Fact>
    Public Sub DialledNumbersAreNormalisedForTheLineAndForDisplay()
        Using form As New Form1()
            ' The form is neither shown nor signed in; these checks only call the normalisers.
            Dim sipService = Sip(form)
            ' A nine-digit local number with spaces and dashes gets 998 in front, a number that
            ' starts with + keeps its own country code without the plus, and a * code stays as it
            ' is.
            Assert.Equal("998901234567", Invoke(sipService, "NormalizeOutboundNumber", " 90 123-45-67 "))
            Assert.Equal("998901234567", Invoke(sipService, "NormalizeOutboundNumber", "+998 90 123 45 67"))
            Assert.Equal("15550100", Invoke(sipService, "NormalizeOutboundNumber", "+1 555 0100"))
            Assert.Equal("*88*1*555", Invoke(sipService, "NormalizeOutboundNumber", "*88*1*555"))
            ' Input with no digits gives an empty string.
            Assert.Equal("", Invoke(sipService, "NormalizeOutboundNumber", "abc"))
            ' Display drops the 998 prefix, and for a * code it keeps only the part after the last
            ' star.
            Assert.Equal("901234567", Invoke(form, "NormalizeDisplayCallNumber", "998901234567"))
            Assert.Equal("555", Invoke(form, "NormalizeDisplayCallNumber", "*88*1*555"))
        End Using
    End Sub
End Class
