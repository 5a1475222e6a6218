Imports System.IO

Namespace QLM
''' <summary>
''' The licensing library's licence for this product, set up from the settings file beside the
''' plug-in. LicenseTools asks it whether the licence is valid; nothing here decides that.
''' </summary>
Public Class LicenseValidator

    Public SettingsFilePath As String
    Public License As Qlm2.QlmLicense

    ''' <summary>
    ''' A missing settings file leaves the licence without settings, and the library refuses it.
    ''' </summary>
    Public Sub New(ByVal _SettingsFilePath As String)
        SettingsFilePath = _SettingsFilePath
        License = New Qlm2.QlmLicense
        If File.Exists(_SettingsFilePath) Then
            License.LoadSettings(File.ReadAllText(_SettingsFilePath))
        End If
    End Sub

End Class
End Namespace
