Imports System.Windows

Namespace Views

''' <summary>
''' Shows the version, the licence state and a link to the release notes.
''' </summary>
Public Class About

#Region " Properties "

    Public Property Version As String
    Public Property LicenseState As String
    Public Property ReleaseNotesUrl As String

#End Region

#Region " Links "

    Private Sub ReleaseNotes_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)
        Process.Start(e.Uri.AbsoluteUri)
        e.Handled = True
    End Sub

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The licence state is asked of the licensing library through LicenseTools, without a message
    ''' box; with _ShowLicense False it is left out.
    ''' </summary>
    Public Sub New(ByVal _lv As QLM.LicenseValidator, ByVal _Version As String, ByVal _SettingsFilePath As String, ByVal _ReleaseNotesUrl As String, ByVal _ShowLicense As Boolean)
        InitializeComponent()

        Me.Version = _Version
        Me.ReleaseNotesUrl = _ReleaseNotesUrl
        If _ShowLicense Then
            If QLM.LicenseTools.IsValid(_lv, _SettingsFilePath, IntPtr.Zero, False) Then
                Me.LicenseState = "Licensed"
            Else
                Me.LicenseState = "Not licensed"
            End If
        End If

        Me.DataContext = Me
    End Sub

#End Region

End Class

End Namespace
