' Stand-in for the SIP message model of SIPSorcery.SIP (SIPSorcery NuGet package): URIs, headers,
' requests and responses, parsed from and written to SIP text (RFC 3261), plus the small types the
' program reads (end point, dialogue, transaction) and the enums it names.
Imports System.Net
Imports System.Text

Namespace SIPSorcery.SIP

    Public Enum SIPMethodsEnum
        NONE = 0
        UNKNOWN = 1
        REGISTER = 2
        INVITE = 3
        BYE = 4
        ACK = 5
        CANCEL = 6
        OPTIONS = 7
        INFO = 8
        NOTIFY = 9
        SUBSCRIBE = 10
        PUBLISH = 11
        PING = 13
        REFER = 14
        MESSAGE = 15
        PRACK = 16
        UPDATE = 17
    End Enum

    ''' <summary>
    ''' This enum names only a subset of the status codes; SIPSorcery's enum also lists 181, 182 and
    ''' many more 4xx to 6xx codes. Status therefore turns a code missing here into an unnamed enum
    ''' value, where the library would give a named member.
    ''' </summary>
    Public Enum SIPResponseStatusCodesEnum
        Trying = 100
        Ringing = 180
        SessionProgress = 183
        Ok = 200
        Accepted = 202
        BadRequest = 400
        Unauthorised = 401
        Forbidden = 403
        NotFound = 404
        MethodNotAllowed = 405
        ProxyAuthenticationRequired = 407
        RequestTimeout = 408
        TemporarilyUnavailable = 480
        CallLegTransactionDoesNotExist = 481
        BusyHere = 486
        RequestTerminated = 487
        NotAcceptableHere = 488
        InternalServerError = 500
        ServiceUnavailable = 503
        BusyEverywhere = 600
        Decline = 603
    End Enum

    Public Enum SIPTransactionTypesEnum
        InviteClient = 1
        NonInviteClient = 2
        InviteServer = 3
        NonInviteServer = 4
    End Enum

    Friend Module SIPText
        Private ReadOnly _random As New Random()

        Friend Function NewTag() As String
            SyncLock _random
                Return _random.Next(100000000, Integer.MaxValue).ToString("x")
            End SyncLock
        End Function

        Friend Function NewBranch() As String
            Return "z9hG4bK" & Guid.NewGuid().ToString("N").Substring(0, 16)
        End Function

        Friend Function NewCallId() As String
            Return Guid.NewGuid().ToString("N")
        End Function

        Friend Function ReasonFor(code As Integer) As String
            Select Case code
                Case 100 : Return "Trying"
                Case 180 : Return "Ringing"
                Case 183 : Return "Session Progress"
                Case 200 : Return "OK"
                Case 202 : Return "Accepted"
                Case 400 : Return "Bad Request"
                Case 401 : Return "Unauthorized"
                Case 403 : Return "Forbidden"
                Case 404 : Return "Not Found"
                Case 405 : Return "Method Not Allowed"
                Case 407 : Return "Proxy Authentication Required"
                Case 408 : Return "Request Timeout"
                Case 480 : Return "Temporarily Unavailable"
                Case 481 : Return "Call/Transaction Does Not Exist"
                Case 486 : Return "Busy Here"
                Case 487 : Return "Request Terminated"
                Case 488 : Return "Not Acceptable Here"
                Case 500 : Return "Server Internal Error"
                Case 503 : Return "Service Unavailable"
                Case 600 : Return "Busy Everywhere"
                Case 603 : Return "Decline"
                Case Else : Return "Status " & code
            End Select
        End Function

        Friend Function ParseMethod(text As String) As SIPMethodsEnum
            Dim m As SIPMethodsEnum
            If [Enum].TryParse(text, False, m) AndAlso m <> SIPMethodsEnum.NONE Then Return m
            Return SIPMethodsEnum.UNKNOWN
        End Function

        ' Value of ";name=value" (or True-ish "" for a bare ";name") in a header parameter list; Nothing when absent.
        Friend Function GetParam(paramText As String, name As String) As String
            If String.IsNullOrEmpty(paramText) Then Return Nothing
            For Each part In paramText.Split(";"c)
                Dim p = part.Trim()
                If p.Length = 0 Then Continue For
                Dim eq = p.IndexOf("="c)
                Dim key = If(eq < 0, p, p.Substring(0, eq)).Trim()
                If String.Equals(key, name, StringComparison.OrdinalIgnoreCase) Then
                    Return If(eq < 0, "", p.Substring(eq + 1).Trim().Trim(""""c))
                End If
            Next
            Return Nothing
        End Function

        ' Splits a header value on commas that are outside quotes and angle brackets.
        Friend Function SplitList(value As String) As List(Of String)
            Dim result As New List(Of String)
            Dim sb As New StringBuilder()
            Dim inQuote = False, inAngle = False
            For Each ch In value
                If ch = """"c Then inQuote = Not inQuote
                If Not inQuote AndAlso ch = "<"c Then inAngle = True
                If Not inQuote AndAlso ch = ">"c Then inAngle = False
                If ch = ","c AndAlso Not inQuote AndAlso Not inAngle Then
                    If sb.ToString().Trim().Length > 0 Then result.Add(sb.ToString().Trim())
                    sb.Clear()
                Else
                    sb.Append(ch)
                End If
            Next
            If sb.ToString().Trim().Length > 0 Then result.Add(sb.ToString().Trim())
            Return result
        End Function
    End Module

    Public Class SIPURI
        ''' <summary>
        ''' The scheme is a plain lower-case string here, where SIPSorcery uses SIPSchemesEnum.
        ''' </summary>
        Public Property Scheme As String = "sip"
        Public Property User As String
        ' Host with an optional ":port", as written in the URI.
        Public Property Host As String
        ' URI parameters including the leading ';' (for example ";transport=udp"), or "".
        Friend Property Parameters As String = ""

        Public Sub New()
        End Sub

        Friend Sub New(user As String, host As String)
            Me.User = user
            Me.Host = host
        End Sub

        ''' <summary>
        ''' Bad input raises FormatException here, where SIPSorcery throws SIPValidationException.
        ''' This stub also drops any "?headers" part of the URI, which SIPSorcery keeps in the URI's
        ''' Headers.
        ''' </summary>
        Public Shared Function ParseSIPURI(uri As String) As SIPURI
            If uri Is Nothing Then Throw New ArgumentNullException(NameOf(uri))
            Dim s = uri.Trim().Trim("<"c, ">"c).Trim()
            Dim colon = s.IndexOf(":"c)
            If colon <= 0 Then Throw New FormatException("Invalid SIP URI: " & uri)
            Dim result As New SIPURI() With {.Scheme = s.Substring(0, colon).ToLowerInvariant()}
            If result.Scheme <> "sip" AndAlso result.Scheme <> "sips" Then Throw New FormatException("Invalid SIP URI scheme: " & uri)
            Dim rest = s.Substring(colon + 1)
            Dim q = rest.IndexOf("?"c)
            If q >= 0 Then rest = rest.Substring(0, q)
            Dim at = rest.LastIndexOf("@"c)
            If at >= 0 Then
                result.User = rest.Substring(0, at)
                rest = rest.Substring(at + 1)
            End If
            Dim semi = rest.IndexOf(";"c)
            If semi >= 0 Then
                result.Parameters = rest.Substring(semi)
                rest = rest.Substring(0, semi)
            End If
            If rest.Length = 0 OrElse rest.Split(":"c).Length > 2 OrElse rest.Contains(" ") Then
                Throw New FormatException("Invalid SIP URI host: " & uri)
            End If
            If rest.Contains(":") Then
                Dim port As Integer
                If Not Integer.TryParse(rest.Substring(rest.IndexOf(":"c) + 1), port) OrElse port < 1 OrElse port > 65535 Then
                    Throw New FormatException("Invalid SIP URI port: " & uri)
                End If
            End If
            result.Host = rest
            Return result
        End Function

        Friend Function CopyOf() As SIPURI
            Return New SIPURI() With {.Scheme = Scheme, .User = User, .Host = Host, .Parameters = Parameters}
        End Function

        ' Host name without the port.
        Friend ReadOnly Property HostName As String
            Get
                Dim h = If(Host, "")
                Dim c = h.IndexOf(":"c)
                Return If(c < 0, h, h.Substring(0, c))
            End Get
        End Property

        Friend ReadOnly Property PortOrDefault As Integer
            Get
                Dim h = If(Host, "")
                Dim c = h.IndexOf(":"c)
                Dim p As Integer
                If c >= 0 AndAlso Integer.TryParse(h.Substring(c + 1), p) Then Return p
                Return 5060
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim userPart = If(String.IsNullOrEmpty(User), "", User & "@")
            Return $"{Scheme}:{userPart}{Host}{Parameters}"
        End Function
    End Class

    ' A name-addr header value: optional display name, URI in angle brackets, header parameters.
    Public Class SIPUserField
        Public Property Name As String
        Public Property URI As SIPURI
        ' Header parameters including the leading ';' (for example ";tag=abc"), or "".
        Public Property Parameters As String = ""

        Friend Shared Function Parse(value As String) As SIPUserField
            Dim field As New SIPUserField()
            Dim v = value.Trim()
            Dim lt = v.IndexOf("<"c)
            If lt >= 0 Then
                Dim gt = v.IndexOf(">"c, lt)
                If gt < 0 Then Throw New FormatException("Invalid name-addr: " & value)
                Dim name = v.Substring(0, lt).Trim().Trim(""""c).Trim()
                field.Name = If(name.Length = 0, Nothing, name)
                field.URI = SIPURI.ParseSIPURI(v.Substring(lt + 1, gt - lt - 1))
                field.Parameters = v.Substring(gt + 1).Trim()
            Else
                Dim semi = v.IndexOf(";"c)
                If semi >= 0 Then
                    field.URI = SIPURI.ParseSIPURI(v.Substring(0, semi))
                    field.Parameters = v.Substring(semi)
                Else
                    field.URI = SIPURI.ParseSIPURI(v)
                End If
            End If
            Return field
        End Function

        Friend Function GetParameter(name As String) As String
            Return GetParam(Parameters, name)
        End Function

        Friend Sub SetParameter(name As String, value As String)
            Dim kept As New List(Of String)
            For Each part In If(Parameters, "").Split(";"c)
                Dim p = part.Trim()
                If p.Length = 0 Then Continue For
                Dim key = p.Split("="c)(0).Trim()
                If Not String.Equals(key, name, StringComparison.OrdinalIgnoreCase) Then kept.Add(p)
            Next
            If value IsNot Nothing Then kept.Add(name & "=" & value)
            Parameters = If(kept.Count = 0, "", ";" & String.Join(";", kept))
        End Sub

        Public Overrides Function ToString() As String
            Dim namePart = If(String.IsNullOrEmpty(Name), "", """" & Name & """ ")
            Return $"{namePart}<{URI}>{Parameters}"
        End Function
    End Class

    Public Class SIPFromHeader
        Public Property FromUserField As SIPUserField

        Public Sub New(name As String, uri As SIPURI, tag As String)
            FromUserField = New SIPUserField() With {.Name = name, .URI = uri}
            If tag IsNot Nothing Then FromUserField.SetParameter("tag", tag)
        End Sub

        Friend Sub New(field As SIPUserField)
            FromUserField = field
        End Sub

        Public Property FromName As String
            Get
                Return FromUserField.Name
            End Get
            Set(value As String)
                FromUserField.Name = value
            End Set
        End Property

        Public Property FromURI As SIPURI
            Get
                Return FromUserField.URI
            End Get
            Set(value As SIPURI)
                FromUserField.URI = value
            End Set
        End Property

        Public Property FromTag As String
            Get
                Return FromUserField.GetParameter("tag")
            End Get
            Set(value As String)
                FromUserField.SetParameter("tag", value)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return FromUserField.ToString()
        End Function
    End Class

    Public Class SIPToHeader
        Public Property ToUserField As SIPUserField

        Public Sub New(name As String, uri As SIPURI, tag As String)
            ToUserField = New SIPUserField() With {.Name = name, .URI = uri}
            If tag IsNot Nothing Then ToUserField.SetParameter("tag", tag)
        End Sub

        Friend Sub New(field As SIPUserField)
            ToUserField = field
        End Sub

        Public Property ToName As String
            Get
                Return ToUserField.Name
            End Get
            Set(value As String)
                ToUserField.Name = value
            End Set
        End Property

        Public Property ToURI As SIPURI
            Get
                Return ToUserField.URI
            End Get
            Set(value As SIPURI)
                ToUserField.URI = value
            End Set
        End Property

        Public Property ToTag As String
            Get
                Return ToUserField.GetParameter("tag")
            End Get
            Set(value As String)
                ToUserField.SetParameter("tag", value)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return ToUserField.ToString()
        End Function
    End Class

    Public Class SIPContactHeader
        Public Property ContactUserField As SIPUserField

        Public Sub New(name As String, uri As SIPURI)
            ContactUserField = New SIPUserField() With {.Name = name, .URI = uri}
        End Sub

        Friend Sub New(field As SIPUserField)
            ContactUserField = field
        End Sub

        Public ReadOnly Property ContactURI As SIPURI
            Get
                Return ContactUserField.URI
            End Get
        End Property

        ' The "expires" parameter, or -1.
        Public ReadOnly Property Expires As Integer
            Get
                Dim v As Integer
                If Integer.TryParse(ContactUserField.GetParameter("expires"), v) Then Return v
                Return -1
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return ContactUserField.ToString()
        End Function
    End Class

    ' P-Asserted-Identity, History-Info and Diversion entries.
    Public Class SIPUriHeader
        Public Property UserField As SIPUserField

        Friend Sub New(field As SIPUserField)
            UserField = field
        End Sub

        Public ReadOnly Property URI As SIPURI
            Get
                Return UserField?.URI
            End Get
        End Property

        Public Function FriendlyDescription() As String
            If UserField Is Nothing Then Return ""
            If Not String.IsNullOrEmpty(UserField.Name) Then Return UserField.Name
            Return If(UserField.URI?.ToString(), "")
        End Function

        Public Overrides Function ToString() As String
            Return If(UserField?.ToString(), "")
        End Function
    End Class

    Public Class SIPHeader
        ''' <summary>
        ''' Via headers are kept here as raw strings, copied and written unchanged. SIPSorcery
        ''' parses them into a SIPViaSet of SIPViaHeader objects.
        ''' </summary>
        Public Property Vias As New List(Of String)
        Public Property From As SIPFromHeader
        Public Property [To] As SIPToHeader
        Public Property CallId As String
        Public Property CSeq As Integer
        Public Property CSeqMethod As SIPMethodsEnum
        Public Property Contact As New List(Of SIPContactHeader)
        Public Property ContentType As String
        Public Property ContentLength As Integer
        ' The Expires header, or -1 when absent.
        Public Property Expires As Integer = -1
        Public Property UserAgent As String
        Public Property MaxForwards As Integer = 70
        Public Property WWWAuthenticate As String
        Public Property ProxyAuthenticate As String
        Public Property Authorization As String
        Public Property ProxyAuthorization As String
        Public Property PassertedIdentity As New List(Of SIPUriHeader)
        Public Property HistoryInfo As New List(Of SIPUriHeader)
        Public Property Diversion As New List(Of SIPUriHeader)
        ' Raw "Name: value" lines of every other header (P-Asserted-Identity, History-Info and
        ' Diversion are kept here too, as well as parsed above).
        Public Property UnknownHeaders As New List(Of String)

        Friend ReadOnly Property TopVia As String
            Get
                Return If(Vias.Count > 0, Vias(0), Nothing)
            End Get
        End Property

        Friend ReadOnly Property TopViaBranch As String
            Get
                Dim v = TopVia
                If v Is Nothing Then Return Nothing
                Dim semi = v.IndexOf(";"c)
                Return If(semi < 0, Nothing, GetParam(v.Substring(semi), "branch"))
            End Get
        End Property

        Friend Function CopyOf() As SIPHeader
            Dim h = DirectCast(MemberwiseClone(), SIPHeader)
            h.Vias = New List(Of String)(Vias)
            h.Contact = New List(Of SIPContactHeader)(Contact)
            h.UnknownHeaders = New List(Of String)(UnknownHeaders)
            Return h
        End Function

        ' Applies one "Name: value" line.
        Friend Sub AddLine(name As String, value As String)
            Select Case name.ToLowerInvariant()
                Case "via", "v"
                    Vias.AddRange(SplitList(value))
                Case "from", "f"
                    From = New SIPFromHeader(SIPUserField.Parse(value))
                Case "to", "t"
                    [To] = New SIPToHeader(SIPUserField.Parse(value))
                Case "call-id", "i"
                    CallId = value
                Case "cseq"
                    Dim parts = value.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    CSeq = Integer.Parse(parts(0))
                    If parts.Length > 1 Then CSeqMethod = ParseMethod(parts(1).ToUpperInvariant())
                Case "contact", "m"
                    If value.Trim() <> "*" Then
                        For Each item In SplitList(value)
                            Contact.Add(New SIPContactHeader(SIPUserField.Parse(item)))
                        Next
                    End If
                Case "content-length", "l"
                    ContentLength = Integer.Parse(value)
                Case "content-type", "c"
                    ContentType = value
                Case "expires"
                    Expires = Integer.Parse(value)
                Case "user-agent"
                    UserAgent = value
                Case "max-forwards"
                    MaxForwards = Integer.Parse(value)
                Case "www-authenticate"
                    WWWAuthenticate = value
                Case "proxy-authenticate"
                    ProxyAuthenticate = value
                Case "authorization"
                    Authorization = value
                Case "proxy-authorization"
                    ProxyAuthorization = value
                Case "p-asserted-identity", "history-info", "diversion"
                    Dim target = If(name.ToLowerInvariant() = "diversion", Diversion,
                                    If(name.ToLowerInvariant() = "history-info", HistoryInfo, PassertedIdentity))
                    For Each item In SplitList(value)
                        Try
                            target.Add(New SIPUriHeader(SIPUserField.Parse(item)))
                        Catch
                        End Try
                    Next
                    UnknownHeaders.Add(name & ": " & value)
                Case Else
                    UnknownHeaders.Add(name & ": " & value)
            End Select
        End Sub

        Friend Sub WriteTo(sb As StringBuilder, bodyLength As Integer)
            For Each v In Vias
                sb.Append("Via: ").Append(v).Append(vbCrLf)
            Next
            If From IsNot Nothing Then sb.Append("From: ").Append(From.ToString()).Append(vbCrLf)
            If [To] IsNot Nothing Then sb.Append("To: ").Append([To].ToString()).Append(vbCrLf)
            sb.Append("Call-ID: ").Append(CallId).Append(vbCrLf)
            sb.Append("CSeq: ").Append(CSeq).Append(" ").Append(CSeqMethod.ToString()).Append(vbCrLf)
            For Each c In Contact
                sb.Append("Contact: ").Append(c.ToString()).Append(vbCrLf)
            Next
            sb.Append("Max-Forwards: ").Append(MaxForwards).Append(vbCrLf)
            If Expires >= 0 Then sb.Append("Expires: ").Append(Expires).Append(vbCrLf)
            If WWWAuthenticate IsNot Nothing Then sb.Append("WWW-Authenticate: ").Append(WWWAuthenticate).Append(vbCrLf)
            If ProxyAuthenticate IsNot Nothing Then sb.Append("Proxy-Authenticate: ").Append(ProxyAuthenticate).Append(vbCrLf)
            If Authorization IsNot Nothing Then sb.Append("Authorization: ").Append(Authorization).Append(vbCrLf)
            If ProxyAuthorization IsNot Nothing Then sb.Append("Proxy-Authorization: ").Append(ProxyAuthorization).Append(vbCrLf)
            If UserAgent IsNot Nothing Then sb.Append("User-Agent: ").Append(UserAgent).Append(vbCrLf)
            For Each line In UnknownHeaders
                sb.Append(line).Append(vbCrLf)
            Next
            If ContentType IsNot Nothing Then sb.Append("Content-Type: ").Append(ContentType).Append(vbCrLf)
            sb.Append("Content-Length: ").Append(bodyLength).Append(vbCrLf)
        End Sub
    End Class

    Public Class SIPEndPoint
        ''' <summary>
        ''' Protocol is a plain string that defaults to "udp" in this stub, where SIPSorcery uses
        ''' SIPProtocolsEnum.
        ''' </summary>
        Public Property Protocol As String = "udp"
        Public Property Address As IPAddress
        Public Property Port As Integer

        Public Sub New(endPoint As IPEndPoint)
            Address = endPoint.Address
            Port = endPoint.Port
        End Sub

        Public Function GetIPEndPoint() As IPEndPoint
            Return New IPEndPoint(Address, Port)
        End Function

        Public Overrides Function ToString() As String
            Return $"{Protocol}:{Address}:{Port}"
        End Function
    End Class

    Public MustInherit Class SIPMessageBase
        Public Property Header As SIPHeader
        Public Property Body As String
        ' Where the message came from (inbound) and which local end point took it.
        Public Property RemoteSIPEndPoint As SIPEndPoint
        Public Property LocalSIPEndPoint As SIPEndPoint

        Protected MustOverride Function FirstLine() As String

        Public Overrides Function ToString() As String
            Dim body = If(Me.Body, "")
            Dim sb As New StringBuilder()
            sb.Append(FirstLine()).Append(vbCrLf)
            Header.WriteTo(sb, Encoding.UTF8.GetByteCount(body))
            sb.Append(vbCrLf).Append(body)
            Return sb.ToString()
        End Function

        ' Parses a datagram; returns a SIPRequest or SIPResponse, or Nothing if it is not SIP.
        Friend Shared Function Parse(text As String) As SIPMessageBase
            Dim headerEnd = text.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
            Dim sepLen = 4
            If headerEnd < 0 Then
                headerEnd = text.IndexOf(vbLf & vbLf, StringComparison.Ordinal)
                sepLen = 2
            End If
            Dim head = If(headerEnd < 0, text, text.Substring(0, headerEnd))
            Dim body = If(headerEnd < 0, "", text.Substring(headerEnd + sepLen))
            Dim lines As New List(Of String)
            For Each raw In head.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                If raw.Length > 0 AndAlso (raw(0) = " "c OrElse raw(0) = ControlChars.Tab) AndAlso lines.Count > 0 Then
                    lines(lines.Count - 1) &= " " & raw.Trim()
                ElseIf raw.Trim().Length > 0 Then
                    lines.Add(raw.TrimEnd())
                End If
            Next
            If lines.Count = 0 Then Return Nothing

            Dim msg As SIPMessageBase
            Dim first = lines(0).Split(New Char() {" "c}, 3)
            If first(0).StartsWith("SIP/", StringComparison.OrdinalIgnoreCase) Then
                msg = New SIPResponse() With {
                    .StatusCode = Integer.Parse(first(1)),
                    .ReasonPhrase = If(first.Length > 2, first(2), "")}
            ElseIf first.Length = 3 AndAlso first(2).StartsWith("SIP/", StringComparison.OrdinalIgnoreCase) Then
                msg = New SIPRequest() With {
                    .Method = ParseMethod(first(0).ToUpperInvariant()),
                    .MethodName = first(0).ToUpperInvariant(),
                    .URI = SIPURI.ParseSIPURI(first(1))}
            Else
                Return Nothing
            End If

            msg.Header = New SIPHeader()
            For i = 1 To lines.Count - 1
                Dim colon = lines(i).IndexOf(":"c)
                If colon <= 0 Then Continue For
                msg.Header.AddLine(lines(i).Substring(0, colon).Trim(), lines(i).Substring(colon + 1).Trim())
            Next
            If msg.Header.ContentLength > 0 Then
                Dim bytes = Encoding.UTF8.GetBytes(body)
                If bytes.Length > msg.Header.ContentLength Then body = Encoding.UTF8.GetString(bytes, 0, msg.Header.ContentLength)
            ElseIf msg.Header.ContentLength = 0 AndAlso body.Trim().Length = 0 Then
                body = ""
            End If
            msg.Body = If(body.Length = 0, Nothing, body)
            Return msg
        End Function
    End Class

    Public Class SIPRequest
        Inherits SIPMessageBase

        Public Property Method As SIPMethodsEnum
        Friend Property MethodName As String
        Public Property URI As SIPURI

        Public Sub New()
        End Sub

        Friend Sub New(method As SIPMethodsEnum, uri As SIPURI)
            Me.Method = method
            Me.URI = uri
            Header = New SIPHeader()
        End Sub

        ' A new out-of-dialogue request: From/To, a fresh Call-ID, CSeq 1. The transport adds the Via.
        Public Shared Function GetRequest(method As SIPMethodsEnum, uri As SIPURI) As SIPRequest
            Dim req As New SIPRequest(method, uri)
            req.Header.From = New SIPFromHeader(Nothing, New SIPURI("anonymous", If(uri.Host, "0.0.0.0")), NewTag())
            req.Header.To = New SIPToHeader(Nothing, uri.CopyOf(), Nothing)
            req.Header.CallId = NewCallId()
            req.Header.CSeq = 1
            req.Header.CSeqMethod = method
            Return req
        End Function

        Protected Overrides Function FirstLine() As String
            Dim name = If(Method = SIPMethodsEnum.UNKNOWN AndAlso MethodName IsNot Nothing, MethodName, Method.ToString())
            Return $"{name} {URI} SIP/2.0"
        End Function
    End Class

    Public Class SIPResponse
        Inherits SIPMessageBase

        Public Property StatusCode As Integer
        Public Property ReasonPhrase As String
        ' Where a response built from a request goes: the request's source.
        Friend Property SendTo As SIPEndPoint

        Public ReadOnly Property Status As SIPResponseStatusCodesEnum
            Get
                Return CType(StatusCode, SIPResponseStatusCodesEnum)
            End Get
        End Property

        Public Shared Function GetResponse(req As SIPRequest, status As SIPResponseStatusCodesEnum, reasonPhrase As String) As SIPResponse
            Dim resp As New SIPResponse() With {
                .StatusCode = CInt(status),
                .ReasonPhrase = If(String.IsNullOrEmpty(reasonPhrase), ReasonFor(CInt(status)), reasonPhrase),
                .SendTo = req.RemoteSIPEndPoint,
                .LocalSIPEndPoint = req.LocalSIPEndPoint}
            Dim h As New SIPHeader()
            h.Vias.AddRange(req.Header.Vias)
            h.From = req.Header.From
            If req.Header.To IsNot Nothing Then
                h.To = New SIPToHeader(SIPUserField.Parse(req.Header.To.ToString()))
            End If
            h.CallId = req.Header.CallId
            h.CSeq = req.Header.CSeq
            h.CSeqMethod = req.Header.CSeqMethod
            resp.Header = h
            Return resp
        End Function

        Protected Overrides Function FirstLine() As String
            Return $"SIP/2.0 {StatusCode} {ReasonPhrase}"
        End Function
    End Class

    Public Class SIPDialogue
        Public Property CallId As String
        Public Property LocalTag As String
        Public Property RemoteTag As String
        Public Property LocalUserField As SIPUserField
        Public Property RemoteUserField As SIPUserField
        Public Property RemoteTarget As SIPURI
        Friend Property RemoteEndPoint As SIPEndPoint
        Friend CSeq As Integer
    End Class

    Public Class SIPTransaction
        Public Sub New(type As SIPTransactionTypesEnum, request As SIPRequest, finalResponse As SIPResponse)
            TransactionType = type
            TransactionRequest = request
            TransactionFinalResponse = finalResponse
        End Sub

        Public Property TransactionType As SIPTransactionTypesEnum
        Public Property TransactionRequest As SIPRequest
        Public Property TransactionFinalResponse As SIPResponse
    End Class

End Namespace
