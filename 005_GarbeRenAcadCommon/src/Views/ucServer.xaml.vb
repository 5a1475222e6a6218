Imports System.Windows

Namespace Views
''' <summary>
''' The solve server palette. Start hooks ServerTools.OnIdle to the host's Idle event, so from then
''' on each idle moment takes the next job from the dispatch queue; ServerTools sets IsProcessing
''' while a job runs.
''' </summary>
Public Class ucServer

    Public Shared ReadOnly IsProcessingProperty As DependencyProperty = DependencyProperty.Register(
               "IsProcessing", GetType(Boolean), GetType(ucServer))
    Public Property IsProcessing As Boolean
        Get
            Return GetValue(IsProcessingProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsProcessingProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsRunningProperty As DependencyProperty = DependencyProperty.Register(
               "IsRunning", GetType(Boolean), GetType(ucServer))
    Public Property IsRunning As Boolean
        Get
            Return GetValue(IsRunningProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsRunningProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DispatchQueueProperty As DependencyProperty = DependencyProperty.Register(
               "DispatchQueue", GetType(String), GetType(ucServer))
    Public Property DispatchQueue As String
        Get
            Return GetValue(DispatchQueueProperty)
        End Get
        Set(value As String)
            SetValue(DispatchQueueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Also called directly (with Nothing, Nothing) by psServer.StartServer. The handler is added
    ''' once; later calls do nothing.
    ''' </summary>
    Public Sub Start_Click(sender As Object, e As RoutedEventArgs)
        If IsRunning Then Return
        AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf ServerTools.OnIdle
        IsRunning = True
        btnStart.IsEnabled = False
    End Sub

    ''' <summary>
    ''' The mail account the server sends its job mail from (ServerTools reads these settings);
    ''' saved when the dialog closes with OK.
    ''' </summary>
    Private Sub EmailSettings_Click(sender As Object, e As RoutedEventArgs)
        Dim sect As String = GarbeRenDefaults.ServerSectionName
        Dim ssl As Boolean = False
        Boolean.TryParse(GarbeRenDefaults.GetAcadSetting(sect, GarbeRenDefaults.EmailUseSSLSettingName), ssl)
        Dim dlg As New GarbeRen.Common.Views.EmailSettings(GarbeRenDefaults.GetAcadSetting(sect, GarbeRenDefaults.EmailServerNameSettingName), GarbeRenDefaults.GetAcadSetting(sect, GarbeRenDefaults.EmailPortSettingName),
                                                        GarbeRenDefaults.GetAcadSetting(sect, GarbeRenDefaults.EmailAddressSettingName), GarbeRenDefaults.GetAcadSetting(sect, GarbeRenDefaults.EmailPasswordSettingName), ssl)
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(dlg) = True Then
            GarbeRenDefaults.SaveAcadSetting(sect, GarbeRenDefaults.EmailServerNameSettingName, dlg.ServerName)
            GarbeRenDefaults.SaveAcadSetting(sect, GarbeRenDefaults.EmailPortSettingName, dlg.Port)
            GarbeRenDefaults.SaveAcadSetting(sect, GarbeRenDefaults.EmailAddressSettingName, dlg.EmailAddress)
            GarbeRenDefaults.SaveAcadSetting(sect, GarbeRenDefaults.EmailPasswordSettingName, dlg.EmailPassword)
            GarbeRenDefaults.SaveAcadSetting(sect, GarbeRenDefaults.EmailUseSSLSettingName, dlg.UseSSL.ToString)
        End If
    End Sub

    Public Shared ReadOnly DefaultProjectProperty As DependencyProperty = DependencyProperty.Register(
               "DefaultProject", GetType(String), GetType(ucServer))
    Public Property DefaultProject As String
        Get
            Return GetValue(DefaultProjectProperty)
        End Get
        Set(value As String)
            SetValue(DefaultProjectProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The project (.apj) the server makes current after each lot job (ServerTools.OpenDefaultProject).
    ''' </summary>
    Private Sub DefaultProject_Click(sender As Object, e As RoutedEventArgs)
        Dim ofd As New Microsoft.Win32.OpenFileDialog With {.Filter = "Project (*.apj)|*.apj", .FileName = DefaultProject}
        If ofd.ShowDialog() = True Then
            GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultProjectSettingName, ofd.FileName)
            RefreshAll()
        End If
    End Sub

    ''' <summary>
    ''' Re-reads the dispatch queue folder and the default project from the server settings.
    ''' </summary>
    Public Sub RefreshAll()
        DispatchQueue = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName)
        DefaultProject = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultProjectSettingName)
    End Sub

    Public Sub New()
        InitializeComponent()
        DataContext = Me
        RefreshAll()
    End Sub

End Class
End Namespace
