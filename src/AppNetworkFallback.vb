Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets

''' <summary>
''' Network helpers for the API: the shared HTTP handler and the fallback from the primary API host
''' name to its fixed address when the name cannot be resolved.
''' </summary>
Public Module AppNetworkFallback

    ''' <summary>
    ''' Cookies are off: the client sends its own sessionid header.
    ''' </summary>
    Public Function CreateHttpHandler() As HttpMessageHandler
        Return New HttpClientHandler() With {.UseCookies = False}
    End Function

    Public Function IsPrimaryApiHost(host As String) As Boolean
        Return String.Equals(host, AppSettings.PrimaryApiHost, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsDnsFailure(ex As Exception) As Boolean
        Dim current = ex
        While current IsNot Nothing
            Dim socketEx = TryCast(current, SocketException)
            If socketEx IsNot Nothing AndAlso (socketEx.SocketErrorCode = SocketError.HostNotFound OrElse
                                               socketEx.SocketErrorCode = SocketError.TryAgain OrElse
                                               socketEx.SocketErrorCode = SocketError.NoData) Then
                Return True
            End If
            Dim webEx = TryCast(current, WebException)
            If webEx IsNot Nothing AndAlso webEx.Status = WebExceptionStatus.NameResolutionFailure Then
                Return True
            End If
            current = current.InnerException
        End While
        Return False
    End Function

    ''' <summary>
    ''' The same URL on the primary host's fixed address.
    ''' </summary>
    Public Function BuildFallbackUrl(url As String) As String
        Dim builder As New UriBuilder(url) With {.Host = AppSettings.PrimaryApiFallbackIp}
        Return builder.Uri.ToString()
    End Function
End Module
