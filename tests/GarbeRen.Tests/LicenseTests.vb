Imports System.IO
Imports GarbeRen.Common.QLM

''' <summary>
''' The licence checks go through LicenseValidator and LicenseTools, as MyPlugin calls them. The
''' message flag is False throughout: a message box can't be answered here.
''' </summary>
Public Class LicenseTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temporary folder, made unique by a GUID, so tests never
    ''' share a settings file.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "GarbeRenLicense_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly settingsPath As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this folder is created, and removed in
    ''' Dispose, around every single test.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
        settingsPath = Path.Combine(dir, "GarbeRen for AutoCAD 1.0.lw.xml")
    End Sub

    ''' <summary>
    ''' The recursive delete takes any settings file written inside the folder along with it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' The file holds an activation key and a computer key, so the validator has a settings
    ''' document to read.
    ''' </summary>
    Private Sub WriteSettings()
        File.WriteAllText(settingsPath, "<?xml version=""1.0"" encoding=""utf-8""?><Settings><ActivationKey>ABCD-1234</ActivationKey><ComputerKey>EFGH-5678</ComputerKey></Settings>")
    End Sub

    <Fact>
    Public Sub IsValid_RefusesWithSettingsFile()
        WriteSettings()
        Dim lv As New LicenseValidator(settingsPath)
        Assert.False(LicenseTools.IsValid(lv, settingsPath, IntPtr.Zero, False))
    End Sub

    <Fact>
    Public Sub IsValid_RefusesWithoutSettingsFile()
        ' The constructor creates the folder but writes nothing into it.
        Assert.False(File.Exists(settingsPath))
        Dim lv As New LicenseValidator(settingsPath)
        Assert.False(LicenseTools.IsValid(lv, settingsPath, IntPtr.Zero, False))
    End Sub

    <Fact>
    Public Sub IsServer_And_IsFloating_AnswerFalse()
        WriteSettings()
        Dim lv As New LicenseValidator(settingsPath)
        Assert.False(LicenseTools.IsServer(lv))
        Assert.False(LicenseTools.IsFloating(lv))
    End Sub

    <Fact>
    Public Sub Deactivate_LeavesRefusedLicenceRefused()
        WriteSettings()
        Dim lv As New LicenseValidator(settingsPath)
        Assert.False(LicenseTools.IsValid(lv, settingsPath, IntPtr.Zero, False))
        ' Deactivating an already refused licence must not turn it valid.
        LicenseTools.Deactivate(lv)
        Assert.False(LicenseTools.IsValid(lv, settingsPath, IntPtr.Zero, False))
        Assert.False(LicenseTools.IsServer(lv))
        Assert.False(LicenseTools.IsFloating(lv))
    End Sub

End Class
