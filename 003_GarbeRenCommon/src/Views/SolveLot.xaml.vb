' A WPF window collects the settings for a lot job, copies the folder that holds a chosen
' garberen.xml into a new job folder, and writes a job XML file into that folder. All input lives
' in dependency properties, and the window is its own DataContext, so the XAML binds straight to
' them. Choosing a garberen.xml reloads the option groups through GarbeRenXml; for non-Revit
' projects it also reads project details from an .apj file beside it. The submit command's
' CanExecute checks the inputs and reports the first problem in ErrorMessage. Execute picks a free
' job folder name, copies (retrying or cleaning up on errors), saves the job file, sets
' DialogResult and closes.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Forms = System.Windows.Forms
Imports System.Xml.Linq

Namespace Views

    ' View - "SolveLot" window
    '   Collects the job settings and submits the lot job.
    Public Class SolveLot

        ' Variables
        Public fiJob As FileInfo
        ''' <summary>
        ''' JobId stays empty until a submit starts and then holds a fresh GUID string, which names
        ''' the job file and fills its JobId attribute; fiJob above is set to that file's path once
        ''' it is built.
        ''' </summary>
        Public JobId As String = ""


        ' =======================================================================================
        ' Dependency Properties (dp)
        ' =======================================================================================
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(SolveLot))

        Public Shared ReadOnly IsDispatchProperty As DependencyProperty = DependencyProperty.Register("IsDispatch", GetType(Boolean), GetType(SolveLot))

        ''' <summary>
        ''' GarbeRenFile is the full path of the chosen garberen.xml; its directory is the source
        ''' folder that gets copied, and it must be set before the submit command is enabled.
        ''' </summary>
        Public Shared ReadOnly GarbeRenFileProperty As DependencyProperty = DependencyProperty.Register("GarbeRenFile", GetType(String), GetType(SolveLot))

        Public Shared ReadOnly JobNameProperty As DependencyProperty = DependencyProperty.Register("JobName", GetType(String), GetType(SolveLot))

        Public Shared ReadOnly JobNumberProperty As DependencyProperty = DependencyProperty.Register("JobNumber", GetType(String), GetType(SolveLot))

        Public Shared ReadOnly JobLocationProperty As DependencyProperty = DependencyProperty.Register("JobLocation", GetType(String), GetType(SolveLot))

        Public Shared ReadOnly OutputNameProperty As DependencyProperty = DependencyProperty.Register("OutputName", GetType(String), GetType(SolveLot))

        ''' <summary>
        ''' When UseJobNameForOutput is True, OutputName is cleared and not validated, so the job
        ''' file's Output/Name element is written empty.
        ''' </summary>
        Public Shared ReadOnly UseJobNameForOutputProperty As DependencyProperty = DependencyProperty.Register("UseJobNameForOutput", GetType(Boolean), GetType(SolveLot))
        Public Shared ReadOnly OutputLocationProperty As DependencyProperty = DependencyProperty.Register("OutputLocation", GetType(String), GetType(SolveLot))
        Public Shared ReadOnly OutputJobSubfolderProperty As DependencyProperty = DependencyProperty.Register("OutputJobSubfolder", GetType(String), GetType(SolveLot))

        ''' <summary>
        ''' When UseJobFolderForOutput is True, the typed OutputLocation is ignored by validation
        ''' and replaced at submit by the new job folder, plus OutputJobSubfolder if
        ''' AddJobSubfolderForOutput is also True.
        ''' </summary>
        Public Shared ReadOnly UseJobFolderForOutputProperty As DependencyProperty = DependencyProperty.Register("UseJobFolderForOutput", GetType(Boolean), GetType(SolveLot))

        Public Shared ReadOnly AddJobSubfolderForOutputProperty As DependencyProperty = DependencyProperty.Register("AddJobSubfolderForOutput", GetType(Boolean), GetType(SolveLot))

        Public Shared ReadOnly OutputDWFProperty As DependencyProperty = DependencyProperty.Register("OutputDWF", GetType(Boolean), GetType(SolveLot))

        Public Shared ReadOnly OutputDWFxProperty As DependencyProperty = DependencyProperty.Register("OutputDWFx", GetType(Boolean), GetType(SolveLot))

        Public Shared ReadOnly OutputPDFProperty As DependencyProperty = DependencyProperty.Register("OutputPDF", GetType(Boolean), GetType(SolveLot))

        ''' <summary>
        ''' NotifyEmailAddress is optional: CanExecute checks its format only when it is non-empty.
        ''' </summary>
        Public Shared NotifyEmailAddressProperty As DependencyProperty = DependencyProperty.Register("NotifyEmailAddress", GetType(String), GetType(SolveLot))

        Public Shared ReadOnly ProjectDetailsProperty As DependencyProperty = DependencyProperty.Register("ProjectDetails", GetType(Collections.ObjectModel.ObservableCollection(Of Models.ProjectDetailsCategory)), GetType(SolveLot))

        ''' <summary>
        ''' OptGroups stays Nothing until a garberen.xml is loaded, and each reload replaces it; the
        ''' codes of the selected options in it become the job file's Option elements.
        ''' </summary>
        Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(System.Collections.ObjectModel.ObservableCollection(Of Models.OptGroup)), GetType(SolveLot))

        ''' <summary>
        ''' IsRevitProject is fixed by the constructor argument and decides two things: whether
        ''' project details are read from an .apj file, and whether the Export attributes appear in
        ''' the job file.
        ''' </summary>
        Public Shared ReadOnly IsRevitProjectProperty As DependencyProperty = DependencyProperty.Register("IsRevitProject", GetType(Boolean), GetType(SolveLot))

        Public Shared ReadOnly ExportFBXProperty As DependencyProperty = DependencyProperty.Register("ExportFBX", GetType(Boolean), GetType(SolveLot))
        Public Shared ReadOnly ExportIFCProperty As DependencyProperty = DependencyProperty.Register("ExportIFC", GetType(Boolean), GetType(SolveLot))
        Public Shared ReadOnly ExportXrayProperty As DependencyProperty = DependencyProperty.Register("ExportXray", GetType(Boolean), GetType(SolveLot))
        ''' <summary>
        ''' Mirror goes to the option evaluation on every check change and is written to the job
        ''' file as the MirrorPlan attribute.
        ''' </summary>
        Public Shared ReadOnly MirrorProperty As DependencyProperty = DependencyProperty.Register("Mirror", GetType(Boolean), GetType(SolveLot))


        ' =======================================================================================
        ' Bindable Properties
        ' =======================================================================================
        Public Property ErrorMessage As String
            Get
                ' These wrappers only forward to GetValue and SetValue, and GetValue's Object
                ' result is converted implicitly to the property type. WPF bindings set the
                ' dependency property directly, so logic added to a setter would not run on user
                ' input.
                Return GetValue(ErrorMessageProperty)

            End Get
            Set(value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property

        Public Property IsDispatch As Boolean
            Get
                Return GetValue(IsDispatchProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsDispatchProperty, value)
            End Set
        End Property

        Public Property GarbeRenFile As String
            Get
                Return GetValue(GarbeRenFileProperty)
            End Get
            Set(value As String)
                SetValue(GarbeRenFileProperty, value)
            End Set
        End Property

        Public Property JobName As String
            Get
                Return GetValue(JobNameProperty)
            End Get
            Set(value As String)
                SetValue(JobNameProperty, value)
            End Set
        End Property

        Public Property JobNumber As String
            Get
                Return GetValue(JobNumberProperty)
            End Get
            Set(value As String)
                SetValue(JobNumberProperty, value)
            End Set
        End Property

        Public Property JobLocation As String
            Get
                Return GetValue(JobLocationProperty)
            End Get
            Set(value As String)
                SetValue(JobLocationProperty, value)
            End Set
        End Property

        Public Property OutputName As String
            Get
                Return GetValue(OutputNameProperty)
            End Get
            Set(value As String)
                SetValue(OutputNameProperty, value)
            End Set
        End Property

        Public Property UseJobNameForOutput As Boolean
            Get
                Return GetValue(UseJobNameForOutputProperty)
            End Get
            Set(value As Boolean)
                SetValue(UseJobNameForOutputProperty, value)
            End Set
        End Property

        Public Property OutputLocation As String
            Get
                Return GetValue(OutputLocationProperty)
            End Get
            Set(value As String)
                SetValue(OutputLocationProperty, value)
            End Set
        End Property

        Public Property OutputJobSubfolder As String
            Get
                Return GetValue(OutputJobSubfolderProperty)
            End Get
            Set(value As String)
                SetValue(OutputJobSubfolderProperty, value)
            End Set
        End Property


        Public Property UseJobFolderForOutput As Boolean
            Get
                Return GetValue(UseJobFolderForOutputProperty)
            End Get
            Set(value As Boolean)
                SetValue(UseJobFolderForOutputProperty, value)
            End Set
        End Property

        Public Property AddJobSubfolderForOutput As Boolean
            Get
                Return GetValue(AddJobSubfolderForOutputProperty)
            End Get
            Set(value As Boolean)
                SetValue(AddJobSubfolderForOutputProperty, value)
            End Set
        End Property

        Public Property OutputDWF As Boolean
            Get
                Return GetValue(OutputDWFProperty)
            End Get
            Set(value As Boolean)
                SetValue(OutputDWFProperty, value)
            End Set
        End Property

        Public Property OutputDWFx As Boolean
            Get
                Return GetValue(OutputDWFxProperty)
            End Get
            Set(value As Boolean)
                SetValue(OutputDWFxProperty, value)
            End Set
        End Property

        Public Property OutputPDF As Boolean
            Get
                Return GetValue(OutputPDFProperty)
            End Get
            Set(value As Boolean)
                SetValue(OutputPDFProperty, value)
            End Set
        End Property

        Public Property NotifyEmailAddress As String
            Get
                Return GetValue(NotifyEmailAddressProperty)
            End Get
            Set(value As String)
                SetValue(NotifyEmailAddressProperty, value)
            End Set
        End Property

        Public Property ProjectDetails As Collections.ObjectModel.ObservableCollection(Of Models.ProjectDetailsCategory)
            Get
                Return GetValue(ProjectDetailsProperty)
            End Get
            Set(value As Collections.ObjectModel.ObservableCollection(Of Models.ProjectDetailsCategory))
                SetValue(ProjectDetailsProperty, value)
            End Set
        End Property


        Public Property OptGroups As System.Collections.ObjectModel.ObservableCollection(Of Models.OptGroup)
            Get
                Return GetValue(OptGroupsProperty)
            End Get
            Set(value As System.Collections.ObjectModel.ObservableCollection(Of Models.OptGroup))
                SetValue(OptGroupsProperty, value)
            End Set
        End Property

        Public Property IsRevitProject As Boolean
            Get
                Return GetValue(IsRevitProjectProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsRevitProjectProperty, value)
            End Set
        End Property

        Public Property ExportFBX As Boolean
            Get
                Return GetValue(ExportFBXProperty)
            End Get
            Set(value As Boolean)
                SetValue(ExportFBXProperty, value)
            End Set
        End Property

        Public Property ExportIFC As Boolean
            Get
                Return GetValue(ExportIFCProperty)
            End Get
            Set(value As Boolean)
                SetValue(ExportIFCProperty, value)
            End Set
        End Property

        Public Property ExportXray As Boolean
            Get
                Return GetValue(ExportXrayProperty)
            End Get
            Set(value As Boolean)
                SetValue(ExportXrayProperty, value)
            End Set
        End Property

        Public Property Mirror As Boolean
            Get
                Return GetValue(MirrorProperty)
            End Get
            Set(value As Boolean)
                SetValue(MirrorProperty, value)
            End Set
        End Property


        ' BROWSE
        Private Sub GarbeRenFile_Click(sender As Object, e As RoutedEventArgs)
            Dim fs As New Forms.OpenFileDialog
            ' Only files named exactly garberen.xml are listed.
            fs.Filter = "garberen.xml files (garberen.xml)|garberen.xml"
            ' On Cancel, both the current file and the loaded options stay unchanged.
            If fs.ShowDialog = Forms.DialogResult.OK Then
                GarbeRenFile = fs.FileName
                ReloadGarbeRenFile()
            End If
        End Sub
        ''' <summary>
        ''' ReloadGarbeRenFile rebuilds the sidebar from GarbeRenFile: option groups come from
        ''' GarbeRenXml and are evaluated once. ProjectDetails is reset to an empty collection, so
        ''' for Revit projects, or when no readable .apj exists, the job file later gets an empty
        ''' ProjectDetails element.
        ''' </summary>
        Sub ReloadGarbeRenFile()
            ' SIDEBAR CONTROLS
            OptGroups = GarbeRenXml.GetOptGroups(GarbeRenFile, Nothing, Nothing, True)
            ' The fresh groups are evaluated once with Nothing as sender, since no option was
            ' clicked.
            tvOptions_Checked(Nothing, Nothing)
            ' Project Details
            ProjectDetails = New ObjectModel.ObservableCollection(Of Models.ProjectDetailsCategory)
            If Not IsRevitProject Then
                'Find .apj file
                Dim fiInstance As New FileInfo(GarbeRenFile)
                Dim fiApj As FileInfo = Nothing
                Try
                    ' Indexing into an empty GetFiles result throws; the empty catch turns "no
                    ' .apj file" into fiApj staying Nothing. If several .apj files exist, the
                    ' first one GetFiles returns is used.
                    fiApj = fiInstance.Directory.GetFiles("*.apj")(0)
                Catch ex As Exception
                End Try

                If IsNothing(fiApj) = False Then
                    Try
                        ' The .apj must have a Project root whose Details children carry a Name.
                        ' Each child of a Details element needs Name and Value attributes. A
                        ' missing root or attribute raises a null reference, which the catch below
                        ' shows as an error.
                        Dim doc As XDocument = XDocument.Load(fiApj.FullName)
                        ' Categories are sorted by their Name attribute. A Details element without
                        ' Name throws here; the catch below reports it and stops loading details.
                        For Each xeInfo In doc.Element("Project").Elements("Details").OrderBy(Function(xelem) xelem.Attribute("Name").Value)
                            Dim pdc As New Models.ProjectDetailsCategory(xeInfo.Attribute("Name").Value)
                            For Each xeEntry In xeInfo.Elements
                                pdc.Entries.Add(New Models.ProjectDetailsEntry(xeEntry.Attribute("Name").Value, xeEntry.Attribute("Value").Value))
                            Next
                            ' A category is added only after all its entries are read, so a
                            ' failure leaves any categories added earlier in ProjectDetails and
                            ' drops the rest.
                            ProjectDetails.Add(pdc)
                        Next
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If
            End If
        End Sub
        Private Sub JobLocation_Click(sender As Object, e As RoutedEventArgs)
            Dim fd As New Forms.FolderBrowserDialog
            ' The folder dialog opens at the current value; Cancel leaves the value as it was.
            fd.SelectedPath = JobLocation
            If fd.ShowDialog = Forms.DialogResult.OK Then
                JobLocation = fd.SelectedPath
            End If
        End Sub
        Private Sub OutputLocation_Click(sender As Object, e As RoutedEventArgs)
            Dim fd As New Forms.FolderBrowserDialog
            fd.SelectedPath = OutputLocation
            If fd.ShowDialog = Forms.DialogResult.OK Then
                OutputLocation = fd.SelectedPath
            End If
        End Sub
        ' OUTPUT FOLDER
        Private Sub UseJobFolderForOutput_Click(sender As Object, e As RoutedEventArgs)
            ' Turning the override on clears any typed location, since submit replaces it anyway.
            ' Turning it off clears the subfolder flag, which only has meaning under the override.
            If UseJobFolderForOutput Then
                OutputLocation = ""
            Else
                AddJobSubfolderForOutput = False
            End If
        End Sub
        Private Sub UseJobNameForOutput_Click(sender As Object, e As RoutedEventArgs)
            If UseJobNameForOutput Then
                OutputName = ""
            End If
        End Sub
        ' OUTPUT FORMAT
        Private Sub OutputFormat_Click(sender As Object, e As RoutedEventArgs)
        End Sub

        ' Re-evaluates the option selections when an option is checked or unchecked
        Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
            ' EvalSelections.EvalOptions gets the clicked control (or Nothing on reload), the
            ' loaded groups and the Mirror flag.
            EvalSelections.EvalOptions(sender, OptGroups, Mirror)
        End Sub


        ' =======================================================================================
        '  C O M M A N D S
        ' =======================================================================================
        Public ReadOnly Property SubmitCommand As Input.ICommand
            Get
                ' A new RelayCommand wrapping the same two methods is built each time the property
                ' is read.
                Return New Helpers.RelayCommand(AddressOf SubmitCommand_Execute, AddressOf SubmitCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Besides returning the answer, CanExecute writes the first failing rule's text to
        ''' ErrorMessage, in the order the checks appear, so the user sees one problem at a time.
        ''' </summary>
        Private Function SubmitCommand_CanExecute(obj As Object) As Boolean


            ' Required:
            '   GarbeRen File
            '   Job Name
            '   Job Location
            '   Output
            If GarbeRenFile Is Nothing OrElse String.IsNullOrEmpty(GarbeRenFile) Then
                ErrorMessage = "Please select source garberen.xml"
                Return False
            ElseIf String.IsNullOrEmpty(JobName) Then
                ErrorMessage = "Please specify Job Name."
                Return False
            ElseIf Not Tools.IsValidName(JobName, False) Then
                ErrorMessage = "Invalid Job Name"
                Return False
            ElseIf Not IO.Directory.Exists(JobLocation) Then
                ErrorMessage = "Job Location does not exist."
                Return False
            ElseIf Not UseJobNameForOutput AndAlso Not Tools.IsValidName(OutputName, False) Then
                ErrorMessage = "Invalid Output Name"
                Return False
            ElseIf Not UseJobFolderForOutput AndAlso Not IO.Directory.Exists(OutputLocation) Then
                ErrorMessage = "Output Location does not exist."
                Return False
            ElseIf Not String.IsNullOrEmpty(NotifyEmailAddress) AndAlso Not Tools.ValidateEmailAddress(NotifyEmailAddress) Then
                ErrorMessage = "Invalid email format."
                Return False
            End If


            Return True
        End Function

        ' SUBMIT
        Private Sub SubmitCommand_Execute(obj As Object)
            ' The id is made before the DoCopyFolder label, so copy retries keep the same JobId.
            JobId = Guid.NewGuid.ToString
            Using New WaitCursor
                ' -----------------------
                ' DOES THIS JOB EXIST
                Dim fiSource As New FileInfo(GarbeRenFile)
                Dim diSource As DirectoryInfo = fiSource.Directory
                Dim diTarget As New DirectoryInfo(JobLocation)

                ' default the job name to the source folder name
                If String.IsNullOrEmpty(JobName) Then
                    ' If JobName is empty it falls back to the source folder's name; CanExecute
                    ' normally rejects an empty name before this point.
                    JobName = diSource.Name
                End If
                ' The name is trimmed after validation; the trimmed form names the folder and goes
                ' into the job file.
                JobName = Trim(JobName)
                Try
                    'Does a job with this name already exist?
                    Dim sameNameDirs = From di As DirectoryInfo In diTarget.GetDirectories
                                       Where String.Equals(di.Name, JobName, StringComparison.OrdinalIgnoreCase)
                    ' Names are compared case-insensitively. For example, JobName "Lot12" with
                    ' "lot12" and "Lot12(2)" already present tries suffix 2 (taken), then 3, and
                    ' becomes "Lot12(3)"; the directory list is re-read on each try.
                    If sameNameDirs.Count > 0 Then
                        ' We have a duplicate job name, get a legit one and show the user.
                        Dim cnt As Integer = 2
                        Do
                            Dim sameSuffixedDirs = From di2 As DirectoryInfo In diTarget.GetDirectories()
                                                   Where String.Equals(di2.Name, JobName & "(" & cnt & ")", StringComparison.OrdinalIgnoreCase)
                            If sameSuffixedDirs.Count < 1 Then
                                ' Found a good name
                                JobName = JobName & "(" & cnt & ")"
                                Exit Do
                            End If
                            cnt += 1
                        Loop
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                    ' If the target folder cannot be listed, the error is shown and the window
                    ' stays open with no DialogResult set, so the user can fix JobLocation and
                    ' submit again.
                    Return
                End Try

                ' -----------------------
                ' COPY JOB FOLDER
                Dim errors As List(Of Models.FailureMessage)
DoCopyFolder:
                errors = New List(Of Models.FailureMessage)
                ' The copy targets JobLocation\JobName, skipping the folders GarbeRenXml lists for
                ' lots; errors is a fresh list on each attempt, so a retry reports only its own
                ' failures.
                Tools.CopyJobFolder(diSource.FullName, diTarget.FullName & "\" & JobName, GarbeRenXml.GetLotExcludeFolders(GarbeRenFile), errors)
                Dim ContinuePress As Boolean = True
                If errors.Count > 0 Then
                    ' show error dialog
                    Dim winErrors As New CopyJobFolderErrors(diSource, diTarget, errors)
                    ' True from the error dialog means retry. Either way, the partial copy is
                    ' deleted first, so a retry starts from an empty target.
                    ContinuePress = winErrors.ShowDialog.Value
                    ' get rid of whatever was copied
                    Try
                        If IO.Directory.Exists(diTarget.FullName & "\" & JobName) Then IO.Directory.Delete(diTarget.FullName & "\" & JobName, True)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                        ' If cleanup fails, the result is False and the code jumps straight to
                        ' closing, skipping both the retry and the cancel message.
                        DialogResult = False
                        GoTo CloseWindow
                    End Try
                    ' determine whether to retry
                    If ContinuePress = True Then
                        GoTo DoCopyFolder
                    Else
                        MessageBox.Show("Job folder has been deleted and job canceled.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information)
                        ' Setting DialogResult closes a window shown with ShowDialog; it requires
                        ' that the window was opened that way.
                        DialogResult = False
                    End If
                Else

                    ' DialogResult is set to True only after the job file below is saved. A
                    ' failure shows up in the message box at the catch.

                    ' -----------------------
                    ' LOG THIS JOBs FILE
                    Try
                        ' For non-Revit jobs the FBX and Xray flags are cleared, though no Export
                        ' attributes are written in that case anyway.
                        If IsRevitProject = False Then
                            'Set all CAD export options to false
                            ExportFBX = False
                            ExportXray = False
                        End If
                        Dim diJobTarget As New DirectoryInfo(diTarget.FullName & "\" & JobName)
                        ' delete existing garberen.job.* files
                        For Each fiDelete As FileInfo In diJobTarget.GetFiles(DispatchTools.JobPrefix & "*")
                            fiDelete.Delete()
                        Next
                        ' create new garberen.job.x.xml file
                        fiJob = New FileInfo(diJobTarget.FullName & "\" & DispatchTools.JobPrefix & JobId & ".xml")
                        If fiJob.Exists Then
                            fiJob.Delete()
                        End If
                        ' OUTPUT TO JOB FOLDER OVERRIDE
                        If UseJobFolderForOutput Then
                            ' Example: job folder C:\Jobs\Lot12 with subfolder "Out" gives
                            ' "C:\Jobs\Lot12\Out". An empty subfolder name leaves a trailing
                            ' backslash. The property is overwritten, so the window shows the
                            ' resolved path.
                            OutputLocation = diJobTarget.FullName
                            If AddJobSubfolderForOutput Then
                                OutputLocation += "\" & OutputJobSubfolder
                            End If
                        End If
                        Dim jobDoc As New XDocument(New XDeclaration("1.0", Nothing, Nothing))

                        ' JOB
                        Dim xeJob As New XElement(DispatchTools.JobRootElemName)
                        xeJob.Add(New XAttribute("JobId", JobId))
                        xeJob.Add(New XAttribute("JobName", JobName))
                        ' XAttribute refuses a Nothing value, which is why the constructor starts
                        ' JobNumber and the other string inputs as empty strings.
                        xeJob.Add(New XAttribute("JobNumber", JobNumber))
                        xeJob.Add(New XAttribute("JobType", JobType.Lot.ToString))
                        ' The Export attributes appear only for Revit projects, while MirrorPlan
                        ' is always written.
                        If IsRevitProject Then xeJob.Add(New XAttribute("ExportFBX", ExportFBX))
                        If IsRevitProject Then xeJob.Add(New XAttribute("ExportIFC", ExportIFC))
                        If IsRevitProject Then xeJob.Add(New XAttribute("ExportXray", ExportXray))
                        xeJob.Add(New XAttribute("MirrorPlan", Mirror))
                        ' OUTPUT
                        Dim xeOutput As New XElement("Output")
                        xeOutput.Add(New XElement("Name", OutputName))
                        xeOutput.Add(New XElement("Location", OutputLocation))
                        ' GarbeRen bool values are written by LINQ to XML as "true" or "false".
                        xeOutput.Add(New XElement("DWF", OutputDWF))
                        xeOutput.Add(New XElement("DWFx", OutputDWFx))
                        xeOutput.Add(New XElement("PDF", OutputPDF))
                        xeJob.Add(xeOutput)
                        ' OPTIONS
                        Dim xeOptions As New XElement("Options")
                        ' Codes are written flat, group by group, in the order GetSelOpts returns
                        ' them; the group structure is not kept in the file.
                        For Each optGrp As Models.OptGroup In OptGroups
                            For Each selOpt As Models.OptSel In optGrp.GetSelOpts()
                                xeOptions.Add(New XElement("Option", selOpt.Code))
                            Next
                        Next
                        xeJob.Add(xeOptions)
                        ' PROJECT DETAILS
                        Dim xeProjectDetails As New XElement("ProjectDetails")
                        ' Each entry becomes one flat Detail element whose Category attribute
                        ' repeats its category's name.
                        For Each pdci As Models.ProjectDetailsCategory In ProjectDetails
                            For Each pdei As Models.ProjectDetailsEntry In pdci.Entries
                                Dim xePdEntry As New XElement("Detail")
                                xePdEntry.Add(New XAttribute("Category", pdci.Name))
                                xePdEntry.Add(New XAttribute("Name", pdei.Name))
                                Try
                                    ' A Nothing value makes the XAttribute constructor throw; the
                                    ' empty catch writes that Detail without a Value attribute
                                    ' instead of failing the whole job file.
                                    xePdEntry.Add(New XAttribute("Value", pdei.Value))
                                Catch ex As Exception
                                End Try
                                xeProjectDetails.Add(xePdEntry)
                            Next
                        Next
                        xeJob.Add(xeProjectDetails)
                        jobDoc.Add(xeJob)
                        jobDoc.Save(fiJob.FullName)
                        ' True is set only after Save succeeds. A failure anywhere in this block
                        ' shows its message and still falls through to close the window, with no
                        ' True result.
                        DialogResult = True
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If
            End Using

' Every path that does not return early ends here: success, cancel after copy errors, failed
' cleanup, or a failed job file save.
CloseWindow:
            Me.Close()
        End Sub
        ''' <summary>
        ''' The constructor starts every string input as an empty string, so later XML writes never
        ''' get Nothing from them. Both output overrides default to on, and DataContext is set to
        ''' the window itself for the XAML bindings; OptGroups stays Nothing until a file is loaded.
        ''' </summary>
        Public Sub New(Optional _IsDispatch As Boolean = False, Optional _IsRevitProject As Boolean = False)

            ' Initialize controls
            Me.InitializeComponent()


            ErrorMessage = ""
            IsDispatch = _IsDispatch
            IsRevitProject = _IsRevitProject

            ' Model class
            JobName = ""
            JobNumber = ""
            JobLocation = ""

            OutputName = ""
            ' With both overrides on by default, a new job needs only the source file, a job name
            ' and a job location to pass CanExecute.
            UseJobNameForOutput = True
            OutputLocation = ""
            OutputJobSubfolder = ""
            UseJobFolderForOutput = True
            OutputDWF = False
            OutputDWFx = False
            OutputPDF = False

            NotifyEmailAddress = ""

            ProjectDetails = New Collections.ObjectModel.ObservableCollection(Of Models.ProjectDetailsCategory)

            'UI
            DataContext = Me

        End Sub


    End Class
End Namespace
