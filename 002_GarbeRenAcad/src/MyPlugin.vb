' Connects an AutoCAD extension to startup and shutdown. On load it checks a license, subscribes
' to double-click, system-variable and quit events, and loads one or two partial CUI menus.
' Double-clicking a single preselected polyline that carries conditions, while a project is
' current, opens a modal editor and writes the edited options back to the polyline. Shutdown
' unloads both menus and deactivates a floating license. The shared thisApp field holds the live
' instance, so Terminate can reach its menu paths.
Imports Autodesk.AutoCAD.Runtime
Imports System.Reflection
Imports System.IO

Imports GarbeRen.Common
Imports GarbeRen.Common.QLM
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Acad.Common.Models
Imports System.Windows
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports WpfAnimatedGif

<Assembly: CommandClass(GetType(GarbeRen.Acad.Commands))> 


Public Class MyPlugin
    Implements IExtensionApplication

    Public lv As LicenseValidator = Nothing
    Public QlmSettingsFileName As String = "GarbeRen for AutoCAD 1.0.lw.xml"
    Public QlmSettingsFilePath As String = ""

    Public baseDir As String = ""
    Public cuiGarbeRen As String = ""
    Public cuiGarbeRenServer As String = ""

    Public QlmValid As Boolean = False

    ''' <summary>
    ''' Set at the start of Initialize; Terminate reads the menu paths through it.
    ''' </summary>
    Friend Shared thisApp As MyPlugin = Nothing

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        ' Referencing a member of the animated-GIF library makes the runtime load that assembly
        ' during initialization; the returned value is discarded.
        ImageBehavior.AutoStartProperty.GetType()
        thisApp = Me
        Dim asm As Assembly = Assembly.GetExecutingAssembly
        Dim dllDir = Path.GetDirectoryName(asm.Location)
        ' Backslashes are doubled and a trailing separator added; GetFullPath collapses them
        ' again, so "C:\a\b" gives "C:\Resources\GarbeRen.cuix" below.
        baseDir = dllDir.Replace("\", "\\") + "\\"
        cuiGarbeRen = Path.GetFullPath(baseDir + "..\\..\\Resources\\GarbeRen.cuix")
        cuiGarbeRenServer = Path.GetFullPath(baseDir + "..\\..\\Resources\\GarbeRenServer.cuix")

        ' The license settings file is looked up beside the DLL, not in the Resources folder used
        ' for the menus.
        QlmSettingsFilePath = Path.Combine(dllDir, QlmSettingsFileName)
        lv = New LicenseValidator(QlmSettingsFilePath)
        ' A failed check throws a bare exception, which aborts Initialize before any handler is
        ' registered or any menu is loaded.
        If Not LicenseTools.IsValid(lv, QlmSettingsFilePath, Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle, True) Then Throw New Exception

        AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.BeginDoubleClick, New BeginDoubleClickEventHandler(AddressOf BeginDoubleClick)
        AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.SystemVariableChanged, AddressOf SysVarChange
        ' Terminate can run here on quit and again as the extension's Terminate, which is why each
        ' of its steps has its own Try.
        AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.QuitWillStart, AddressOf Terminate

        ' Load errors are swallowed, so a missing cuix leaves the plugin running without menus;
        ' the server menu is added only when the license reports a server.
        Try
            Autodesk.AutoCAD.ApplicationServices.Application.LoadPartialMenu(Me.cuiGarbeRen)
            If LicenseTools.IsServer(thisApp.lv) Then
                Autodesk.AutoCAD.ApplicationServices.Application.LoadPartialMenu(Me.cuiGarbeRenServer)
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub BeginDoubleClick(sender As Object, e As BeginDoubleClickEventArgs)
        ' Needed because the options file path below comes from the current project file's folder.
        If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            Dim projectFile As New FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
            Dim ed As Autodesk.AutoCAD.EditorInput.Editor = doc.Editor
            ' Reads the pickfirst selection; the handler goes on only when exactly one object is
            ' preselected.
            Dim PSR As Autodesk.AutoCAD.EditorInput.PromptSelectionResult = ed.SelectImplied
            If PSR.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                If PSR.Value.Count = 1 Then
                    Dim so As Autodesk.AutoCAD.EditorInput.SelectedObject = PSR.Value(0)
                    Dim dbo As DBObject = Nothing
                    ' The object is opened read-only only to test its type and read its options.
                    Using tr As Transaction = db.TransactionManager.StartTransaction
                        dbo = so.ObjectId.GetObject(OpenMode.ForRead)
                    End Using
                    If TypeOf dbo Is Polyline Then
                        Dim pline As Polyline = CType(dbo, Polyline)
                        Dim po As PolyOpt = DwgTools.GetPolyOpt(pline)
                        ' A polyline without any condition never opens the editor.
                        If po.Conditions.Count >= 1 Then

                            ' The lock covers the whole edit, because saving changes the drawing
                            ' from a modal window opened by an event rather than by a command.
                            Using doclock As DocumentLock = doc.LockDocument

                                Dim epov As New EditPolyOpt
                                epov.lspecFile = projectFile.DirectoryName + "\garberen.xml"
                                epov.PolyOpt = po
                                DwgTools.RefreshPolyOptLabel(epov.PolyOpt, True)

                                Dim EditResult As Boolean? = Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(epov)
                                ' A cancelled or closed dialog (False or Nothing) takes the Else
                                ' branch, which rereads the options from the polyline and
                                ' refreshes the label, discarding the edits.
                                If EditResult.GetValueOrDefault Then
                                    ' Stretch survives only if every condition has both handles;
                                    ' for example, with three conditions where the second has no
                                    ' DestinationHandle, Stretch is switched off before saving.
                                    If epov.PolyOpt.Stretch Then
                                        For Each cond As PolyOptCond In epov.PolyOpt.Conditions
                                            If String.IsNullOrEmpty(cond.OriginHandle) OrElse String.IsNullOrEmpty(cond.DestinationHandle) Then
                                                epov.PolyOpt.Stretch = False
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    DwgTools.SavePolyOpt(pline, epov.PolyOpt)
                                    DwgTools.RefreshPolyOptLabel(epov.PolyOpt, True)
                                Else
                                    DwgTools.RefreshPolyOptLabel(DwgTools.GetPolyOpt(pline), True)
                                End If

                            End Using
                            ' soa(-1) is an empty array, so this clears the pickfirst selection,
                            ' whether the dialog was confirmed or cancelled.
                            Dim soa(-1) As ObjectId
                            ed.SetImpliedSelection(soa)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub SysVarChange(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.SystemVariableChangedEventArgs)
        ' This handler only ever hides the palette set, and only when the Project Navigator
        ' palette state has become 0; it never shows it.
        If e.Name = "PROJNAVIPALETTESTATE" Then
            If Not psGarbeRen.ps Is Nothing Then
                If psGarbeRen.ps.Visible Then
                    If Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("PROJNAVIPALETTESTATE") = 0 Then
                        psGarbeRen.ps.Visible = False
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each unload and the deactivation are wrapped separately so that one failure does not skip
    ''' the rest; only a floating license is deactivated.
    ''' </summary>
    Public Sub Terminate() Implements IExtensionApplication.Terminate
        Try
            Autodesk.AutoCAD.ApplicationServices.Application.UnloadPartialMenu(thisApp.cuiGarbeRen)
        Catch ex As Exception
        End Try
        Try
            Autodesk.AutoCAD.ApplicationServices.Application.UnloadPartialMenu(thisApp.cuiGarbeRenServer)
        Catch ex As Exception
        End Try
        Try
            If LicenseTools.IsFloating(lv) Then LicenseTools.Deactivate(lv)
        Catch ex As Exception
        End Try
    End Sub
End Class
