' Registers three AutoCAD commands that work against a current project or a drawing set
' description (DSD) file: one opens a sheet palette, and two publish a set of sheets. Both publish
' commands follow the same path. They build a list of sheets and open each drawing in a side
' database to confirm that its file and layout exist. Any failure is written to a timestamped
' error log and cancels the command; otherwise the publish dialog decides whether the job goes to
' a queue folder as an XML note or to Publish with a temporary .dsd path.
Imports System.Windows
Imports Autodesk.Aec
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.PlottingServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.SolveTools
Imports GarbeRen.Acad.SSM.Models
Imports GarbeRen.Acad.SSM.Views
Imports GarbeRen.Common

Public Class Commands
    ''' <summary>
    ''' The Session flag runs the command in the application context instead of tying it to the
    ''' active document. Nothing happens without a current project.
    ''' </summary>
    <CommandMethod("lspcQuickSheets", CommandFlags.Session)>
    Public Sub lspcQuickSheets()
        Try
            If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                psQuickSheets.OpenPalette()
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions raised while opening the palette are shown here;
            ' other exception types are not caught by this method.
            MsgBox(ex.Message)
        End Try
    End Sub

    <CommandMethod("lspcPublishSelected", CommandFlags.Session)>
    Public Sub lspcPublishSelected()
        Dim prmgr As Autodesk.Aec.Project.ProjectBaseManager = Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager
        ' Everything below depends on the project file: its folder receives the error log and is
        ' the default publish location.
        If prmgr.HasCurrentProject Then
            Dim w As New SelectSheets
            ' Only a True result from the modal sheet picker continues, so closing or cancelling
            ' the picker ends the command silently.
            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(w) Then
                Try
                    Dim ProjectFile As New IO.FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                    Dim sheets As List(Of SheetModel) = w.Sheets.GetSelectedSheets
                    Dim ErrorLog As New List(Of String)

                    Dim PM As New ProgressMeter()
                    PM.Start("Validating " & sheets.Count & " sheets")
                    PM.SetLimit(sheets.Count)

                    ' Collects one DsdEntry for each sheet whose drawing file exists. A local
                    ' publish passes this collection to Publish; the server route ignores it.
                    Dim Dc As New DsdEntryCollection
                    Try
                        'Validate Layouts
                        For Each sm In sheets
                            PM.MeterProgress()
                            If IO.File.Exists(sm.FilePath) Then
                                ' Each drawing is read into a side database that has no document,
                                ' opened read-only with full sharing so files open elsewhere can
                                ' still be checked. A read failure is not caught per sheet, so it
                                ' ends the whole command in the outer Catch.
                                Using Db As New Database(False, True)
                                    Db.ReadDwgFile(sm.FilePath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                                    Using Tx As Transaction = Db.TransactionManager.StartTransaction
                                        Dim LayoutDictionary As DBDictionary = DirectCast(Tx.GetObject(Db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                                        ' A layout is matched by name in the drawing's layout
                                        ' dictionary; a sheet whose layout was renamed or deleted
                                        ' is logged here.
                                        If LayoutDictionary.Contains(sm.LayoutName) = False Then
                                            ErrorLog.Add("Sheet: " & sm.SheetName)
                                            ErrorLog.Add("ERROR: '" & sm.LayoutName & "' layout not found.")
                                            ErrorLog.Add("")
                                        End If
                                    End Using
                                End Using
                                ' The entry is added even when the layout check failed. That does
                                ' no harm, because any logged error cancels the command before
                                ' publishing.
                                Dim Dce As New DsdEntry
                                Dce.DwgName = sm.FilePath
                                Dce.Layout = sm.LayoutName
                                Dce.Title = sm.LayoutName
                                Dce.Nps = ""
                                Dce.NpsSourceDwg = ""
                                Dc.Add(Dce)
                            Else
                                ErrorLog.Add("Sheet: " & sm.SheetName)
                                ErrorLog.Add("ERROR: '" & sm.FilePath & "' not found.")
                                ErrorLog.Add("")
                            End If
                        Next
                    Finally
                        ' Stopping the meter in Finally keeps it from staying on screen when a
                        ' drawing read throws.
                        PM.Stop()
                    End Try

                    ' A single error cancels the whole publish; valid sheets are never published
                    ' on their own.
                    If ErrorLog.Count > 0 Then
                        'Publish Error Log
                        Dim logfilepath As String = ProjectFile.DirectoryName & "\GarbeRen Plot Error Log " & Date.Now.ToString("M-dd-yy HH-mm-ss") & ".txt"
                        If IO.File.Exists(logfilepath) = False Then
                            Using writer As IO.StreamWriter = IO.File.CreateText(logfilepath)
                                writer.WriteLine("User = " & Environment.UserName)
                                writer.WriteLine("Date = " & Date.Now.ToString("M-dd-yy HH-mm-ss"))
                                writer.WriteLine()
                                For Each s In ErrorLog
                                    writer.WriteLine(s)
                                Next
                            End Using
                        End If
                        If MessageBox.Show("Plot errors found, operation will be canceled. Would you like to view the report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Error) = MessageBoxResult.Yes Then
                            ' Process.Start on a .txt path opens the log in the shell's default
                            ' program for that file type.
                            Process.Start(logfilepath)
                        End If

                        Exit Sub
                    End If

                    ' Defaults come from the project file, e.g. a project file Tower.apj in folder
                    ' Jobs gives location Jobs and name Tower. The notify address is read from the
                    ' saved settings.
                    Dim dlg As New PublishDialog(sheets)
                    dlg.PublishLocation = ProjectFile.DirectoryName
                    dlg.PublishName = IO.Path.GetFileNameWithoutExtension(ProjectFile.Name)
                    dlg.NotifyEmailAddress = Acad.Common.GarbeRenDefaults.GetAcadSetting(Acad.Common.GarbeRenDefaults.ServerSectionName, Acad.Common.GarbeRenDefaults.DefaultNotifyEmailAddressSettingName)

                    If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(dlg) Then

                        Dim FileExt As String = ""
                        Dim MyOutputFormat As SheetType
                        ' The first flag that is set wins, in the order DWF, DWFx, PDF. FileExt
                        ' matches the chosen format and is used only for the local output path.
                        If dlg.OutputDWF Then
                            MyOutputFormat = SheetType.MultiDwf
                            FileExt = ".dwf"
                        ElseIf dlg.OutputDWFx Then
                            MyOutputFormat = SheetType.MultiDwfx
                            FileExt = ".dwfx"
                        ElseIf dlg.OutputPDF Then
                            MyOutputFormat = SheetType.MultiPdf
                            FileExt = ".pdf"
                        End If

                        ' The server note lists each sheet's title, layout and drawing path from
                        ' dlg.Sheets, plus the chosen formats. A new GUID both identifies the job
                        ' and names the note file, so two jobs never share a file.
                        If dlg.PublishOnServer Then
                            Dim QueueFolder As String = Acad.Common.GarbeRenDefaults.GetAcadSetting(Acad.Common.GarbeRenDefaults.ServerSectionName, Acad.Common.GarbeRenDefaults.DispatchQueueFolderSettingName)
                            Dim QueueDirectory As New IO.DirectoryInfo(QueueFolder)
                            If QueueDirectory.Exists = False Then QueueDirectory.Create()
                            Dim JobId As String = Guid.NewGuid.ToString
                            Dim xdoc As New XDocument(New XDeclaration("1.0", Nothing, Nothing))
                            Dim DispatchNote As New XElement(GarbeRen.Common.DispatchTools.DispatchNoteRootElemName)
                            DispatchNote.Add(New XAttribute("Source", "GarbeRen"))
                            DispatchNote.Add(New XAttribute("JobId", JobId))
                            DispatchNote.Add(New XAttribute("JobName", dlg.PublishName))
                            DispatchNote.Add(New XAttribute("JobType", JobType.PublishAcad.ToString))
                            DispatchNote.Add(New XAttribute("NotifyEmailAddress", dlg.NotifyEmailAddress))
                            Dim Output As New XElement("Output")
                            Output.Add(New XElement("Name", dlg.PublishName))
                            Output.Add(New XElement("Location", dlg.PublishLocation))
                            Output.Add(New XElement("DWF", dlg.OutputDWF))
                            Output.Add(New XElement("DWFx", dlg.OutputDWFx))
                            Output.Add(New XElement("PDF", dlg.OutputPDF))
                            Dim xeSheets As New XElement("Sheets")
                            For Each sm As SheetModel In dlg.Sheets
                                Dim xeSheet As New XElement("Sheet")
                                xeSheet.Add(New XAttribute("Title", sm.SheetName))
                                xeSheet.Add(New XAttribute("Layout", sm.LayoutName))
                                xeSheet.Add(New XAttribute("DwgName", sm.FilePath))
                                xeSheets.Add(xeSheet)
                            Next
                            Output.Add(xeSheets)
                            DispatchNote.Add(Output)
                            xdoc.Add(DispatchNote)
                            ' Saving the note into the queue folder is the whole hand-off. The
                            ' command does not wait for a result or check one after the
                            ' confirmation message.
                            xdoc.Save(QueueFolder & "\" & GarbeRen.Common.DispatchTools.DispatchNotePrefix & JobId & ".xml")
                            MessageBox.Show("Publish job sent to server.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
                        Else
                            'Check for existing output and increment
                            Dim PublishPath As String = dlg.PublishLocation & "\" & dlg.PublishName & FileExt
                            ' e.g. location Jobs, name Tower and PDF output give Jobs\Tower.pdf
                            ' before IncrmentFileName is applied.
                            GarbeRen.Common.Tools.IncrmentFileName(PublishPath)

                            'Write dsd file
                            Dim dsdpath As String = IO.Path.GetTempPath & Guid.NewGuid.ToString & ".dsd"
                            Publish(dsdpath, Dc, PublishPath, MyOutputFormat)
                            Try
                                IO.File.Delete(dsdpath)
                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                            End Try
                        End If
                    End If
                Catch ex As System.Exception
                    ' Any failure after the sheet picker closed, including unreadable drawings
                    ' during validation, ends up in this message box.
                    MessageBox.Show("Publish attempt failed: " & ex.Message & vbNewLine, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        Else
            MessageBox.Show("Please open a project.", "No active project.", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub

    <CommandMethod("lspcPublishDSD", CommandFlags.Session)>
    Public Sub lspcPublishDSD()
        ' Unlike lspcPublishSelected, this command works without a project; the project folder is
        ' used only as the file dialog's starting folder.
        Dim ofd As New Forms.OpenFileDialog
        ofd.Title = "Load List of Sheets"
        ofd.Filter = "Drawing Set Descriptions (*.dsd)|*.dsd"
        If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            Dim acpFile As New IO.FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            ofd.InitialDirectory = acpFile.DirectoryName
        End If
        If ofd.ShowDialog = Forms.DialogResult.OK Then
            ' The error log and the default publish folder and name come from the DSD's location.
            Dim DsdFile As New IO.FileInfo(ofd.FileName)
            Dim sheets As New List(Of SheetModel)
            Dim ErrorLog As New List(Of String)

            ' The reader is disposed when this Using block ends, so the sheet list and all
            ' validation are completed while it is open.
            Using dsdReader As New DsdData()
                dsdReader.ReadDsd(ofd.FileName)

                Dim Dc As DsdEntryCollection = dsdReader.GetDsdEntryCollection()

                Dim PM As New ProgressMeter()
                PM.Start("Validating " & Dc.Count & " sheets")
                ' The meter limit comes from Dc's count, while the loop below iterates a second
                ' collection fetched from the same reader.
                PM.SetLimit(Dc.Count)

                'Validate Layouts
                For Each Dce As DsdEntry In dsdReader.GetDsdEntryCollection
                    PM.MeterProgress()
                    ' Every entry becomes a SheetModel, even one that fails validation, and the
                    ' DSD title becomes the sheet name shown in the dialog.
                    Dim sm As New SheetModel
                    sm.FilePath = Dce.DwgName
                    sm.LayoutName = Dce.Layout
                    sm.SheetName = Dce.Title
                    sheets.Add(sm)
                    If IO.File.Exists(sm.FilePath) Then
                        ' Here an unreadable drawing is logged per sheet instead of aborting the
                        ' command, so one report can list every failure in the DSD.
                        Try
                            Using Db As New Database(False, True)
                                Db.ReadDwgFile(sm.FilePath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                                Using Tx As Transaction = Db.TransactionManager.StartTransaction
                                    Dim LayoutDictionary As DBDictionary = DirectCast(Tx.GetObject(Db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                                    If LayoutDictionary.Contains(sm.LayoutName) = False Then
                                        ErrorLog.Add("Sheet: " & sm.SheetName)
                                        ErrorLog.Add("ERROR: '" & sm.LayoutName & "' layout not found.")
                                        ErrorLog.Add("")
                                    End If
                                End Using
                            End Using
                        Catch ex As System.Exception
                            ErrorLog.Add("Sheet: " & sm.SheetName)
                            ErrorLog.Add("ERROR: '" & sm.FilePath & "' could not be read: " & ex.Message)
                            ErrorLog.Add("")
                        End Try
                    Else
                        ErrorLog.Add("Sheet: " & sm.SheetName)
                        ErrorLog.Add("ERROR: '" & sm.FilePath & "' not found.")
                        ErrorLog.Add("")
                    End If
                Next
                PM.Stop()
            End Using

            If ErrorLog.Count > 0 Then
                'Publish Error Log
                Dim logfilepath As String = DsdFile.DirectoryName & "\GarbeRen Plot Error Log " & Date.Now.ToString("M-dd-yy HH-mm-ss") & ".txt"
                If IO.File.Exists(logfilepath) = False Then
                    Using writer As IO.StreamWriter = IO.File.CreateText(logfilepath)
                        writer.WriteLine("User = " & Environment.UserName)
                        writer.WriteLine("Date = " & Date.Now.ToString("M-dd-yy HH-mm-ss"))
                        writer.WriteLine()
                        For Each s In ErrorLog
                            writer.WriteLine(s)
                        Next
                    End Using
                End If
                If MessageBox.Show("Plot errors found, operation will be canceled. Would you like to view the report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Error) = MessageBoxResult.Yes Then
                    Process.Start(logfilepath)
                End If
                Exit Sub
            End If
            Dim dlg As New PublishDialog(sheets)
            ' Defaults come from the DSD file, e.g. Tower.dsd in folder Jobs gives location Jobs
            ' and name Tower. No notify address is preset here.
            dlg.PublishLocation = DsdFile.DirectoryName
            dlg.PublishName = IO.Path.GetFileNameWithoutExtension(DsdFile.Name)
            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(dlg) Then

                Dim FileExt As String = ""
                Dim MyOutputFormat As SheetType
                If dlg.OutputDWF Then
                    MyOutputFormat = SheetType.MultiDwf
                    FileExt = ".dwf"
                ElseIf dlg.OutputDWFx Then
                    MyOutputFormat = SheetType.MultiDwfx
                    FileExt = ".dwfx"
                ElseIf dlg.OutputPDF Then
                    MyOutputFormat = SheetType.MultiPdf
                    FileExt = ".pdf"
                End If

                If dlg.PublishOnServer Then
                    Dim QueueFolder As String = Acad.Common.GarbeRenDefaults.GetAcadSetting(Acad.Common.GarbeRenDefaults.ServerSectionName, Acad.Common.GarbeRenDefaults.DispatchQueueFolderSettingName)
                    Dim QueueDirectory As New IO.DirectoryInfo(QueueFolder)
                    If QueueDirectory.Exists = False Then QueueDirectory.Create()
                    Dim JobId As String = Guid.NewGuid.ToString
                    Dim xdoc As New XDocument(New XDeclaration("1.0", Nothing, Nothing))
                    Dim DispatchNote As New XElement(GarbeRen.Common.DispatchTools.DispatchNoteRootElemName)
                    DispatchNote.Add(New XAttribute("Source", "GarbeRen"))
                    DispatchNote.Add(New XAttribute("JobId", JobId))
                    DispatchNote.Add(New XAttribute("JobName", dlg.PublishName))
                    DispatchNote.Add(New XAttribute("JobType", JobType.PublishAcad.ToString))
                    DispatchNote.Add(New XAttribute("NotifyEmailAddress", dlg.NotifyEmailAddress))
                    Dim Output As New XElement("Output")
                    Output.Add(New XElement("Name", dlg.PublishName))
                    Output.Add(New XElement("Location", dlg.PublishLocation))
                    Output.Add(New XElement("DWF", dlg.OutputDWF))
                    Output.Add(New XElement("DWFx", dlg.OutputDWFx))
                    Output.Add(New XElement("PDF", dlg.OutputPDF))
                    ' Instead of a per-sheet list, this note carries the full path of the chosen
                    ' DSD.
                    Output.Add(New XElement("DSD", DsdFile.FullName))
                    DispatchNote.Add(Output)
                    xdoc.Add(DispatchNote)
                    xdoc.Save(QueueFolder & "\" & GarbeRen.Common.DispatchTools.DispatchNotePrefix & JobId & ".xml")
                    MessageBox.Show("Publish job sent to server.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    'Check for existing output and increment
                    Dim PublishPath As String = dlg.PublishLocation & "\" & dlg.PublishName & FileExt
                    GarbeRen.Common.Tools.IncrmentFileName(PublishPath)

                    'Write dsd file
                    Dim dsdpath As String = IO.Path.GetTempPath & Guid.NewGuid.ToString & ".dsd"
                    ' The DSD is read a second time because the first reader was disposed with its
                    ' Using block; the new collection is taken before this reader is disposed.
                    Dim myDsdData As New DsdData()
                    myDsdData.ReadDsd(ofd.FileName)
                    Dim myEntryCollection As DsdEntryCollection = myDsdData.GetDsdEntryCollection()
                    myDsdData.Dispose()
                    Publish(dsdpath, myEntryCollection, PublishPath, MyOutputFormat)
                    Try
                        IO.File.Delete(dsdpath)
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    End Try
                End If
            End If
        End If
    End Sub

End Class
