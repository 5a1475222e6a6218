' Shared helpers for the GarbeRen project tools, covering folder and file housekeeping, project
' file discovery, CSV export of option and sheet selections, and SMTP mail. GetProjectFiles is the
' main entry: it finds the .apj beside the spec file, reads its FileLocations, and lets
' GetRecursiveProjectFiles build a FolderModel tree per category. The other members are
' independent utilities with no shared state. Most read or write the disk directly, and several
' swallow exceptions and return a fallback value instead.
Imports System.Net.Mail
Imports System.IO
Imports System.Xml.Linq
Imports GarbeRen.Common.Models

Public Module Tools

#Region "Folders"

    ''' <summary>
    ''' Returns False as soon as any listed character appears; InStr gives a 1-based position and 0
    ''' when absent, so a Nothing name passes. Example: "Level 1.2" fails by default but passes when
    ''' ExcludePeriod is True, since the period is then left off the list.
    ''' </summary>
    Public Function IsValidName(name As String, Optional ExcludePeriod As Boolean = False) As Boolean
        Dim InvalidCharList As New List(Of String)

        InvalidCharList.Add("#")
        InvalidCharList.Add("%")
        InvalidCharList.Add("&")
        InvalidCharList.Add("{")
        InvalidCharList.Add("}")
        InvalidCharList.Add("\")
        InvalidCharList.Add("<")
        InvalidCharList.Add(">")
        InvalidCharList.Add("*")
        InvalidCharList.Add("?")
        InvalidCharList.Add("/")
        InvalidCharList.Add("$")
        InvalidCharList.Add("!")
        InvalidCharList.Add("'")
        InvalidCharList.Add("""")
        InvalidCharList.Add(":")
        InvalidCharList.Add("@")
        InvalidCharList.Add("+")
        InvalidCharList.Add("`")
        InvalidCharList.Add("|")
        InvalidCharList.Add("=")

        If Not ExcludePeriod Then InvalidCharList.Add(".")

        For Each invalidChar As String In InvalidCharList
            If InStr(name, invalidChar) > 0 Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Both paths must be absolute for Uri to parse them; otherwise the catch returns fullPath
    ''' unchanged. An empty relative result also makes Substring throw, which gives the same
    ''' fallback.
    ''' </summary>
    Public Function GetRelativePath(ByVal fullPath As String, ByVal basePath As String) As String
        Try
            Dim baseUri = New Uri(basePath)
            Dim fullUri = New Uri(fullPath)
            Dim relativeUri = baseUri.MakeRelativeUri(fullUri)
            Dim relativePath As String = Uri.UnescapeDataString(relativeUri.ToString().Replace("/", "\"))

            ' Prefixes ".\" so every successful result reads as relative; "..\" results already
            ' start with a period and are left alone.
            If relativePath.Substring(0, 1) <> "." Then relativePath = ".\" & relativePath

            Return relativePath
        Catch ex As Exception
            Return fullPath
        End Try
    End Function

    ''' <summary>
    ''' A missing file, bad XML or a root without a Version element all throw, and each yields the
    ''' fixed fallback string.
    ''' </summary>
    Public Function GetApjVersion(apj As String) As String
        Try

            Dim xdoc As XDocument
            xdoc = XDocument.Load(apj)


            Return xdoc.Root.Element("Version").Value
        Catch ex As Exception
            Return "77"
        End Try
    End Function

    ''' <summary>
    ''' Opening with FileShare.None fails if any other handle is open. Because FileNotFoundException
    ''' derives from IOException, a missing file also reports True; other exception types propagate
    ''' to the caller.
    ''' </summary>
    Public Function IsFileLocked(path As String) As Boolean
        Dim fileInf As New FileInfo(path)
        Dim stream As FileStream = Nothing
        Try
            stream = fileInf.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        Catch ex As IOException
            Return True
        Finally
            If stream IsNot Nothing Then stream.Close()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Not Used -- Exclude From Coverage
    ''' </summary>
    Public Sub CopyJobFolder(SourceFolderPath As String, JobFolderPath As String, ExcludeFolderList As List(Of DirectoryInfo), ByRef ErrorList As List(Of FailureMessage))
        'Create the folder if doesn't exist
        Try
            ' Per-file copy errors are recorded against the destination folder and the loop goes
            ' on, while an error listing the source ends this folder's copy with a single entry
            ' that has an empty path.
            If Not Directory.Exists(JobFolderPath) Then Directory.CreateDirectory(JobFolderPath)

            For Each fPath As String In Directory.GetFiles(SourceFolderPath)
                Try
                    Dim DestPath As String = Path.Combine(JobFolderPath, Path.GetFileName(fPath))
                    File.Copy(fPath, DestPath, True)
                Catch ex As Exception
                    ErrorList.Add(New FailureMessage(Path.Combine(JobFolderPath, ""), ex.Message))
                End Try
            Next

            For Each dPath As String In Directory.GetDirectories(SourceFolderPath)
                ' Folder names are compared in lower case, so the solved, option-set, x-ray and
                ' backup folders are skipped however they are cased.
                Select Case Path.GetFileName(dPath).ToLower
                    Case GarbeRenDefaults.SolvedCategory.ToLower, GarbeRenDefaults.OptionSetsCategory.ToLower, GarbeRenDefaults.OptionSetsXrayCategory.ToLower
                        Continue For
                    Case "backup"
                        Continue For
                End Select

                'Check Exclude Folder List
                If (From diTmp In ExcludeFolderList Where diTmp.FullName.ToLower = dPath.ToLower).Count > 0 Then Continue For

                Dim NewJobFolderPath As String = Path.Combine(JobFolderPath, Path.GetFileName(dPath))
                CopyJobFolder(dPath, NewJobFolderPath, ExcludeFolderList, ErrorList)
            Next
        Catch ex As Exception
            ErrorList.Add(New FailureMessage("", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Empties files first and then subfolders, because DirectoryInfo.Delete without the recursive
    ''' flag only removes an empty directory. A directory that does not exist is a no-op.
    ''' </summary>
    Public Sub DeleteDirectory(di As DirectoryInfo)
        If di.Exists Then
            For Each fi As FileInfo In di.GetFiles
                fi.Delete()
            Next
            For Each diSub As DirectoryInfo In di.GetDirectories
                DeleteDirectory(diSub)
            Next
            di.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Full command to be used for Folder copying
    ''' </summary>
    ''' <param name="sourceDirName">Source Directory Path</param>
    ''' <param name="destDirName">Destination Folder Path</param>
    ''' <param name="copySubDirs">Include Sub Directories</param>
    Public Sub DirectoryCopy(ByVal sourceDirName As String, ByVal destDirName As String, ByVal copySubDirs As Boolean)

        ' Get the subdirectories for the specified directory.
        Dim dir As DirectoryInfo = New DirectoryInfo(sourceDirName)

        If Not dir.Exists Then
            ' Thrown before anything is created, so a bad source leaves the destination untouched.
            Throw New DirectoryNotFoundException("Source directory does not exist or could not be found: " & sourceDirName)
        End If

        ' Subfolders are listed before the destination is created, so a destination inside the
        ' source is not picked up and copied into itself at this level.
        Dim dirs As DirectoryInfo() = dir.GetDirectories()
        ' If the destination directory doesn't exist, create it. 
        If Not Directory.Exists(destDirName) Then Directory.CreateDirectory(destDirName)

        ' Get the files in the directory and copy them to the new location.
        Dim files As FileInfo() = dir.GetFiles()
        For Each fileItem As FileInfo In files
            Dim temppath As String = Path.Combine(destDirName, fileItem.Name)
            ' Overwrite is False, so an existing file at the destination raises IOException and
            ' stops the copy partway.
            fileItem.CopyTo(temppath, False)
        Next

        ' If copying subdirectories, copy them and their contents to new location. 
        If copySubDirs Then
            For Each subdir As DirectoryInfo In dirs
                Dim temppath As String = Path.Combine(destDirName, subdir.Name)
                DirectoryCopy(subdir.FullName, temppath, copySubDirs)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Gets List of Files In Project
    ''' </summary>
    ''' <param name="lspecfile">Garberen File Path</param>
    ''' <param name="IgnoreSolvedFiles">Should Solved Folder be Ignored?</param>
    ''' <param name="IgnoreSolvedSetFiles">Should FiltSet Folder be Ignored?</param>
    ''' <param name="OnlyInclude">Only Include FileModel List in Results</param>
    Public Function GetProjectFiles(lspecfile As String, Optional IgnoreSolvedFiles As Boolean = True, Optional IgnoreSolvedSetFiles As Boolean = True, Optional OnlyInclude As List(Of FileModel) = Nothing) As FolderModel
        Dim result As New FolderModel
        ' A missing spec file, no .apj in its folder, or missing FileLocations entries all return
        ' an empty FolderModel rather than throwing.
        If Not File.Exists(lspecfile) Then Return result

        Dim fiLspec As New FileInfo(lspecfile)
        Dim diProject As DirectoryInfo = fiLspec.Directory
        Dim fiApj As FileInfo = Nothing

        Try
            ' Takes the first .apj in the spec file's folder; an empty listing throws
            ' IndexOutOfRange, which the empty Catch turns into Nothing.
            fiApj = diProject.GetFiles("*.apj")(0)
        Catch
        End Try

        If fiApj Is Nothing Then Return result

        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lspecfile)
        Dim fldElement As New FolderModel("Elements")
        Dim fldConstruct As New FolderModel("Constructs")
        Dim fldView As New FolderModel("Views")
        Dim fldRevit As New FolderModel("Revit")
        ' Order matters: the loop below passes result.Folders(cnt) for cnt 0 to 2, so Elements,
        ' Constructs and Views must sit at indexes 0, 1 and 2.
        result.Folders.Add(fldElement)
        result.Folders.Add(fldConstruct)
        result.Folders.Add(fldView)
        result.Folders.Add(fldRevit)

        Dim xdApj As XDocument = XDocument.Load(fiApj.FullName)

        Dim xeFileLocations As XElement = xdApj.Root.Element("FileLocations")
        If xeFileLocations Is Nothing Then Return result

        Dim xeElement As XElement = xeFileLocations.Element("ElementLocation")
        Dim xeConstruct As XElement = xeFileLocations.Element("ConstructLocation")
        Dim xeView As XElement = xeFileLocations.Element("ViewLocation")

        If xeElement Is Nothing OrElse xeConstruct Is Nothing OrElse xeView Is Nothing Then Return result

        'Add Elements
        Dim diElements As New DirectoryInfo(fiLspec.Directory.FullName & "\" & xeElement.Value)
        Dim diConstructs As New DirectoryInfo(fiLspec.Directory.FullName & "\" & xeConstruct.Value)
        Dim diViews As New DirectoryInfo(fiLspec.Directory.FullName & "\" & xeView.Value)

        Dim diTmp As DirectoryInfo = Nothing
        Dim fileCat As Integer = 0

        ' Category codes are 1 for Elements, 2 for Constructs and 3 for Views; the Revit model
        ' below is added with code 5.
        For cnt As Integer = 0 To 2
            If cnt = 0 Then
                diTmp = diElements
                fileCat = 1
            ElseIf cnt = 1 Then
                diTmp = diConstructs
                fileCat = 2
            ElseIf cnt = 2 Then
                diTmp = diViews
                fileCat = 3
            End If
            ' XML load errors inside the walk are not caught, so a malformed file aborts the whole
            ' call.
            GetRecursiveProjectFiles(lspecfile, fiApj.FullName, fileCat, diTmp, diTmp, result.Folders(cnt), ps, IgnoreSolvedFiles, IgnoreSolvedSetFiles, OnlyInclude)
        Next

        Dim diRevit As New DirectoryInfo(fiLspec.Directory.FullName & "\Revit")
        ' Only a model named after the .apj is considered, e.g. Project.apj matches
        ' Revit\Project.rvt.
        Dim fiRvt As New FileInfo(fiLspec.Directory.FullName & "\Revit\" & Path.GetFileNameWithoutExtension(fiApj.FullName) & ".rvt")
        If fiRvt.Exists Then fldRevit.Files.Add(New FileModel(Path.GetFileNameWithoutExtension(fiRvt.FullName), "Revit", fiRvt.FullName, 5, True))

        ' Empty folders are removed from the highest index down so that each RemoveAt leaves the
        ' lower indexes still pointing at the intended folder.
        If (result.Folders(3).Files.Count < 1) And (result.Folders(3).Folders.Count < 1) Then result.Folders.RemoveAt(3)
        If (result.Folders(2).Files.Count < 1) And (result.Folders(2).Folders.Count < 1) Then result.Folders.RemoveAt(2)
        If (result.Folders(1).Files.Count < 1) And (result.Folders(1).Folders.Count < 1) Then result.Folders.RemoveAt(1)
        If (result.Folders(0).Files.Count < 1) And (result.Folders(0).Folders.Count < 1) Then result.Folders.RemoveAt(0)

        Return result
    End Function

    Private Sub GetRecursiveProjectFiles(lspecfile As String, apj As String, FileCat As Integer, diCat As DirectoryInfo, di As DirectoryInfo, ByRef fld As FolderModel, ps As ProjectSettings, Optional IgnoreSolvedFiles As Boolean = True, Optional IgnoreSolvedSetFiles As Boolean = True, Optional OnlyInclude As List(Of FileModel) = Nothing)
        'Add New Folder
        For Each diTmp As DirectoryInfo In di.GetDirectories
            ' Folder name matches here are exact, unlike the lower-cased comparison in
            ' CopyJobFolder.
            If diTmp.Name = GarbeRenDefaults.SolvedCategory AndAlso IgnoreSolvedFiles = True Then Continue For
            If diTmp.Name = GarbeRenDefaults.OptionSetsCategory AndAlso IgnoreSolvedSetFiles = True Then Continue For

            Dim fldTmp As New FolderModel(diTmp.Name)
            fld.Folders.Add(fldTmp)

            ' Subfolders are added to the model before recursion, so an empty subfolder still
            ' appears as an empty child node.
            GetRecursiveProjectFiles(lspecfile, apj, FileCat, diCat, diTmp, fldTmp, ps, IgnoreSolvedFiles, IgnoreSolvedSetFiles, OnlyInclude)
        Next

        For Each fi As FileInfo In di.GetFiles("*.xml")
            'If File Was Not Passed In for OnlyInclude
            If OnlyInclude IsNot Nothing Then
                ' Matches on the XML's full path, and an empty OnlyInclude list filters out every
                ' file.
                Dim fmList = From fmTmp As FileModel In OnlyInclude Where fmTmp.FilePath = fi.FullName
                If fmList.Count < 1 Then Continue For
            End If

            Dim FileName As String = IO.Path.GetFileNameWithoutExtension(fi.FullName)
            Dim xdXml As XDocument = XDocument.Load(fi.FullName)
            Dim xeFile As XElement = xdXml.Root

            If xeFile Is Nothing Then Continue For
            ' A file counts only if its root is File, its Name attribute equals the file name
            ' ignoring case, and a .dwg of the same name sits beside it.
            If xeFile.Name <> "File" Then Continue For

            Dim xaNameTmp As XAttribute = xeFile.Attribute("Name")

            If xaNameTmp Is Nothing OrElse xaNameTmp.Value.ToLower <> FileName.ToLower Then Continue For

            Dim fiDwg As New FileInfo(di.FullName & "\" & FileName & ".dwg")

            If Not fiDwg.Exists Then Continue For

            Dim DirectoryProp As String = ""
            ' Files directly in the category folder get the category folder's name. Deeper files
            ' get the path from GetRelativePath with leading periods and backslashes trimmed. With
            ' base C:\P\Elements and folder C:\P\Elements\Walls, the relative path is
            ' ".\Elements\Walls", so the property becomes "Elements\Walls".
            If di.FullName = diCat.FullName Then
                DirectoryProp = diCat.Name
            Else
                DirectoryProp = GetRelativePath(di.FullName, diCat.FullName)
                DirectoryProp = DirectoryProp.TrimStart("."c, "\"c)
            End If

            Dim fmNew As New FileModel(FileName, DirectoryProp, fiDwg.FullName, FileCat, True)
            fmNew.FileOpt = GarbeRenXml.GetFileOpt(lspecfile, apj, fmNew)
            fld.Files.Add(fmNew)
        Next
    End Sub

    Public Function GetRevitFiles(lspecfile As String, Optional ExcludeFileName As String = Nothing, Optional ExcludeBackups As Boolean = True) As List(Of FileInfo)
        Dim fiLspec As New FileInfo(lspecfile)
        Dim fiRvt As List(Of FileInfo) = fiLspec.Directory.GetFiles("*.rvt").ToList()

        ' Iterates a copy so that Remove on fiRvt does not invalidate the enumeration.
        For Each fiItem In fiRvt.ToList()
            'Exclude Backups
            If ExcludeBackups Then
                'Exclude Recent Backups (e.g. .1, .2, .3, ...)
                Dim fn = Path.GetFileNameWithoutExtension(fiItem.FullName)
                ' Requires the period after the first character; the text after the last period
                ' must convert to a number above zero. "House.0003" is dropped, while "House.0"
                ' and "Plan.A" are kept, the latter because its conversion throws.
                Dim iLastPeriod = fn.LastIndexOf(".")
                If iLastPeriod > 0 Then
                    Try
                        Dim BackupDigit As Double = fn.Substring(iLastPeriod + 1)
                        If BackupDigit > 0 Then
                            'This is a BackupFile
                            fiRvt.Remove(fiItem)
                            Continue For
                        End If
                    Catch ex As Exception
                        'Not A Digit
                    End Try
                End If
            End If

            ' Matches on the file name with extension, e.g. "Project.rvt".
            If ExcludeFileName IsNot Nothing And fiItem.Name = ExcludeFileName Then
                fiRvt.Remove(fiItem)
            End If
        Next

        Return fiRvt
    End Function

#End Region

#Region "CSV"

    Public Sub SaveSelectedOptionsCSV(di As DirectoryInfo, OptGroups As List(Of OptGroup))
        Try
            ' The master file lists every option: "X,Name" when selected, ",Name" otherwise, and a
            ' "," line after each group. Each file has its own Try, so a failure on one still lets
            ' the other be written.
            Dim filepath As String = di.FullName & "\SelectedOptions(Master).csv"
            If File.Exists(filepath) Then File.Delete(filepath)
            Using sw As StreamWriter = IO.File.CreateText(filepath)
                For Each grp As OptGroup In OptGroups
                    For Each sel As OptSel In grp.OptSels
                        If sel.IsSelected Then
                            sw.WriteLine("X" & "," & sel.Name)
                        Else
                            sw.WriteLine("," & sel.Name)
                        End If
                    Next
                    sw.WriteLine(",")
                Next
            End Using
        Catch ex As Exception

        End Try

        Try
            ' This file holds only the selected options, with no group separators.
            Dim filepath As String = di.FullName & "\SelectedOptions.csv"
            If File.Exists(filepath) Then File.Delete(filepath)
            Using sw As StreamWriter = IO.File.CreateText(filepath)
                For Each grp As OptGroup In OptGroups
                    For Each sel As OptSel In grp.OptSels
                        If sel.IsSelected Then
                            sw.WriteLine("X" & "," & sel.Name)
                        End If
                    Next
                Next
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SaveSheetScheduleCSV(lspecfile As String, OptSels As List(Of OptSel), di As DirectoryInfo)
        Dim SheetList As New List(Of LotSheet)
        'Solve Option Rule
        For Each ls In GarbeRenXml.GetLotSheets(lspecfile)
            If OptionRule.SolveRule(OptSels, ls.Rule) = False Then
                'Rule Did not solve so bypass this file
                Continue For
            End If
            'Rule Solved verify file exists
            Dim fi As New FileInfo(System.IO.Path.Combine(di.FullName, ls.FileModel.FilePath))
            If fi.Exists Then
                SheetList.Add(ls)
            Else
                Continue For 'No file so go to next file
            End If
        Next

        Try
            Dim filepath As String = di.FullName & "\SheetSchedule.csv"
            If File.Exists(filepath) Then File.Delete(filepath)
            Using sw As StreamWriter = IO.File.CreateText(filepath)
                For Each ls As LotSheet In SheetList
                    Dim sheetNumber As String = ""
                    Dim sheetName As String = ""
                    ' Splits at the first space: "A101 First Floor Plan" gives number "A101" and
                    ' name "First Floor Plan"; a layout with no space gives an empty number. Each
                    ' line keeps a trailing comma.
                    Dim iSpace As Integer = ls.Layout.IndexOf(" ")
                    If iSpace >= 0 Then
                        sheetNumber = ls.Layout.Substring(0, iSpace)
                        sheetName = ls.Layout.Substring(iSpace + 1)
                    Else
                        sheetName = ls.Layout
                    End If
                    sw.WriteLine(sheetNumber & "," & sheetName & ",")
                Next
            End Using
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Email"

    Public Function ValidateEmailAddress(EmailAddress As String) As Boolean
        Try
            For Each email In EmailAddress.Split(","c)
                Dim address As New MailAddress(email)
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends an email
    ''' </summary>
    ''' <param name="_To">Email address the email is being delivered to</param>
    ''' <param name="_Subject">Subject of the email</param>
    ''' <param name="_Body">Body of the email</param>
    ''' <param name="_Attachments">List of attachments</param>
    ''' <param name="_Server">Mail Server</param>
    ''' <param name="_Port">Port to use for email transmission</param>
    ''' <param name="_Password">Password used for authentication</param>
    ''' <param name="_UseSSL">Boolean value indicating whether the SSL protocol is needed</param>
    Public Sub SendMail(_From As String, _To As String, _Subject As String, _Body As String, _Attachments As List(Of String), _Server As String, _Port As String, _Password As String, _UseSSL As Boolean)
        ' A missing recipient returns silently without sending.
        If String.IsNullOrEmpty(_To) Then Exit Sub

        Dim msg As New MailMessage() 'create new mail message

        msg.From = New MailAddress(_From)      'populate from address
        ' MailAddressCollection.Add accepts a comma-separated list, matching the format
        ' ValidateEmailAddress checks.
        msg.To.Add(_To)   'populate To address
        msg.Subject = _Subject      'Populate Subject
        msg.Body = _Body         'populate Body of message
        msg.IsBodyHtml = True 'indicate if message contains HTML

        If _Attachments IsNot Nothing Then    'If the Attachments List is populated
            For Each attachmentPath As String In _Attachments
                If String.IsNullOrEmpty(attachmentPath) Then Continue For
                ' Missing or blank attachment paths are skipped without any error.
                If File.Exists(attachmentPath) Then
                    msg.Attachments.Add(New Attachment(attachmentPath, "application/octet-stream"))
                End If
            Next
        End If

        Dim MailClient As New SmtpClient() 'create new mail client

        MailClient.Host = _Server  'populate mail server
        ' The string port is converted implicitly to an Integer, so a non-numeric value throws
        ' here.
        MailClient.Port = _Port    'port to use
        MailClient.EnableSsl = _UseSSL
        MailClient.UseDefaultCredentials = False 'Do not use your windows credentials

        ' The sender address doubles as the login user name.
        MailClient.Credentials = New System.Net.NetworkCredential(_From, _Password) 'populate login credentials

        MailClient.Send(msg) 'send the message
        msg.Attachments.Dispose() 'Dispose attachments so they can be deleted
    End Sub

#End Region

    ''' <summary>
    ''' True whenever a debugger is attached, whatever the build configuration.
    ''' </summary>
    Public Function IsDebugMode() As Boolean
        Return System.Diagnostics.Debugger.IsAttached
    End Function

    ''' <summary>
    ''' Increments the filename if it already exists
    ''' </summary>
    ''' <remarks>Avoids exporting file with same name as existing file
    ''' Set _path parameter to enable easy reference to newly generated file within routine
    ''' </remarks>
    Public Sub IncrmentFileName(ByRef _path As String)
        Dim fi As New FileInfo(_path)
        ' _path is changed only when its folder exists and the file is already present; otherwise
        ' it stays as passed in.
        If fi.Directory.Exists Then
            Dim fiList = From fiTmp In fi.Directory.GetFiles Where fiTmp.Name = fi.Name
            If fiList.Count > 0 Then
                Dim increment As Integer = 2
                ' Tries "(2)", "(3)" and so on until a free name is found: with Plan.pdf and
                ' Plan(2).pdf present, _path becomes ...\Plan(3).pdf. The folder is re-listed on
                ' every pass.
                Do
                    Dim fiList1 = From fiTmp In fi.Directory.GetFiles Where fiTmp.Name = Path.GetFileNameWithoutExtension(fi.FullName) & "(" & increment & ")" & fi.Extension
                    If fiList1.Count < 1 Then
                        _path = fi.DirectoryName & "\" & Path.GetFileNameWithoutExtension(fi.FullName) & "(" & increment & ")" & fi.Extension
                        Exit Do
                    End If
                    increment += 1
                Loop
            End If
        End If
    End Sub

End Module
