Namespace QLM
''' <summary>
''' Licence questions asked at load, unload and by the server commands. Every answer comes from
''' the licensing library through the LicenseValidator.
''' </summary>
Public Module LicenseTools

    ''' <summary>
    ''' Asks the library whether the licence is valid. When it isn't and showMessage is True, the
    ''' user is told with a message box naming the settings file, so pass False where no one can
    ''' answer one.
    ''' </summary>
    Public Function IsValid(ByVal lv As LicenseValidator, ByVal settingsFilePath As String, ByVal hwnd As IntPtr, ByVal showMessage As Boolean) As Boolean
        Dim valid As Boolean = lv.License.ValidateLicense()
        If Not valid AndAlso showMessage Then
            MsgBox("GarbeRen has no valid licence." & vbCrLf & settingsFilePath, MsgBoxStyle.Exclamation, "GarbeRen")
        End If
        Return valid
    End Function

    Public Function IsServer(ByVal lv As LicenseValidator) As Boolean
        Return lv.License.IsServerLicense()
    End Function

    Public Function IsFloating(ByVal lv As LicenseValidator) As Boolean
        Return lv.License.IsFloatingLicense()
    End Function

    ''' <summary>
    ''' Releases a floating licence back to the licence server on unload.
    ''' </summary>
    Public Sub Deactivate(ByVal lv As LicenseValidator)
        lv.License.ReleaseLicense()
    End Sub

End Module
End Namespace
