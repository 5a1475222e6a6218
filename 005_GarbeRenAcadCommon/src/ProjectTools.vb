' Lists and maintains the element, construct and view drawings of an AutoCAD Architecture project,
' traces their external references, and manages the option-set folders kept under each of those
' categories. Most public routines get the project from ProjectBaseServices' ProjectManager, walk
' the three categories in the fixed order element, construct, view, and close the project before
' returning. Xref tracing reads each drawing into a side database and walks its xref graph from
' node 1, because node 0 is the host drawing itself. GetNestedXrefs and GetNestedSolveItems
' recurse through xrefs lying under the OptionSetsCategory folder and share a caller-owned list,
' so a path already collected is not descended into again. RenameProjectFiles, PurgeOptionSets and
' PurgeSolvedSets change files and folders, report outcomes in message boxes, and may end with
' RefreshActiveProject, which sends the project refresh command to the active document.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Aec.Project
Imports System.IO
Imports System.Xml.Linq
Imports System.Windows
Imports System.Collections.ObjectModel
Imports GarbeRen.Common
Imports GarbeRen.Common.Models

Public Module ProjectTools
   ''' <summary>
   ''' Appends every file under di to fileList depth-first, adding a folder's own files before
   ''' recursing into its subfolders. Any exception, such as a folder that cannot be read, is
   ''' swallowed, so that branch simply contributes fewer files; files added before the failure stay
   ''' in the list.
   ''' </summary>
   Private Sub GetDirFiles(ByVal di As DirectoryInfo, ByRef fileList As List(Of FileInfo))
      Try
         For Each fi As FileInfo In di.GetFiles
            fileList.Add(fi)
         Next

         For Each xDir As DirectoryInfo In di.GetDirectories
            GetDirFiles(xDir, fileList)
         Next
      Catch ex As System.Exception
         'do nothing
      End Try
   End Sub
   ''' <summary>
   ''' Renames option sets in the current project. For each FindReplace pair, it looks in each
   ''' category's OptionSetsCategory folder for the subfolder named exactly fr.Find. It renames the
   ''' .xml project entries whose base names carry the "-Find" suffix through the project API, then
   ''' renames the subfolder itself as a subcategory. Nothing happens when no project is current.
   ''' With refresh True, the project is refreshed, and the user is pointed to the repath queue if
   ''' anything was renamed and the queue has entries.
   ''' </summary>
   Public Sub RenameProjectFiles(ByVal frs As List(Of FindReplace), Optional ByVal refresh As Boolean = True)
      Dim xfile As String = GarbeRenDefaults.GetGarbeRenXML()

      Dim pbmgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
      'cancel if no active project
      If pbmgr.HasCurrentProject = True Then
         Dim prj As Project = pbmgr.OpenProject(OpenMode.ForRead, pbmgr.CurrentProjectFileName.Path)
         Dim fiPrjFile As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
         Dim DidRename As Boolean = False
         ' The repath-queue file sits beside the project file and has the same name; for example,
         ' C:\P\Tower.apj gives C:\P\Tower.rpq.
         Dim fiRpq As New FileInfo(fiPrjFile.FullName.Replace(".apj", ".rpq"))

         For Each fr As FindReplace In frs
            'rename element, constuct, view files
            'rename element, constuct, view subcategories   
            Dim xPath As String = ""
            Dim xCategory As String = ""
            ' Index 0, 1 and 2 select element, construct (SystemCategory) and view. xCategory is
            ' the category name used to build project paths, and xPath is that category's folder
            ' on disk.
            For categoryIndex As Integer = 0 To 2
               If categoryIndex = 0 Then
                  xCategory = prj.ElementCategory
                  xPath = prj.Configuration.ElementLocation
               ElseIf categoryIndex = 1 Then
                  xCategory = prj.SystemCategory
                  xPath = prj.Configuration.ConstructLocation
               ElseIf categoryIndex = 2 Then
                  xCategory = prj.ViewCategory
                  xPath = prj.Configuration.ViewLocation
               End If
               'make sure path includes GarbeRen-OptionSets folder
               xPath = xPath & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory
               ' The location is joined to OptionSetsCategory with no separator, so the location
               ' string has to end in a backslash for this to name its child folder.
               Dim di As New DirectoryInfo(xPath)
               If di.Exists Then
                  For Each sdi As DirectoryInfo In di.GetDirectories
                     ' The first test requires "\Find" to occur past position 0. The second
                     ' requires the text after that backslash to equal Find, so the folder's last
                     ' segment must match exactly. With Find "A1", "...\A1" matches while
                     ' "...\A12" fails, because the substring is "A12".
                     If sdi.FullName.LastIndexOf("\" & fr.Find) > 0 Then
                        If sdi.FullName.Substring(sdi.FullName.LastIndexOf("\" & fr.Find) + 1) = fr.Find Then
                           Dim xFiles As New List(Of FileInfo)
                           GetDirFiles(sdi, xFiles)

                           'loop through files, rename files         
                           For Each fi As FileInfo In xFiles
                              ' A file qualifies when "-Find" followed by its own extension
                              ' appears past position 0 in its full path; with Find "A1",
                              ' "Wall-A1.xml" qualifies.
                              If fi.FullName.LastIndexOf("-" & fr.Find & fi.Extension) > 0 Then
                                 Try
                                    Dim LotCaseName As String = Path.GetFileNameWithoutExtension(fi.FullName)
                                    ' Paths passed to RenameFile take the form category name, then
                                    ' the folder's path relative to the category, then the base
                                    ' name without extension.
                                    Dim xFullPath As String = xCategory & "\" & prj.GetCategoryRelativePath(fi.Directory.FullName) & "\" & LotCaseName
                                    ' Every "-Find" in the base name is replaced; for example,
                                    ' "Wall-A1" becomes "Wall-A2" when Replace is "A2".
                                    Dim xNewFileName As String = Path.GetFileNameWithoutExtension(fi.FullName).Replace("-" & fr.Find, "-" & fr.Replace)
                                    Dim xNewFullPath As String = xCategory & "\" & prj.GetCategoryRelativePath(fi.Directory.FullName) & "\" & xNewFileName
                                    ' Only .xml entries are sent to RenameFile. Files of other
                                    ' types that match the suffix test are left alone here.
                                    If fi.Extension = ".xml" Then
                                       If prj.RenameFile(xFullPath, xNewFullPath, xNewFileName) = True Then
                                          DidRename = True
                                       Else
                                          MessageBox.Show("Unable to rename file." & vbCrLf & vbCrLf & xFullPath, "Unable To Rename File", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                       End If
                                    End If
                                 Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    ' An AutoCAD runtime failure on one file is shown, and the
                                    ' loop moves on to the next file; exceptions of other types
                                    ' propagate out of the method.
                                    MsgBox(ex.Message)
                                 End Try
                              End If
                           Next 'end loop through files, rename files   

                           'rename subcategory
                           Try
                              ' The subcategory is renamed only after its files, because the file
                              ' paths above were built from the folder's current location. Every
                              ' "\Find" in the relative path becomes "\Replace".
                              If prj.RenameSubcategory(xCategory & "\" & prj.GetCategoryRelativePath(sdi.FullName), xCategory & "\" & prj.GetCategoryRelativePath(sdi.FullName).Replace("\" & fr.Find, "\" & fr.Replace)) = True Then
                                 DidRename = True
                              Else
                                 MessageBox.Show("Unable to rename category." & vbCrLf & vbCrLf & xCategory & "\" & prj.GetCategoryRelativePath(sdi.FullName), "Unable To Rename Category", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                              End If
                           Catch ex As Autodesk.AutoCAD.Runtime.Exception
                              MsgBox(ex.Message)
                           End Try

                           ' Only the first matching subfolder in each category is handled.
                           Exit For
                        End If 'end if find matches end of folder name
                     End If 'end if find is not first char
                  Next 'end each subdirectory
               End If 'end if option sets directory exists
            Next 'end loop through trimeters
         Next 'end loop through FindReplace collection

         ' The project is closed before the refresh command is sent.
         pbmgr.CloseProject(prj, True)


         ' The repath-queue notice is given only when refresh is True. Callers that pass False get
         ' neither the refresh nor the notice.
         If refresh = True Then
            RefreshActiveProject()

            If DidRename = True Then
               If fiRpq.Exists = True Then
                  Try
                     Dim xdoc As XDocument = XDocument.Load(fiRpq.FullName)
                     ' The user is prompted only when the RepathQueueItems element under the queue
                     ' file's root has at least one child element.
                     Dim rpqItems = From xelem In xdoc.Root.Element("RepathQueueItems").Elements Select xelem
                     If rpqItems.Count > 0 Then
                        MessageBox.Show("Please check the 'Repath Que' in Project Navigator.", "Project Files Have Been Renamed", MessageBoxButton.OK, MessageBoxImage.Information)
                     End If
                  Catch ex As Autodesk.AutoCAD.Runtime.Exception
                     'do nothing
                  End Try
               End If
            End If
         End If
      End If
   End Sub
   ''' <summary>
   ''' Builds a folder tree of project files. The root holds Elements, Constructs and Views folders,
   ''' and each file is placed under nested FolderModels that follow the segments of its
   ''' RelativeCategory. Files whose first category segment is SolvedCategory or OptionSetsCategory
   ''' can be skipped, and OnlyInclude narrows the result further. Each FileModel gets its FileOpt
   ''' from GetFileOpt. Top-level folders left empty are dropped before the tree is returned.
   ''' </summary>
   Public Function GetProjectFiles(ByVal lspecfile As String, ByVal apj As String, Optional ByVal IgnoreSolvedFiles As Boolean = True, Optional ByVal IgnoreSolvedSetFiles As Boolean = True, Optional ByVal OnlyInclude As List(Of FileModel) = Nothing) As FolderModel

      Dim FilesFolder As New FolderModel 'also contains project settings and folders
      Dim ElementsFolder As New FolderModel("Elements")
      Dim ConstructsFolder As New FolderModel("Constructs")
      Dim ViewsFolder As New FolderModel("Views")
      FilesFolder.Folders.Add(ElementsFolder)
      FilesFolder.Folders.Add(ConstructsFolder)
      FilesFolder.Folders.Add(ViewsFolder)

      'create project obj
      Dim pbmgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
      ' The project is opened from the apj path passed in, which need not be the current project;
      ' it is closed without the True flag at the end.
      Dim prj As Project = pbmgr.OpenProject(OpenMode.ForRead, apj)

      For categoryIndex As Integer = 0 To 2
         Dim fc As FileCategory = Nothing
         If categoryIndex = 0 Then
            fc = FileCategory.Element
         ElseIf categoryIndex = 1 Then
            fc = FileCategory.Construct
         ElseIf categoryIndex = 2 Then
            fc = FileCategory.View
         End If
         Dim aryFiles As ProjectFile() = prj.GetFiles(fc)

         For Each f As ProjectFile In aryFiles
            ' Category entries are skipped, because folders are created below from each file's own
            ' category path.
            If f.IsCategory = False Then
               'get category first part
               Dim CatFirstPart As String = f.RelativeCategory.Split("\")(0)
               'ignore if file is from solved directory, and property is checked
               If CatFirstPart = GarbeRen.Common.GarbeRenDefaults.SolvedCategory And IgnoreSolvedFiles = True Then
                  Continue For
               End If
               'ignore if file is from optionset directory, and property is checked
               If CatFirstPart = GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory And IgnoreSolvedSetFiles = True Then
                  Continue For
               End If


               ' Nothing means no filter, while an empty list excludes every file. Paths must
               ' match DrawingFullPath exactly, including case.
               If OnlyInclude IsNot Nothing Then
                  Dim xfiles = From fmTmp In OnlyInclude Where fmTmp.FilePath = f.DrawingFullPath
                  If xfiles.Count < 1 Then
                     Continue For
                  End If
               End If


               ' The index relies on the three top folders sitting at 0, 1 and 2 in category
               ' order, which holds until the removal step after the loop.
               Dim fldTmp As FolderModel = FilesFolder.Folders(categoryIndex)
               If Not String.IsNullOrEmpty(f.RelativeCategory) Then
                  ' Each segment is matched against the child folder names, and a folder is
                  ' created when no match exists. "Level1\Core" places the file in Elements >
                  ' Level1 > Core. Name matching is case-sensitive.
                  Dim CategoriesArray As String() = f.RelativeCategory.Split("\")
                  For Each xCat As String In CategoriesArray
                     Dim foundcat = From childCat In fldTmp.Folders Where childCat.Name = xCat
                     If foundcat.Count > 0 Then
                        fldTmp = foundcat(0)
                     Else
                        Dim folderNew As New FolderModel(xCat)
                        fldTmp.Folders.Add(folderNew)
                        fldTmp = folderNew
                     End If
                  Next
               End If

               Dim fileTmp As New FileModel(f.FileName, f.Category, f.DrawingFullPath, f.FileCategory, True)
               fileTmp.FileOpt = GetFileOpt(lspecfile, apj, fileTmp)
               fldTmp.Files.Add(fileTmp)
            End If
         Next
      Next
      pbmgr.CloseProject(prj, False)

      'if constructs and views folders are empty, delete them
      If FilesFolder.Folders(2).Files.Count < 1 And FilesFolder.Folders(2).Folders.Count < 1 Then
         FilesFolder.Folders.RemoveAt(2)
      End If
      If FilesFolder.Folders(1).Files.Count < 1 And FilesFolder.Folders(1).Folders.Count < 1 Then
         FilesFolder.Folders.RemoveAt(1)
      End If
      If FilesFolder.Folders(0).Files.Count < 1 And FilesFolder.Folders(0).Folders.Count < 1 Then
         FilesFolder.Folders.RemoveAt(0)
      End If

      Return FilesFolder
   End Function
   ''' <summary>
   ''' Returns the element, construct and view project files that db references as xrefs. Missing or
   ''' unreferenced xrefs cannot be resolved on disk, so they are matched by searching for their
   ''' trimmed path inside project file paths. Loaded and unloaded xrefs are resolved to a full path
   ''' against the host file's CategoryFullPath and looked up directly. Solved names are mapped back
   ''' to their source drawing before lookup.
   ''' </summary>
   Public Function GetXrefs(ByVal lspecfile As String, ByVal db As Database, ByVal prj As Project) As ObservableCollection(Of FileModel)
      Dim fileHost As ProjectFile = prj.GetFile(db)

      Dim fmXrefs As New ObservableCollection(Of FileModel)

      ' The lock is taken on the MDI active document for the whole walk, whichever database is
      ' being read.
      Using Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument()
         Using trxOuter As Transaction = db.TransactionManager.StartTransaction 'start outer transaction
            'get xrefgraph to iterate through xrefs
            Dim xg As XrefGraph = db.GetHostDwgXrefGraph(True)
            'get numnodes minus one to make sure the loop doesn't error out
            For g As Integer = 1 To xg.NumNodes - 1
               Dim xrhPath As String
               'get xref node
               Dim xrn As XrefGraphNode = xg.GetXrefNode(g)
               'open blocktablerecord
               Dim btr As BlockTableRecord = trxOuter.GetObject(xrn.BlockTableRecordId, OpenMode.ForRead)
               'get xref status
               Dim xstatus As XrefStatus = btr.XrefStatus

               ' PathName is the path stored in the drawing and may be relative, such as
               ' "..\Walls\W.dwg"; each branch below turns it into something comparable with
               ' project paths.
               xrhPath = btr.PathName
               'ignore if xref is from OptionSets directory
               If xrhPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") >= 0 Then
                  Continue For
               End If

               ' If the path contains "SolvedCategory\", that folder name is removed and
               ' "SolvedExtension.dwg" is replaced with ".dwg". The reference then points at the
               ' source drawing rather than its solved copy.
               If xstatus = XrefStatus.FileNotFound Or xstatus = XrefStatus.Unreferenced Then
                  'check to see if path contains solved category
                  If xrhPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.SolvedCategory & "\") >= 0 Then
                     'replace solved folder and dwg
                     xrhPath = Microsoft.VisualBasic.Replace(xrhPath, GarbeRen.Common.GarbeRenDefaults.SolvedCategory & "\", "")
                     xrhPath = Microsoft.VisualBasic.Replace(xrhPath, GarbeRen.Common.GarbeRenDefaults.SolvedExtension & ".dwg", ".dwg")
                  End If
                  'trim path
                  xrhPath = xrhPath.TrimStart("."c, "\"c)
                  'get project files, filter files
                  Dim fxCategory As FileCategory = prj.GetCategory(xrhPath)
                  ' TrimStart strips every leading dot and backslash, so "..\..\Elements\A.dwg"
                  ' becomes "Elements\A.dwg". The category is then judged from that relative text.
                  If fxCategory = FileCategory.Element Or fxCategory = FileCategory.Construct Or fxCategory = FileCategory.View Then
                     Dim pfsTemp As ProjectFile() = prj.GetFiles(fxCategory)
                     ' The first project file whose full path contains the trimmed path is taken.
                     ' The containment test is case-sensitive, and any further matches are
                     ' ignored.
                     Dim xfiles = From xFile In pfsTemp Where xFile.DrawingFullPath.IndexOf(xrhPath) >= 0
                     If xfiles.Count > 0 Then
                        Dim xFoundFile As ProjectFile = xfiles(0)
                        Dim xFileModel As New FileModel(xFoundFile.Name, xFoundFile.Category, xFoundFile.DrawingFullPath, xFoundFile.FileCategory, False)
                        fmXrefs.Add(xFileModel)
                     End If
                  Else 'get all files
                     ' When the category cannot be told from the path, every project file is
                     ' searched, and the same three categories are still enforced in the query.
                     Dim pfsTemp As ProjectFile() = prj.GetAllFiles(False)
                     Dim xfiles = From xFile In pfsTemp Where xFile.DrawingFullPath.IndexOf(xrhPath) >= 0 And (xFile.FileCategory = FileCategory.Element Or xFile.FileCategory = FileCategory.Construct Or xFile.FileCategory = FileCategory.View)
                     If xfiles.Count > 0 Then
                        Dim xFoundFile As ProjectFile = xfiles(0)
                        Dim xFileModel As New FileModel(xFoundFile.Name, xFoundFile.Category, xFoundFile.DrawingFullPath, xFoundFile.FileCategory, False)
                        fmXrefs.Add(xFileModel)
                     End If
                  End If
               Else 'loaded or unloaded
                  'get realpath
                  xrhPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(fileHost.CategoryFullPath, xrhPath))
                  'check to see if filepath exists in project
                  If prj.FileBelongToProject(xrhPath) Then
                     Dim fxCategory As FileCategory = prj.GetCategory(xrhPath)
                     If fxCategory = FileCategory.Element Or fxCategory = FileCategory.Construct Or fxCategory = FileCategory.View Then
                        'ignore if xref is from OptionSets directory
                        If xrhPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") < 0 Then
                           'check if xref is from Solved directory
                           If xrhPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.SolvedCategory & "\") >= 0 Then
                              'replace solved folder and solved extension
                              xrhPath = Microsoft.VisualBasic.Replace(xrhPath, GarbeRen.Common.GarbeRenDefaults.SolvedCategory & "\", "")
                              ' The solved folder and suffix are stripped here too, so the list
                              ' records the source file, not the solved copy.
                              xrhPath = Microsoft.VisualBasic.Replace(xrhPath, GarbeRen.Common.GarbeRenDefaults.SolvedExtension & ".dwg", ".dwg")
                           End If
                           'get files
                           Dim pfFile As ProjectFile = prj.GetFile(xrhPath)
                           ' A path with no matching project file adds nothing.
                           If pfFile IsNot Nothing Then
                              Dim xrhModel As New FileModel(pfFile.Name, pfFile.Category, pfFile.DrawingFullPath, pfFile.FileCategory, False)
                              fmXrefs.Add(xrhModel)
                           End If
                        End If 'end if find optionset
                     End If 'end if file is element, construct, view
                  End If 'end file belongs to project            
               End If 'end if loaded or unloaded
            Next 'end loop through xrefgraph
         End Using 'end of outer transaction
      End Using

      Return fmXrefs
   End Function
   ''' <summary>
   ''' Returns a flat list of the project's element, construct and view files, using the same solved
   ''' and option-set filters and the same OnlyInclude rule as GetProjectFiles. Each entry's
   ''' XrefsFlat is filled by opening its drawing and calling GetXrefs. With RelativePaths True, the
   ''' stored path is made relative to the current project's .apj file, even though prj is supplied
   ''' by the caller.
   ''' </summary>
   Public Function GetProjectFilesFlat(ByVal lspecfile As String, ByVal prj As Project, Optional ByVal IgnoreBuildFiles As Boolean = True, Optional ByVal IgnoreBuildSetFiles As Boolean = True, Optional ByVal OnlyInclude As List(Of FileModel) = Nothing, Optional ByVal RelativePaths As Boolean = False) As List(Of FileModel)
      Dim APJinfo As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
      Dim lstFiles As New List(Of FileModel)

      For categoryIndex As Integer = 0 To 2
         Dim xCategory As FileCategory
         If categoryIndex = 0 Then
            xCategory = FileCategory.Element
         ElseIf categoryIndex = 1 Then
            xCategory = FileCategory.Construct
         ElseIf categoryIndex = 2 Then
            xCategory = FileCategory.View
         End If

         Dim pfs As ProjectFile() = prj.GetFiles(xCategory)

         For fx As Integer = 0 To pfs.Length - 1

            Dim pf As ProjectFile
            pf = pfs(fx)
            If pf.IsCategory = False Then
               Dim CatFirstPart As String = pf.RelativeCategory.Split("\")(0)
               'ignore if file is from solved directory, and property is checked
               If CatFirstPart = GarbeRen.Common.GarbeRenDefaults.SolvedCategory And IgnoreBuildFiles = True Then
                  Continue For
               End If
               'ignore if file is from optionset directory, and property is checked
               If CatFirstPart = GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory And IgnoreBuildSetFiles = True Then
                  Continue For
               End If

               If OnlyInclude IsNot Nothing Then
                  Dim xfiles = From fmTmp In OnlyInclude Where fmTmp.FilePath = pf.DrawingFullPath
                  If xfiles.Count < 1 Then
                     Continue For
                  End If
               End If

               Dim fmItem As FileModel = Nothing
               If RelativePaths = True Then
                  fmItem = New FileModel(pf.FileName, pf.Category, GetRelativePath(pf.DrawingFullPath, APJinfo.FullName), pf.FileCategory, False)
               Else
                  fmItem = New FileModel(pf.FileName, pf.Category, pf.DrawingFullPath, pf.FileCategory, False)
               End If

               ' A side database with no document is filled from disk for each file and disposed
               ' right after its xrefs are read. OpenForReadAndAllShare lets other sessions keep
               ' the drawing open meanwhile.
               Using db As New Database(False, True)
                  db.ReadDwgFile(pf.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                  ' GetXrefs finds the host through prj.GetFile(db) and locks the active document
                  ' on every call.
                  fmItem.XrefsFlat = GetXrefs(lspecfile, db, prj)
               End Using

               lstFiles.Add(fmItem)
            End If
         Next


      Next


      Return lstFiles
   End Function
   ''' <summary>
   ''' Gathers every drawing under OptionSetsCategory reached from any sheet, directly or through
   ''' nested xrefs. In each category, it removes the option-set project files that no sheet
   ''' reaches. It then deletes .bak files and empty folders under the three option-set folders,
   ''' pass after pass, until a pass deletes nothing, and reports the three counts.
   ''' </summary>
   Public Sub PurgeSolvedSets()
      Dim XrefsInUse As New List(Of FileInfo)
      'open project
      Dim curProj As Project = GetActiveProject()
      If curProj Is Nothing Then
         Exit Sub
      End If

      Dim aryAllSheets As ProjectFile() = curProj.GetSheets(False)
      Dim FilesDeleted As Integer = 0
      Dim BakDeleted As Integer = 0
      Dim DirsDeleted As Integer = 0
      'get all xrefs
      Using New WaitCursor
         Dim sm As New ProgressMeter
         sm.Start("Analyzing " & aryAllSheets.Count.ToString & " Sheets")
         sm.SetLimit(aryAllSheets.Count - 1)
         For Each pf As ProjectFile In aryAllSheets
            sm.MeterProgress()
            If pf.IsCategory = True Then
               Continue For
            End If
            ' A sheet that fails with an AutoCAD runtime exception is reported, and the scan
            ' continues with what XrefsInUse already holds.
            Try
               'get xrefs for sheet
               GetNestedXrefs(pf.DrawingFullPath, XrefsInUse)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
               MsgBox(ex.Message)
            End Try
         Next
         sm.Stop()

         'get solved elements in the project
         Dim aryOptSetElements As ProjectFile() = curProj.GetFiles(curProj.GetCategoryString(FileCategory.Element) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, True)
         sm = New ProgressMeter
         sm.Start("Deleting Elements")
         sm.SetLimit(aryOptSetElements.Count)
         For Each pf As ProjectFile In aryOptSetElements
            sm.MeterProgress()
            ' Paths are compared in lower case, so a file is kept whenever any sheet reaches it,
            ' whatever the casing of the stored xref path.
            Dim xref = From fiTmp In XrefsInUse Where fiTmp.FullName.ToLower = pf.DrawingFullPath.ToLower
            If xref.Count < 1 Then
               ' Each option-set file no sheet reaches is removed through RemoveConstruct and
               ' counted in FilesDeleted.
               curProj.RemoveConstruct(pf.Category, pf.Name)
               FilesDeleted += 1
            End If
         Next
         sm.Stop()

         Dim aryOptSetConstructs As ProjectFile() = curProj.GetFiles(curProj.GetCategoryString(FileCategory.Construct) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, True)
         sm = New ProgressMeter
         sm.Start("Deleting Constructs")
         sm.SetLimit(aryOptSetConstructs.Count)
         For Each pf As ProjectFile In aryOptSetConstructs
            sm.MeterProgress()
            Dim xref = From fiTmp In XrefsInUse Where fiTmp.FullName.ToLower = pf.DrawingFullPath.ToLower
            If xref.Count < 1 Then
               curProj.RemoveConstruct(pf.Category, pf.Name)
               FilesDeleted += 1
            End If
         Next
         sm.Stop()

         Dim aryOptSetViews As ProjectFile() = curProj.GetFiles(curProj.GetCategoryString(FileCategory.View) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory, True)
         sm = New ProgressMeter
         sm.Start("Deleting Views")
         sm.SetLimit(aryOptSetViews.Count)
         For Each pf As ProjectFile In aryOptSetViews
            sm.MeterProgress()
            Dim xref = From fiTmp In XrefsInUse Where fiTmp.FullName.ToLower = pf.DrawingFullPath.ToLower
            If xref.Count < 1 Then
               curProj.RemoveConstruct(pf.Category, pf.Name)
               FilesDeleted += 1
            End If
         Next
         sm.Stop()

         sm = New ProgressMeter
         sm.Start("Cleaning up...")
         sm.SetLimit(1)
         sm.MeterProgress()
         ' The disk folders are found from the same category string plus OptionSetsCategory that
         ' selected the project files above.
         Dim diElements As New DirectoryInfo(curProj.GetFullPath(curProj.GetCategoryString(FileCategory.Element) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory))
         Dim diConstructs As New DirectoryInfo(curProj.GetFullPath(curProj.GetCategoryString(FileCategory.Construct) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory))
         Dim diViews As New DirectoryInfo(curProj.GetFullPath(curProj.GetCategoryString(FileCategory.View) & "\" & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory))

         ' Passes repeat because deleting an empty folder can leave its parent empty. Take A\B
         ' with B empty: pass one deletes B, since A still held B when listed, and pass two
         ' deletes A. Pass three finds nothing and exits. The three option-set roots are never
         ' listed by GetDirectories, so they are never deleted.
         Do
            Dim fnd As Boolean = False
            'delete *.bak files, if paths exist
            If diElements.Exists = True Then
               For Each fi As FileInfo In diElements.GetFiles("*.bak", SearchOption.AllDirectories)
                  fi.Delete()
                  BakDeleted = BakDeleted + 1
                  fnd = True
               Next
               'get subdirectories, find empty subdirectories, delete them
               Dim diEmptyFolders As New List(Of DirectoryInfo)
               For Each xdirinfo As DirectoryInfo In diElements.GetDirectories("*", SearchOption.AllDirectories)
                  ' Emptiness is judged from the listing taken at the start of the pass. Folders
                  ' are collected first and deleted afterwards.
                  If xdirinfo.GetDirectories.Count < 1 AndAlso xdirinfo.GetFiles.Count < 1 Then
                     diEmptyFolders.Add(xdirinfo)
                  End If
               Next
               For Each xdirinfo As DirectoryInfo In diEmptyFolders
                  If xdirinfo.Exists Then
                     xdirinfo.Delete(True)
                     DirsDeleted = DirsDeleted + 1
                     fnd = True
                  End If
               Next
            End If

            If diConstructs.Exists = True Then
               For Each fi As FileInfo In diConstructs.GetFiles("*.bak", SearchOption.AllDirectories)
                  fi.Delete()
                  BakDeleted += 1
                  fnd = True
               Next
               'get subdirectories, find empty subdirectories, delete them
               Dim diEmptyFolders As New List(Of DirectoryInfo)
               For Each xdirinfo As DirectoryInfo In diConstructs.GetDirectories("*", SearchOption.AllDirectories)
                  If xdirinfo.GetDirectories.Count < 1 AndAlso xdirinfo.GetFiles.Count < 1 Then
                     diEmptyFolders.Add(xdirinfo)
                  End If
               Next
               For Each xdirinfo As DirectoryInfo In diEmptyFolders
                  If xdirinfo.Exists Then
                     xdirinfo.Delete(True)
                     DirsDeleted = DirsDeleted + 1
                     fnd = True
                  End If
               Next
            End If

            If diViews.Exists = True Then
               For Each fi As FileInfo In diViews.GetFiles("*.bak", SearchOption.AllDirectories)
                  fi.Delete()
                  BakDeleted = BakDeleted + 1
                  fnd = True
               Next
               'get subdirectories, find empty subdirectories, delete them
               Dim diEmptyFolders As New List(Of DirectoryInfo)
               For Each xdirinfo As DirectoryInfo In diViews.GetDirectories("*", SearchOption.AllDirectories)
                  If xdirinfo.GetDirectories.Count < 1 AndAlso xdirinfo.GetFiles.Count < 1 Then
                     diEmptyFolders.Add(xdirinfo)
                  End If
               Next
               For Each xdirinfo As DirectoryInfo In diEmptyFolders
                  If xdirinfo.Exists Then
                     xdirinfo.Delete(True)
                     DirsDeleted = DirsDeleted + 1
                     fnd = True
                  End If
               Next
            End If

            ' The loop ends after a pass with no deletions. Backups all go in the first pass, so
            ' later passes only remove folders.
            If fnd = False Then
               Exit Do
            End If
         Loop
         sm.Stop()
      End Using
      ProjectBaseServices.Service.ProjectManager.CloseProject(curProj, False)
      MessageBox.Show("(" & FilesDeleted & ") project files deleted." & vbCrLf & vbCrLf & "(" & BakDeleted & ") backup files deleted." & vbCrLf & vbCrLf & "(" & DirsDeleted & ") folders deleted.", "Purge results", MessageBoxButton.OK, MessageBoxImage.Information)
   End Sub
   ''' <summary>
   ''' Adds to xrefs each drawing under OptionSetsCategory that xHostPath references directly, then
   ''' recurses into it, so nested references are reached through their own hosts. A host file that
   ''' does not exist returns silently. A path already in the list, compared case-insensitively, is
   ''' neither added nor followed again, which also stops circular references from looping.
   ''' </summary>
   Private Sub GetNestedXrefs(ByVal xHostPath As String, ByRef xrefs As List(Of FileInfo))
      Dim fiHostFile As New FileInfo(xHostPath)
      If fiHostFile.Exists = False Then
         Exit Sub
      End If

      Try
         Using dbHostFile As New Database(False, True)
            dbHostFile.ReadDwgFile(xHostPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)

            Using trxOuter As Transaction = dbHostFile.TransactionManager.StartTransaction 'start outer transaction
               'get xrefgraph to iterate through xrefs
               Dim xg As XrefGraph = dbHostFile.GetHostDwgXrefGraph(True)
               'get numnodes minus one to make sure the loop doesn't error out
               For g As Integer = 1 To xg.NumNodes - 1
                  'get xref node
                  Dim xrn As XrefGraphNode = xg.GetXrefNode(g)
                  'if node not nested xref, add to collection
                  If xrn.IsNested = False Then
                     Dim xrhPath As String
                     'open blocktablerecord
                     Dim btr As BlockTableRecord = trxOuter.GetObject(xrn.BlockTableRecordId, OpenMode.ForRead)
                     xrhPath = btr.PathName
                     ' The stored path is resolved against the host drawing's folder. Host
                     ' "C:\P\S\A.dwg" with "..\E\X.dwg" gives "C:\P\E\X.dwg".
                     xrhPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(fiHostFile.DirectoryName, xrhPath))

                     If xrhPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") >= 0 Then
                        Dim FindXref = From fiTmp In xrefs Where fiTmp.FullName.ToLower = xrhPath.ToLower
                        If FindXref.Count < 1 Then
                           xrefs.Add(New FileInfo(xrhPath))
                           'do recursive call
                           GetNestedXrefs(xrhPath, xrefs)
                        End If
                     End If
                  End If
               Next 'end loop through xrefgraph
            End Using 'end of outer transaction
         End Using
      Catch ex As Autodesk.AutoCAD.Runtime.Exception
         ' A failure in one drawing is reported, and the recursion unwinds to the caller with the
         ' list as collected so far.
         MsgBox(ex.Message)
      End Try
   End Sub
   ''' <summary>
   ''' Returns an empty list when no project is active. garberen.xml is read from the folder of the
   ''' .apj.
   ''' </summary>
   Public Function GetAllSheetSolveItems() As List(Of SolveItem)
      ' Solve items from every sheet are gathered into this one list, which GetNestedSolveItems
      ' also uses to avoid duplicates across sheets.
      Dim allSolveItems As New List(Of SolveItem)

      Dim prj As Project = GetActiveProject()
      If prj Is Nothing Then
         Return allSolveItems
      End If

      Dim APJinfo As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
      Dim strGarbeRenXML As String = APJinfo.DirectoryName & "\garberen.xml"
      ' The document is loaded once and passed down through every recursive call; it is not
      ' written back.
      Dim xdoc As XDocument = XDocument.Load(strGarbeRenXML)

      Dim pfsAllSheets As ProjectFile() = prj.GetSheets(False)

      Dim sm As New ProgressMeter
      sm.Start("Analyzing " & pfsAllSheets.Count.ToString & " Sheets")
      sm.SetLimit(pfsAllSheets.Count - 1)
      For Each pfSheet As ProjectFile In pfsAllSheets
         sm.MeterProgress()
         If pfSheet.IsCategory = True Then
            Continue For
         End If
         'check here if solveitem already exists in final collection
         Try
            ' Recursive True makes nested option-set xrefs inside option-set drawings contribute
            ' solve items as well.
            GetNestedSolveItems(xdoc, prj, pfSheet, allSolveItems, True)
         Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
         End Try
      Next
      sm.Stop()
      ' Closes the project opened by GetActiveProject above.
      ProjectBaseServices.Service.ProjectManager.CloseProject(prj, False)

      Return allSolveItems
   End Function
   ''' <summary>
   ''' For each direct xref of pfXref under OptionSetsCategory, the option-set code is taken from
   ''' the folder after OptionSetsCategory and looked up in xdoc. The routine builds a FileModel for
   ''' the option-set drawing and one for its source drawing, which has the code folder and "-code"
   ''' suffix removed. It adds a SolveItem unless SolveItems already holds one with the same code
   ''' and source path. With Recursive True, each newly added item's option-set drawing is searched
   ''' in turn.
   ''' </summary>
   Public Sub GetNestedSolveItems(ByVal xdoc As XDocument, ByVal prj As Project, ByVal pfXref As ProjectFile, ByRef SolveItems As List(Of SolveItem), ByVal Recursive As Boolean)
      Try
         If pfXref.IsCategory = True Then
            Exit Sub
         End If
         Using dbHostDrawing As New Database(False, True)
            dbHostDrawing.ReadDwgFile(pfXref.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Using trxOuter As Transaction = dbHostDrawing.TransactionManager.StartTransaction 'start outer transaction
               'get xrefgraph to iterate through xrefs
               Dim xg As XrefGraph = dbHostDrawing.GetHostDwgXrefGraph(True)
               'get numnodes minus one to make sure the loop doesn't error out
               For g As Integer = 1 To xg.NumNodes - 1
                  'get xref node
                  Dim xrn As XrefGraphNode = xg.GetXrefNode(g)
                  'if node not nested xref, add to collection
                  If xrn.IsNested = False Then
                     Dim xrhPath As String
                     'open blocktablerecord
                     Dim btr As BlockTableRecord = trxOuter.GetObject(xrn.BlockTableRecordId, OpenMode.ForRead)
                     xrhPath = btr.PathName
                     If xrhPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") >= 0 Then

                        'trim path
                        xrhPath = xrhPath.TrimStart("."c, "\"c)
                        ' The category is read from the trimmed path before the path is cut down
                        ' to its option-set part.
                        Dim xrhCategory As FileCategory = prj.GetCategory(xrhPath)

                        'get option set code from path
                        xrhPath = xrhPath.Substring(xrhPath.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\", 0))
                        ' Tracing "..\OS\A1\Wall-A1.dwg", where OS stands for OptionSetsCategory:
                        ' trimming and cutting give "OS\A1\Wall-A1.dwg". Removing "OS\" leaves
                        ' "A1\Wall-A1.dwg", and the first segment gives the code "A1".
                        xrhPath = Replace(xrhPath, GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\", "")
                        Dim xrhOptSetCode As String = xrhPath.Split("\")(0)
                        Dim xrhOptSetIsValid As Boolean = True
                        Dim xrhOptSet As OptSet = New OptSet
                        xrhOptSet.Code = xrhOptSetCode

                        'get optset from garberen.xml
                        xrhOptSet = GetOptSet(xdoc, xrhOptSet, True)
                        ' A code missing from garberen.xml still yields a solve item, flagged with
                        ' IsValid False, instead of being skipped.
                        If xrhOptSet Is Nothing Then
                           xrhOptSet = New OptSet
                           xrhOptSet.Code = xrhOptSetCode
                           xrhOptSetIsValid = False
                        End If

                        'get xreffile
                        Dim xrhDesFileName As String = Path.GetFileNameWithoutExtension(xrhPath)
                        Dim xDesRelPath As String = prj.GetCategoryRelativePath(xrhPath)
                        xDesRelPath = xDesRelPath.Replace(Path.GetFileName(xrhPath), "")
                        xDesRelPath = xDesRelPath.TrimEnd("\")
                        xDesRelPath = prj.GetCategoryString(xrhCategory) & "\" & xDesRelPath
                        ' The option-set file model keeps the shortened path, such as
                        ' "A1\Wall-A1.dwg", together with a category-prefixed relative folder.
                        Dim xrhDesFile As New FileModel(xrhDesFileName, xDesRelPath, xrhPath, xrhCategory, False)

                        'remove option set folder and suffix to get path for creation
                        xrhPath = Replace(xrhPath, xrhOptSetCode & "\", "")
                        ' Continuing the example, "A1\Wall-A1.dwg" loses "A1\" and then "-A1.dwg"
                        ' becomes ".dwg", leaving "Wall.dwg". Its base name, "Wall", is the name
                        ' used for creation.
                        xrhPath = Replace(xrhPath, "-" & xrhOptSetCode & ".dwg", ".dwg")
                        Dim xhrPathForCreation As String = Path.GetFileNameWithoutExtension(xrhPath)

                        Dim xRelPath As String = prj.GetCategoryRelativePath(xrhPath)
                        xRelPath = xRelPath.Replace(Path.GetFileName(xrhPath), "")
                        xRelPath = xRelPath.TrimEnd("\")
                        xRelPath = prj.GetCategoryString(xrhCategory) & "\" & xRelPath
                        Dim xhrCatalogPathForCreation As String = xRelPath

                        ' The source path is rebuilt as the full path of the derived category
                        ' folder plus the file name.
                        xrhPath = prj.GetFullPath(xhrCatalogPathForCreation) & "\" & Path.GetFileName(xrhPath)


                        'hint at solveItems outer variable to see if one already exists with sourcefile name
                        Dim FindSolveItem = From si In SolveItems Where si.OptSet.Code = xrhOptSet.Code And si.SourceFile.FilePath = xrhPath
                        ' A matching code and source path means this pair was already recorded,
                        ' possibly from another sheet, so it is neither added nor descended into
                        ' again. This also bounds the recursion when references form a cycle.
                        If FindSolveItem.Count < 1 Then
                           Dim xrhSolveItem As New SolveItem(xrhOptSet, New FileModel(xhrPathForCreation, xhrCatalogPathForCreation, xrhPath, xrhCategory, False), xrhDesFile, Nothing)
                           xrhSolveItem.IsValid = xrhOptSetIsValid
                           SolveItems.Add(xrhSolveItem)

                           'call getnestedsolveitems for nested xrefs
                           If Recursive = True Then
                              ' Descent uses the original stored PathName resolved against
                              ' pfXref's CategoryFullPath, not the rewritten path, so it enters
                              ' the option-set drawing itself.
                              Dim xrhNewFullPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(pfXref.CategoryFullPath, btr.PathName))

                              Dim xrhCFile As ProjectFile = prj.GetFile(xrhNewFullPath)
                              If xrhCFile Is Nothing = False Then
                                 GetNestedSolveItems(xdoc, prj, xrhCFile, SolveItems, Recursive)
                              End If
                           End If
                        End If

                     End If 'end if xref is option set
                  End If 'end not nested xref
               Next 'end loop one int less than number of nodes in xrefgraph
            End Using 'end outer transaction
         End Using
      Catch ex As Autodesk.AutoCAD.Runtime.Exception
         ' An AutoCAD runtime failure in this drawing is shown, and the items already added are
         ' kept.
         MsgBox(ex.Message)
      End Try
   End Sub
   Public Sub PurgeOptionSets(ByVal lspecfile As String, ByVal apj As String, ByVal OptSets As List(Of OptSet))
      'create project obj
      Dim pbmgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
      ' The project is opened only to read the category names and disk locations, and it is closed
      ' before any refresh.
      Dim prj As Project = pbmgr.OpenProject(OpenMode.ForRead, apj)
      Dim APJinfo As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)

      Dim DeletedOptSetFolder As Boolean = False

      ' The option set is removed from garberen.xml first. Its folders are then deleted from disk
      ' directly, and the project is refreshed only if at least one folder was deleted.
      For Each os As OptSet In OptSets
         'delete optset from garberen.xml
         DelOptSet(lspecfile, os)

         'delete optset folders
         Dim xPath As String = ""
         Dim xCategory As String = ""
         For categoryIndex As Integer = 0 To 2
            If categoryIndex = 0 Then
               xCategory = prj.ElementCategory
               xPath = prj.Configuration.ElementLocation
            ElseIf categoryIndex = 1 Then
               xCategory = prj.SystemCategory
               xPath = prj.Configuration.ConstructLocation
            ElseIf categoryIndex = 2 Then
               xCategory = prj.ViewCategory
               xPath = prj.Configuration.ViewLocation
            End If
            'make sure path includes GarbeRen-OptionSets folder
            xPath = xPath & GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory
            Dim diOptionSets As New DirectoryInfo(xPath)
            If diOptionSets.Exists Then
               For Each di As DirectoryInfo In diOptionSets.GetDirectories
                  If di.FullName.LastIndexOf("\" & os.Code) > 0 Then 'must start after path
                     ' The folder's last segment must equal the code exactly; code "A1" deletes
                     ' "...\A1" but not "...\A10".
                     If di.FullName.Substring(di.FullName.LastIndexOf("\" & os.Code) + 1) = os.Code Then
                        ' The folder and everything in it are deleted straight from disk, not
                        ' through the project API, and only the first match per category is
                        ' removed.
                        di.Delete(True)
                        DeletedOptSetFolder = True
                        Exit For
                     End If
                  End If
               Next
            End If
         Next
      Next

      pbmgr.CloseProject(prj, False)

      If DeletedOptSetFolder = True Then
         RefreshActiveProject()
      End If
   End Sub
   ''' <summary>
   ''' Returns False if name contains any listed character; a period counts only when ExcludePeriod
   ''' is False. Characters not listed, such as spaces, hyphens and underscores, are allowed.
   ''' "Wall-A1" passes, and "Wall.A1" passes only with ExcludePeriod True. An empty name returns
   ''' True, because InStr finds nothing in it.
   ''' </summary>
   Public Function IsValidName(ByVal name As String, Optional ByVal ExcludePeriod As Boolean = False) As Boolean
      Dim InvalidChars As New List(Of String)
      'modify below with invalid characters found in autocad
      InvalidChars.Add("#")
      InvalidChars.Add("%")
      InvalidChars.Add("&")
      InvalidChars.Add("{")
      InvalidChars.Add("}")
      InvalidChars.Add("\")
      InvalidChars.Add("<")
      InvalidChars.Add(">")
      InvalidChars.Add("*")
      InvalidChars.Add("?")
      InvalidChars.Add("/")
      InvalidChars.Add("$")
      InvalidChars.Add("!")
      InvalidChars.Add("'")
      InvalidChars.Add("""")
      InvalidChars.Add(":")
      InvalidChars.Add("@")
      InvalidChars.Add("+")
      InvalidChars.Add("`")
      InvalidChars.Add("|")
      InvalidChars.Add("=")
      If ExcludePeriod = False Then
         InvalidChars.Add(".")
      End If


      For Each ichar As String In InvalidChars
         ' InStr is 1-based and returns 0 when the character is absent.
         If InStr(name, ichar) > 0 Then
            Return False
         End If
      Next
      Return True
   End Function
   ''' <summary>
   ''' Each call opens the current project for reading anew, so every caller closes the project it
   ''' receives. Returns Nothing when no project is current.
   ''' </summary>
   Public Function GetActiveProject() As Project
      Dim pbmgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
      If pbmgr.HasCurrentProject Then
         Return pbmgr.OpenProject(OpenMode.ForRead, pbmgr.CurrentProjectFileName.Path)
      End If

      Return Nothing
   End Function
   Public Sub RefreshActiveProject()
      EnsureActiveDocument()
      ' The trailing space ends the command on the command line, acting as Enter.
      Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("_AecRefreshProject ")
   End Sub
End Module
