' Manages a folder-based job queue in which each job is an XML dispatch note file whose location
' records its state: pending notes sit directly in the dispatch folder, and claimed ones sit under
' In-Process\<session>. Finished notes go to Complete and failed ones to Failed. A server finds
' its session folder with GetServerSessionDispatchDir, picks the oldest matching note with
' GetNextDispatchNote, and claims it with DispatchJob, which moves the file and for
' pipeline-sourced notes writes a job XML through CreateJobFile. It ends the job with CompleteJob
' or FailJob. GetDispatchNote is the single parser all readers share, and
' CreateMasterSetDispatchNote writes new notes in the format it accepts.
Imports System.IO
Imports GarbeRen.Common.Models
Imports System.Xml.Linq
Imports System.Collections.ObjectModel

Public Module DispatchTools

    ''' <summary>
    ''' Root element name every dispatch note must carry; GetDispatchNote rejects any other root,
    ''' and CreateMasterSetDispatchNote writes it.
    ''' </summary>
    Public DispatchNoteRootElemName As String = "GarbeRenDispatchNote"
    ''' <summary>
    ''' Dispatch note file names must contain this text or GetDispatchNote ignores them;
    ''' CreateMasterSetDispatchNote names its files DispatchNotePrefix &amp; JobId &amp; ".xml".
    ''' </summary>
    Public DispatchNotePrefix As String = "garberen.dispatch.note."

    ''' <summary>
    ''' Root element name of the job XML that CreateJobFile writes for pipeline-sourced notes.
    ''' </summary>
    Public JobRootElemName As String = "GarbeRenJob"
    ''' <summary>
    ''' Pipeline job files are named JobPrefix &amp; JobId &amp; ".xml", e.g. "garberen.job.42.xml"
    ''' for JobId "42".
    ''' </summary>
    Public JobPrefix As String = "garberen.job."

    ''' <summary>
    ''' Each running process gets its own folder under In-Process, named machine(process-id), e.g.
    ''' "HOST1(Worker-5120)" for process "Worker" with id 5120, so that two servers on one machine
    ''' never share a session folder. With create False the returned DirectoryInfo may point to a
    ''' folder that does not exist.
    ''' </summary>
    Public Function GetServerSessionDispatchDir(diDispatch As DirectoryInfo, Optional ByVal create As Boolean = False) As DirectoryInfo

        Dim SessionDirName As String = Environment.MachineName & "(" & Process.GetCurrentProcess().ProcessName & "-" & Process.GetCurrentProcess.Id & ")"
        Dim diServerSession As New DirectoryInfo(diDispatch.FullName & "\In-Process\" & SessionDirName)
        ' Only creates when asked; an existing folder is reused as is.
        If Not diServerSession.Exists And create = True Then
            diServerSession.Create()
        End If

        Return diServerSession

    End Function

    ''' <summary>
    ''' Returns the oldest note in the top-level dispatch folder that fits the server type, or
    ''' Nothing when none fits or listing the folder throws. Notes are parsed with full details, so
    ''' master set items are resolved here.
    ''' </summary>
    Public Function GetNextDispatchNote(_ServerType As ServerType, diDispatch As DirectoryInfo) As DispatchNote

        Try
            'get the oldest file
            Dim lst = diDispatch.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList
            For Each fi As FileInfo In lst

                'get Dispatch Note
                Dim _DispatchNote As DispatchNote = GetDispatchNote(fi)
                ' Locked, misnamed, malformed or unsupported files parse to Nothing and are passed
                ' over, so a note still being written is simply retried on a later call.
                If _DispatchNote Is Nothing Then Continue For
                'check for server type
                If (_ServerType = ServerType.AutoCAD AndAlso Not _DispatchNote.IsRevitJob) OrElse
                    (_ServerType = ServerType.Revit AndAlso _DispatchNote.IsRevitJob) Then
                    Return _DispatchNote
                End If

            Next

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Lists every readable note waiting directly in the dispatch folder, oldest first, for
    ''' display; details are skipped so no option set lookups occur.
    ''' </summary>
    Public Function GetPendingJobs(diDispatch As DirectoryInfo) As List(Of DispatchNote)

        Dim _List As New List(Of DispatchNote)

        ' Any exception, such as a missing folder, ends the scan and returns whatever was
        ' collected so far.
        Try
            'get the oldest file
            Dim lst = diDispatch.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList
            For Each fi As FileInfo In lst
                'get Dispatch Note
                Dim _DispatchNote As DispatchNote = GetDispatchNote(fi, False)
                If _DispatchNote Is Nothing Then Continue For
                _List.Add(_DispatchNote)
            Next

        Catch ex As Exception

        End Try

        Return _List

    End Function

    ''' <summary>
    ''' Gathers claimed notes from every session folder under In-Process, in folder order and then
    ''' oldest first within each folder.
    ''' </summary>
    Public Function GetInProcessJobs(diDispatch As DirectoryInfo) As List(Of DispatchNote)

        Dim diInProcess As New DirectoryInfo(diDispatch.FullName & "\In-Process")
        Dim _List As New List(Of DispatchNote)

        Try
            'loop thru the sessions
            For Each diServerSession As DirectoryInfo In diInProcess.GetDirectories

                'get the oldest file
                Dim lst = diServerSession.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList
                For Each fi As FileInfo In lst

                    ' Session folders also hold job files written by CreateJobFile, so only names
                    ' with the dispatch note text are parsed.
                    If Not fi.Name.Contains("garberen.dispatch.note") Then Continue For

                    'get Dispatch Note
                    Dim _DispatchNote As DispatchNote = GetDispatchNote(fi, False)
                    If _DispatchNote Is Nothing Then Continue For
                    _List.Add(_DispatchNote)
                Next

            Next

        Catch ex As Exception

        End Try

        Return _List

    End Function

    ''' <summary>
    ''' Lists notes moved to Complete by CompleteJob, oldest first; a missing Complete folder makes
    ''' GetFiles throw and yields an empty list.
    ''' </summary>
    Public Function GetCompleteJobs(diDispatch As DirectoryInfo) As List(Of DispatchNote)

        Dim diComplete As New DirectoryInfo(diDispatch.FullName & "\Complete")
        Dim _List As New List(Of DispatchNote)

        Try
            'get the oldest file
            Dim lst = diComplete.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList
            For Each fi As FileInfo In lst
                'get Dispatch Note
                Dim _DispatchNote As DispatchNote = GetDispatchNote(fi, False)
                If _DispatchNote Is Nothing Then Continue For
                _List.Add(_DispatchNote)
            Next

        Catch ex As Exception

        End Try

        Return _List

    End Function

    ''' <summary>
    ''' Lists notes moved to Failed by FailJob, oldest first; their FailureMessages hold the
    ''' messages FailJob appended.
    ''' </summary>
    Public Function GetFailedJobs(diDispatch As DirectoryInfo) As List(Of DispatchNote)

        Dim diFailed As New DirectoryInfo(diDispatch.FullName & "\Failed")
        Dim _List As New List(Of DispatchNote)

        Try
            'get the oldest file
            Dim lst = diFailed.GetFiles.OrderBy(Function(fi) fi.CreationTime).ToList
            For Each fi As FileInfo In lst
                'get Dispatch Note
                Dim _DispatchNote As DispatchNote = GetDispatchNote(fi, False)
                If _DispatchNote Is Nothing Then Continue For
                _List.Add(_DispatchNote)
            Next

        Catch ex As Exception

        End Try

        Return _List

    End Function

    ''' <summary>
    ''' Parses one note into a DispatchNote, returning Nothing on any rejection or exception.
    ''' Required are the root name, a non-empty JobId and the JobType and Source attributes. Lot
    ''' notes also need FileLocations, and master set notes need GarbeRenFile. GetDetails False
    ''' skips reading the SolveItems of master set notes.
    ''' </summary>
    Public Function GetDispatchNote(fiDispatchNote As FileInfo, Optional ByVal GetDetails As Boolean = True) As DispatchNote

        Try

            'check file is locked
            If Tools.IsFileLocked(fiDispatchNote.FullName) Then
                Return Nothing
            End If

            If Not fiDispatchNote.Name.Contains(DispatchNotePrefix) Then Return Nothing

            Using sReader As New StreamReader(fiDispatchNote.FullName)

                Dim line As String = sReader.ReadLine
                ' A cheap check before the full XML load: the first line must begin with the XML
                ' declaration, so files without one are rejected even when otherwise valid.
                If line Is Nothing OrElse line.Length < 5 OrElse line.Substring(0, 5) <> "<?xml" Then Return Nothing

            End Using

            'xml
            Dim doc As XDocument = XDocument.Load(fiDispatchNote.FullName)

            'root
            Dim root As XElement = doc.Root
            If root Is Nothing OrElse root.Name <> DispatchNoteRootElemName Then Return Nothing

            'JobId
            Dim JobId As String = ""
            Dim JobIdAttr As XAttribute = root.Attribute("JobId")
            If JobIdAttr Is Nothing Then Return Nothing
            JobId = JobIdAttr.Value
            If String.IsNullOrEmpty(JobId) Then Return Nothing

            'JobName
            Dim JobName As String = ""
            Dim JobNameAttr As XAttribute = root.Attribute("JobName")
            If JobNameAttr IsNot Nothing Then JobName = JobNameAttr.Value

            'JobNumber
            Dim JobNumber As String = ""
            Dim JobNumberAttr As XAttribute = root.Attribute("JobNumber")
            If JobNumberAttr IsNot Nothing Then JobNumber = JobNumberAttr.Value

            'JobType
            Dim _JobType As JobType = Nothing
            Dim JobTypeAttr As XAttribute = root.Attribute("JobType")
            If JobTypeAttr Is Nothing Then Return Nothing
            ' TryParse is case-sensitive; an unknown value leaves the enum at its zero value
            ' rather than rejecting the note, and the note is returned only if that value is Lot,
            ' MasterSet or PublishAcad.
            System.Enum.TryParse(JobTypeAttr.Value, _JobType)

            'Source
            Dim _JobSource As JobSource = Nothing
            Dim JobSourceAttr As XAttribute = root.Attribute("Source")
            If JobSourceAttr Is Nothing Then Return Nothing
            System.Enum.TryParse(JobSourceAttr.Value, _JobSource)

            Dim ExportFBX As Boolean = False
            Dim ExportIFC As Boolean = False
            Dim ExportXray As Boolean = False
            Dim MirrorPlan As Boolean = False
            Dim ExecuteRoutines As Boolean = False
            Dim ExportFBXAttr As XAttribute = root.Attribute("ExportFBX")
            ' CBool accepts "True"/"False" in any case, as XAttribute writes booleans; other text
            ' throws and the whole note parses to Nothing.
            If ExportFBXAttr IsNot Nothing Then ExportFBX = CBool(ExportFBXAttr.Value)
            Dim ExportIFCAttr As XAttribute = root.Attribute("ExportIFC")
            If ExportIFCAttr IsNot Nothing Then ExportIFC = CBool(ExportIFCAttr.Value)
            Dim ExportXrayAttr As XAttribute = root.Attribute("ExportXray")
            If ExportXrayAttr IsNot Nothing Then ExportXray = CBool(ExportXrayAttr.Value)
            Dim MirrorPlanAttr As XAttribute = root.Attribute("MirrorPlan")
            If MirrorPlanAttr IsNot Nothing Then MirrorPlan = CBool(MirrorPlanAttr.Value)
            Dim ExecuteRoutinesAttr As XAttribute = root.Attribute("ExecuteRoutines")
            If ExecuteRoutinesAttr IsNot Nothing Then ExecuteRoutines = CBool(ExecuteRoutinesAttr.Value)

            'email
            Dim NotifyEmailAddress As String = ""
            Dim NotifyEmailAddressAttr As XAttribute = root.Attribute("NotifyEmailAddress")
            If NotifyEmailAddressAttr IsNot Nothing Then NotifyEmailAddress = NotifyEmailAddressAttr.Value

            'created by
            Dim CreatedBy As String = ""
            Dim CreatedByAttr As XAttribute = root.Attribute("CreatedBy")
            If CreatedByAttr IsNot Nothing Then CreatedBy = CreatedByAttr.Value

            'num failed
            Dim numFailed As Integer = 0
            Dim FailedAttr As XAttribute = root.Attribute("Failed")
            ' A non-numeric Failed value throws, so the note parses to Nothing.
            If FailedAttr IsNot Nothing Then numFailed = CInt(FailedAttr.Value)

            'failed msgs
            Dim FailedMessages As New List(Of FailureMessage)
            Dim FailedMessagesElem As XElement = root.Element("FailedMessages")
            If FailedMessagesElem IsNot Nothing Then
                For Each elemFailedMessage As XElement In FailedMessagesElem.Elements
                    ' Every child element counts, whatever its name; FailJob writes them as
                    ' FailedMessage elements.
                    FailedMessages.Add(New FailureMessage("", elemFailedMessage.Value))
                Next
            End If

            Dim IsRevit As Boolean = False
            Dim IsRevitJobAttr As XAttribute = root.Attribute("IsRevit")
            If IsRevitJobAttr IsNot Nothing Then IsRevit = CBool(IsRevitJobAttr.Value)

            'file locations
            If _JobType = JobType.Lot Then

                ' Lot notes must say where the job lives; without FileLocations they are not
                ' dispatchable.
                Dim FileLocationsElem As XElement = root.Element("FileLocations")
                If FileLocationsElem Is Nothing Then Return Nothing

                Dim JobDir As DirectoryInfo = Nothing
                Dim JobFile As FileInfo = Nothing
                Dim JobOptionsFile As FileInfo = Nothing
                Dim JobDetailsFile As FileInfo = Nothing

                Dim elemJobFile As XElement = FileLocationsElem.Element("Job")
                If elemJobFile Is Nothing Then
                    ' This compares the raw attribute text, not the parsed enum: a GarbeRen note
                    ' must already name its job file, while a pipeline note may instead give an
                    ' options file from which the job file is built.
                    If JobSourceAttr.Value = JobSource.GarbeRen.ToString Then
                        Return Nothing
                    ElseIf JobSourceAttr.Value = JobSource.Pipeline.ToString Then
                        Dim elemJobOptionsFile As XElement = FileLocationsElem.Element("JobOptions")
                        If elemJobOptionsFile Is Nothing Then Return Nothing
                        JobOptionsFile = New FileInfo(elemJobOptionsFile.Value)
                        If Not JobOptionsFile.Exists Then Return Nothing
                        ' The JobInfo details file is optional, and it need not exist here;
                        ' CreateJobFile checks that before reading it.
                        Dim elemJobDetailsFile As XElement = FileLocationsElem.Element("JobInfo")
                        If elemJobDetailsFile IsNot Nothing Then JobDetailsFile = New FileInfo(elemJobDetailsFile.Value)
                        ' E.g. options at D:\Jobs\A\opts.txt and JobId "42" give
                        ' D:\Jobs\A\garberen.job.42.xml. That file need not exist yet;
                        ' CreateJobFile writes it on dispatch.
                        JobFile = New FileInfo(JobOptionsFile.Directory.FullName & "\" & JobPrefix & JobId & ".xml")
                    End If
                Else
                    JobFile = New FileInfo(elemJobFile.Value)
                    ' An explicit job path must point to an existing file. Pipeline notes reach
                    ' this branch after CreateJobFile has written a Job element.
                    If Not JobFile.Exists Then Return Nothing
                End If
                JobDir = JobFile.Directory

                Dim DispatchNote As New DispatchNote
                DispatchNote.JobId = JobId
                DispatchNote.JobName = JobName
                DispatchNote.JobNumber = JobNumber
                DispatchNote.JobType = _JobType
                DispatchNote.Source = _JobSource
                DispatchNote.IsRevitJob = IsRevit
                DispatchNote.DispatchNoteFile = fiDispatchNote
                DispatchNote.JobDirectory = JobDir
                DispatchNote.JobFile = JobFile
                DispatchNote.JobOptionsFile = JobOptionsFile
                DispatchNote.JobDetailsFile = JobDetailsFile
                DispatchNote.ExportFBX = ExportFBX
                DispatchNote.ExportIFC = ExportIFC
                DispatchNote.ExportXray = ExportXray
                DispatchNote.NotifyEmailAddress = NotifyEmailAddress
                DispatchNote.NumFailed = numFailed
                DispatchNote.FailureMessages = New ObservableCollection(Of FailureMessage)(FailedMessages)
                DispatchNote.CreatedBy = CreatedBy
                ' "g" is the culture's short date plus short time; the file's creation time stands
                ' in for when the job was queued.
                DispatchNote.DateCreated = fiDispatchNote.CreationTime.ToString("g")

                Return DispatchNote

            ElseIf _JobType = JobType.MasterSet Then

                Dim DispatchNote As New DispatchNote
                DispatchNote.JobId = JobId
                DispatchNote.JobName = JobName
                DispatchNote.JobType = _JobType
                DispatchNote.Source = _JobSource
                DispatchNote.IsRevitJob = IsRevit
                DispatchNote.DispatchNoteFile = fiDispatchNote
                DispatchNote.ExportFBX = ExportFBX
                DispatchNote.ExportIFC = ExportIFC
                DispatchNote.ExportXray = ExportXray
                DispatchNote.MirrorPlan = MirrorPlan
                DispatchNote.ExecuteRoutines = ExecuteRoutines
                DispatchNote.NotifyEmailAddress = NotifyEmailAddress
                DispatchNote.NumFailed = numFailed
                DispatchNote.FailureMessages = New ObservableCollection(Of FailureMessage)(FailedMessages)

                'GarbeRen File
                Dim GarbeRenFileAttr As XAttribute = root.Attribute("GarbeRenFile")
                ' The GarbeRen file path is required even when no details are read, because solve
                ' items are looked up in it.
                If GarbeRenFileAttr Is Nothing Then Return Nothing
                DispatchNote.GarbeRenFile = New FileInfo(GarbeRenFileAttr.Value)

                If IsRevit = False Then
                    ' Non-Revit master sets always get a collection, empty when GetDetails is
                    ' False; Revit master sets keep whatever SolveItems the DispatchNote starts
                    ' with.
                    DispatchNote.SolveItems = New ObservableCollection(Of SolveItem)
                    Dim fiProjectInfo As FileInfo = Nothing
                    If GetDetails = True Then

                        'sets
                        Dim elemSolveItems As XElement = root.Element("SolveItems")
                        ' With details requested, a master set without SolveItems is rejected, but
                        ' an empty SolveItems element is accepted and gives zero items.
                        If elemSolveItems Is Nothing Then Return Nothing
                        For Each elemSolveItem As XElement In elemSolveItems.Elements

                            'optset
                            Dim SetCodeAttr As XAttribute = elemSolveItem.Attribute("OptionSet")
                            ' Items missing OptionSet or ProjectFile are dropped, not the whole
                            ' note; the option set lookup runs before ProjectFile is checked.
                            If SetCodeAttr Is Nothing Then Continue For
                            ' Each item does its own lookup in the GarbeRen file.
                            Dim _OptSet As OptSet = GarbeRenXml.GetOptSet(DispatchNote.GarbeRenFile.FullName, New OptSet(SetCodeAttr.Value, ""), True)

                            Dim ProjectFile As New FileModel
                            Dim ProjectFileAttr As XAttribute = elemSolveItem.Attribute("ProjectFile")
                            If ProjectFileAttr Is Nothing Then Continue For
                            ProjectFile.FilePath = ProjectFileAttr.Value

                            DispatchNote.SolveItems.Add(New SolveItem(_OptSet, ProjectFile, Nothing, Nothing))

                        Next

                    End If
                End If

                DispatchNote.CreatedBy = CreatedBy
                DispatchNote.DateCreated = fiDispatchNote.CreationTime.ToString("g")

                Return DispatchNote

            ElseIf _JobType = JobType.PublishAcad Then

                Dim DispatchNote As New DispatchNote
                DispatchNote.JobId = JobId
                DispatchNote.JobName = JobName
                DispatchNote.JobType = _JobType
                DispatchNote.Source = _JobSource
                DispatchNote.DispatchNoteFile = fiDispatchNote
                DispatchNote.NotifyEmailAddress = NotifyEmailAddress
                DispatchNote.NumFailed = numFailed
                DispatchNote.FailureMessages = New ObservableCollection(Of FailureMessage)(FailedMessages)

                DispatchNote.CreatedBy = CreatedBy
                DispatchNote.DateCreated = fiDispatchNote.CreationTime.ToString("g")

                Return DispatchNote
            End If


        Catch ex As Exception

        End Try

        ' Reached when an exception was swallowed or when JobType is none of the three handled
        ' kinds.
        Return Nothing

    End Function

    ''' <summary>
    ''' create Job file and update Dispatch Note file
    ''' </summary>
    ''' <param name="dn"></param>
    Public Sub CreateJobFile(dn As DispatchNote)

        ' Only pipeline-sourced notes get a job file; for every other source this does nothing.
        ' The caller must have set JobFile, which GetDispatchNote derives beside the options file.
        If dn.Source = JobSource.Pipeline Then

            If dn.JobOptionsFile Is Nothing OrElse Not dn.JobOptionsFile.Exists Then Exit Sub

            'check if the file already exists
            If dn.JobFile.Exists Then dn.JobFile.Delete()

            'create new xml
            Dim doc As New XDocument(New XDeclaration("1.0", Nothing, Nothing))

            'root
            Dim root As New XElement(JobRootElemName)
            root.Add(New XAttribute("JobId", dn.JobId))
            root.Add(New XAttribute("JobName", dn.JobName))
            root.Add(New XAttribute("JobNumber", dn.JobNumber))
            root.Add(New XAttribute("JobType", dn.JobType.ToString))
            root.Add(New XAttribute("ExportFBX", dn.ExportFBX))
            root.Add(New XAttribute("ExportIFC", dn.ExportIFC))
            root.Add(New XAttribute("ExportXray", dn.ExportXray))
            ' Starts False and is switched on below when an options line reads "mirror".
            root.Add(New XAttribute("MirrorPlan", False))

            'options
            Dim elemOpts As New XElement("Options")
            For Each opt As String In IO.File.ReadAllLines(dn.JobOptionsFile.FullName)
                elemOpts.Add(New XElement("Option", opt))
                ' Matching ignores case and surrounding spaces, so " Mirror " also sets
                ' MirrorPlan; every line is still copied as an Option element.
                If opt.ToLower.Trim = "mirror" Then
                    root.Attribute("MirrorPlan").SetValue(True)
                End If
            Next
            root.Add(elemOpts)

            'project details
            Dim elemProjectDetails As New XElement("ProjectDetails")
            If dn.JobDetailsFile IsNot Nothing AndAlso dn.JobDetailsFile.Exists Then
                For Each detail As String In IO.File.ReadAllLines(dn.JobDetailsFile.FullName)
                    Dim elemDetail As New XElement("Detail")
                    elemDetail.Add(New XAttribute("Category", "Job Details"))
                    ' Each details line is split at "=": "Lot=12" gives Name "Lot" and Value "12";
                    ' for "a=b=c" the Value is "b", and text after the second "=" is dropped.
                    elemDetail.Add(New XAttribute("Name", detail.Split("="c)(0)))
                    Try
                        ' A line with no "=" has no second piece, so the index throws and the
                        ' Detail is kept with a Name and no Value.
                        elemDetail.Add(New XAttribute("Value", detail.Split("="c)(1)))
                    Catch ex As Exception
                    End Try
                    elemProjectDetails.Add(elemDetail)
                Next
            End If
            root.Add(elemProjectDetails)

            'save job file
            doc.Add(root)
            doc.Save(dn.JobFile.FullName)

            'update dispatch note file
            'wait for file
            Dim i As Integer = 0
            ' Spins without delay until the note file is no longer reported locked, since it is
            ' loaded and rewritten below.
            Do While Tools.IsFileLocked(dn.DispatchNoteFile.FullName)
                i += 1
            Loop

            Dim dnDoc As XDocument = XDocument.Load(dn.DispatchNoteFile.FullName)
            Dim dnRoot As XElement = dnDoc.Root
            If dnRoot Is Nothing Then Exit Sub

            Dim elemFileLocations As XElement = dnRoot.Element("FileLocations")
            If elemFileLocations Is Nothing Then
                elemFileLocations = New XElement("FileLocations")
                dnRoot.Add(elemFileLocations)
            End If
            Dim elemJobFile As XElement = elemFileLocations.Element("Job")
            If elemJobFile Is Nothing Then
                ' Recording the job path in the note makes later parses take the explicit Job
                ' branch, which requires that file to exist; it does now, having just been saved.
                elemFileLocations.Add(New XElement("Job", dn.JobFile.FullName))
            Else
                elemJobFile.Value = dn.JobFile.FullName
            End If

            dnDoc.Save(dn.DispatchNoteFile.FullName)

        End If

    End Sub

    ''' <summary>
    ''' Claims a note by moving it into the session folder, returning True on success. File.Move
    ''' throws if a same-named file is already there, which returns False and leaves the note in the
    ''' queue.
    ''' </summary>
    Public Function DispatchJob(dn As DispatchNote, diSession As DirectoryInfo) As Boolean


        Try
            'move the DN file to the session folder
            Dim fiMove As New FileInfo(diSession.FullName & "\" & dn.DispatchNoteFile.Name)
            File.Move(dn.DispatchNoteFile.FullName, fiMove.FullName)

            If fiMove.Exists Then
                ' The note must point at its new location before CreateJobFile runs, because that
                ' method rewrites the note file.
                dn.DispatchNoteFile = fiMove

                'create the Job File if AutoCAD pipeline
                If dn.Source = JobSource.Pipeline Then
                    ' An exception here also returns False, though the note has already been moved
                    ' into the session folder.
                    CreateJobFile(dn)
                End If

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Moves a finished note into Complete, creating the folder if needed and replacing any older
    ''' note with the same name; exceptions are not caught here.
    ''' </summary>
    Public Sub CompleteJob(dn As DispatchNote, diDispatch As DirectoryInfo)

        If Not dn.DispatchNoteFile.Exists Then Exit Sub

        'create complete folder
        Dim diComplete As New DirectoryInfo(diDispatch.FullName & "\Complete")
        If Not diComplete.Exists Then diComplete.Create()

        'destination file
        Dim _destfile As String = ""
        _destfile = diComplete.FullName & "\" & dn.DispatchNoteFile.Name
        If IO.File.Exists(_destfile) Then IO.File.Delete(_destfile)
        'move the DN file to the complete folder
        File.Move(dn.DispatchNoteFile.FullName, _destfile)

    End Sub
    ''' <summary>
    ''' Records msg in the note and moves it into Failed; the message is appended as a FailedMessage
    ''' element, which GetDispatchNote later reads back into FailureMessages.
    ''' </summary>
    Public Sub FailJob(dn As DispatchNote, diDispatch As DirectoryInfo, Optional ByVal msg As String = "")

        'create failed folder
        Dim diFailed As New DirectoryInfo(diDispatch.FullName & "\Failed")
        If Not diFailed.Exists Then diFailed.Create()

        'update dispatch note file
        Dim dnDoc As XDocument = XDocument.Load(dn.DispatchNoteFile.FullName)
        Dim dnRoot As XElement = dnDoc.Root
        If dnRoot IsNot Nothing Then

            Dim elemFailedMessages As XElement = dnRoot.Element("FailedMessages")
            If elemFailedMessages Is Nothing Then
                elemFailedMessages = New XElement("FailedMessages")
                dnRoot.Add(elemFailedMessages)
            End If

            Dim elemFailedMessage As New XElement("FailedMessage", msg)
            elemFailedMessages.Add(elemFailedMessage)
            ' The note is saved in place first, so the message travels with the file when it
            ' moves.
            dnDoc.Save(dn.DispatchNoteFile.FullName)

        End If

        ' Move errors are swallowed; the note then stays where it was, with the message already
        ' saved into it.
        Try
            'destination file
            Dim _destfile As String = diFailed.FullName & "\" & dn.DispatchNoteFile.Name
            If IO.File.Exists(_destfile) Then IO.File.Delete(_destfile)
            'move the DN file to the failed folder
            File.Move(dn.DispatchNoteFile.FullName, _destfile)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Queues one master set job that applies option set ost to every file in files. The note omits
    ''' IsRevit, so it parses as a non-Revit job, and omits FileLocations, which only Lot notes
    ''' need.
    ''' </summary>
    Public Sub CreateMasterSetDispatchNote(GarbeRenFile As String, DispatchQueue As String, ost As OptSet, files As List(Of FileModel))

        'create dispatch dir
        Dim diDispatchQueue As New DirectoryInfo(DispatchQueue)
        If Not diDispatchQueue.Exists Then diDispatchQueue.Create()
        'make a random jobname
        Dim JobId As String = Guid.NewGuid.ToString

        Dim doc As New XDocument(New XDeclaration("1.0", Nothing, Nothing))

        'root
        Dim elemRoot As New XElement(DispatchNoteRootElemName)
        ' Must parse as JobSource.GarbeRen when read back.
        elemRoot.Add(New XAttribute("Source", "GarbeRen"))
        elemRoot.Add(New XAttribute("JobId", JobId))
        ' The option set code doubles as the job name shown in the queue lists.
        elemRoot.Add(New XAttribute("JobName", ost.Code))
        elemRoot.Add(New XAttribute("JobType", JobType.MasterSet.ToString))
        elemRoot.Add(New XAttribute("GarbeRenFile", GarbeRenFile))

        'sets
        Dim elemSolveItems As New XElement("SolveItems")
        ' Every solve item carries the same set code; an empty files list writes an empty
        ' SolveItems element, which parses to zero items.
        For Each file As FileModel In files


            Dim elemSolveItem As New XElement("SolveItem")
            elemSolveItem.Add(New XAttribute("OptionSet", ost.Code))
            elemSolveItem.Add(New XAttribute("ProjectFile", file.FilePath))
            elemSolveItems.Add(elemSolveItem)

        Next
        elemRoot.Add(elemSolveItems)

        doc.Add(elemRoot)

        ' The file name contains DispatchNotePrefix, and the declaration passes the "<?xml"
        ' first-line check, so GetDispatchNote accepts the note.
        doc.Save(DispatchQueue & "\" & DispatchNotePrefix & JobId & ".xml")

    End Sub

End Module
