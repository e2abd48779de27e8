' Partial piece of the main form that declares call, contact, history, message and statistics
' controls and adds an outbound navigation button at runtime. EnsureOutboundNavButton builds that
' button once, then rebuilds the navigation table so the button sits second among six equal
' columns. Clicking it passes MainView.Outbound to ToggleView, which switches the visible view.
Imports SIPSorcery.Media
Imports SIPSorcery.SIP.App
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports SIPSorceryMedia.Abstractions
Imports System.Text.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets other parts of the form attach handlers to these controls with Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents btnHold As Button
    Friend WithEvents btnConference As Button
    Friend WithEvents btnTransfer As Button
    Friend WithEvents btnMute As Button
    Friend WithEvents btnHangup As Button
    Friend WithEvents pnlViewContacts As Panel
    Friend WithEvents txtContactsSearch As TextBox
    Friend WithEvents pnlViewHistory As Panel
    Friend WithEvents pnlHistoryTop As Panel
    Friend WithEvents cmbHistoryFilter As ComboBox
    Friend WithEvents grpHistory As GroupBox
    Friend WithEvents dgvCallLog As DataGridView
    Friend WithEvents colTime As DataGridViewTextBoxColumn
    Friend WithEvents colDirection As DataGridViewTextBoxColumn
    Friend WithEvents colNumber As DataGridViewTextBoxColumn
    Friend WithEvents colStatus As DataGridViewTextBoxColumn
    Friend WithEvents colDuration As DataGridViewTextBoxColumn
    Friend WithEvents lstMessages As ListView
    Friend WithEvents pnlMessageInput As Panel
    Friend WithEvents txtMsgNumber As TextBox
    Friend WithEvents txtMsgText As TextBox
    Friend WithEvents btnSendMsg As Button
    Friend WithEvents pnlViewStats As Panel
    Friend WithEvents lblStatsTitle As Label
    Friend WithEvents lblStatsCalls As Label
    Friend WithEvents lblStatsIncoming As Label
    Friend WithEvents pbStatsIncoming As ProgressBar
    Friend WithEvents lblStatsOutgoing As Label
    Friend WithEvents pbStatsOutgoing As ProgressBar
    Friend WithEvents lblStatsWork As Label
    Friend WithEvents pbStatsWork As ProgressBar
    Friend WithEvents pnlStatsIncomingTrack As Panel
    Friend WithEvents pnlStatsIncomingFill As Panel
    Friend WithEvents pnlStatsOutgoingTrack As Panel
    Friend WithEvents pnlStatsOutgoingFill As Panel
    Friend WithEvents pnlStatsWorkTrack As Panel
    Friend WithEvents pnlStatsWorkFill As Panel
    Friend WithEvents pnlPieHost As Panel
    Friend WithEvents lblUserEmail As Label
    Friend WithEvents lblShiftStartLabel As Label
    Friend WithEvents lblShiftStartTime As Label
    Friend WithEvents lblCallsTotal As Label
    Friend WithEvents lblIncomingCount As Label
    Friend WithEvents lblOutgoingCount As Label
    Friend WithEvents lblWorkTotal As Label
    Friend WithEvents lblUpdatedFooter As Label
    Friend WithEvents pnlStatSep1 As Panel
    Friend WithEvents pnlStatSep2 As Panel
    Friend WithEvents pnlStatSep3 As Panel
    Friend WithEvents pbLogo As PictureBox
    Friend WithEvents lblStatus As Label
    ''' <summary>
    ''' Declared without WithEvents because the button is created in code, so its Click handler is
    ''' wired with AddHandler when it is built.
    ''' </summary>
    Private btnNavOutbound As Button

    ''' <summary>
    ''' Safe to call more than once: the button is created and the table rebuilt only on the first
    ''' call after tlpNav exists.
    ''' </summary>
    Private Sub EnsureOutboundNavButton()
        ' If tlpNav is still Nothing, nothing happens, and a later call can still add the button.
        If btnNavOutbound Is Nothing AndAlso tlpNav IsNot Nothing Then
            btnNavOutbound = New Button With {
                .Name = "btnNavOutbound",
                .Dock = DockStyle.Fill,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.White,
                .ForeColor = AppTheme.BluePrimary,
                .Font = New Font("Segoe MDL2 Assets", 18, FontStyle.Regular),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Text = ChrW(&HE8B7)
            }
            btnNavOutbound.FlatAppearance.BorderSize = 0
            AddHandler btnNavOutbound.Click, AddressOf btnNavOutbound_Click

            tlpNav.SuspendLayout()
            ' Every existing control and style is removed so the table can be laid out again from
            ' scratch with one extra column.
            tlpNav.Controls.Clear()
            tlpNav.ColumnStyles.Clear()
            tlpNav.RowStyles.Clear()
            tlpNav.ColumnCount = 6
            tlpNav.RowCount = 1
            For i = 1 To 6
                ' Six columns at 16.666666 percent each add up to about 100 percent, so each nav
                ' item gets an equal share of the width.
                tlpNav.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16.666666!))
            Next
            tlpNav.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            ' Controls go back in by explicit cell position, putting the new button second,
            ' between btnNavPhone and btnNavContacts.
            tlpNav.Controls.Add(btnNavPhone, 0, 0)
            tlpNav.Controls.Add(btnNavOutbound, 1, 0)
            tlpNav.Controls.Add(btnNavContacts, 2, 0)
            tlpNav.Controls.Add(btnNavHistory, 3, 0)
            tlpNav.Controls.Add(pnlNavMessages, 4, 0)
            tlpNav.Controls.Add(btnNavStats, 5, 0)
            ' Layout stays suspended during the rebuild, so the table is recalculated once here
            ' instead of after every change.
            tlpNav.ResumeLayout()
        End If
    End Sub

    Private Sub btnNavOutbound_Click(sender As Object, e As EventArgs)
        ToggleView(MainView.Outbound)
    End Sub

End Class
