''' <summary>
''' Settings dialog for the external program. Callers read the properties back after
''' DialogResult.OK. Saving always clears ExternalAppArgs and sets ExternalAppTrigger to 1 when
''' enabled, otherwise 0.
''' </summary>
Public Class IntegrationForm

    ''' <summary>
    ''' Backing fields for the four settings; the properties below read and write them directly with
    ''' no validation, so a null path or args string and any Integer trigger pass through unchanged.
    ''' </summary>
    Private _ExternalAppPath As String
    Private _ExternalAppArgs As String
    Private _ExternalAppEnabled As Boolean
    Private _ExternalAppTrigger As Integer

    Public Property ExternalAppPath As String
        Get
            Return _ExternalAppPath
        End Get
        Set(value As String)
            _ExternalAppPath = value
        End Set
    End Property

    Public Property ExternalAppArgs As String
        Get
            Return _ExternalAppArgs
        End Get
        Set(value As String)
            _ExternalAppArgs = value
        End Set
    End Property

    Public Property ExternalAppEnabled As Boolean
        Get
            Return _ExternalAppEnabled
        End Get
        Set(value As Boolean)
            _ExternalAppEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' The trigger is stored as a plain Integer, and nothing here limits its range.
    ''' </summary>
    Public Property ExternalAppTrigger As Integer
        Get
            Return _ExternalAppTrigger
        End Get
        Set(value As Integer)
            _ExternalAppTrigger = value
        End Set
    End Property

    ''' <summary>
    ''' All four settings are assigned before InitializeComponent runs, so they already hold the
    ''' caller's values during the designer setup.
    ''' </summary>
    Public Sub New(path As String, args As String, enabled As Boolean, trigger As Integer)
        ExternalAppPath = path
        ExternalAppArgs = args
        ExternalAppEnabled = enabled
        ExternalAppTrigger = trigger
        InitializeComponent()
    End Sub

End Class
