' Stores the entered SIP settings in form fields and saves them before checking them, then
' registers through the SIP service and, if chat isn't logged in, starts a chat login with the
' same credentials. Only synchronous failures from registration reach the error display.
Imports System
Imports System.Timers
Imports System.Net.Http
Imports System.Windows.Forms
Imports System.Threading.Tasks
Imports System.Text.Json
Imports Microsoft.Win32
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports SIPSorcery.Media
Imports SIPSorceryMedia.Abstractions
Imports Microsoft.Extensions.Logging
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports Svg

Imports OmniPhone.Services
Imports OmniPhone.Models

Partial Public Class Form1
    Inherits Form

    Private Sub DoRegister(server As String, user As String, password As String, port As String, transport As String)
        ' Сохраняем данные и сразу же сохраняем в реестр
        _sipServer = server
        _sipUser = user
        _sipPassword = password
        _sipPort = port
        ' Only the exact string "TCP" gives 1; every other value gives 0.
        _sipTransportType = If(transport = "TCP", 1, 0)
        ' Saving comes before the check below, so an empty server or user is still written.
        SaveRegistrySettings()
        If String.IsNullOrWhiteSpace(_sipServer) OrElse
        String.IsNullOrWhiteSpace(_sipUser) Then
            MessageBox.Show("Не указаны SIP-сервер или аккаунт.",
                            "OmniPhone", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' If _sipService is Nothing, registration is skipped silently, but the chat login
            ' below can still start.
            _sipService?.Register(_sipServer, _sipUser, _sipPassword, _sipPort, transport)
            If _chatService IsNot Nothing AndAlso Not _chatService.IsLoggedIn Then
                ' The task isn't awaited, so exceptions from LoginToChatAsync never reach this
                ' Catch.
                Task.Run(Function() LoginToChatAsync(_sipServer, _sipUser, _sipPassword, True))
            End If
        Catch ex As Exception
            MessageBox.Show("Ошибка подключения: " & ex.Message,
                            "OmniPhone",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            lblStatus.Text = "Ошибка"
            lblStatus.BackColor = Color.DarkRed
            UpdateRegistrationStatus()
        End Try
    End Sub

End Class
