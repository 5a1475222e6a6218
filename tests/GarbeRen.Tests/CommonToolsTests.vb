Imports System.IO
Imports System.Net
Imports System.Threading.Tasks
Imports GarbeRen.Common
Imports GarbeRen.Common.Models

''' <summary>
''' Tools (job folder copy, mail) and the dispatch queue functions that don't read notes back
''' (GetDispatchNote builds SolveItems, whose WPF field keeps the class from loading under Mono).
''' </summary>
Public Class CommonToolsTests

    ''' <summary>
    ''' Each call makes a fresh folder, &lt;temp&gt;/garberen-test-&lt;guid&gt;, and nests the given
    ''' parts inside it; NewDir("src") gives &lt;temp&gt;/garberen-test-&lt;guid&gt;/src.
    ''' </summary>
    Private Shared Function NewDir(ParamArray parts As String()) As String
        Dim dir As String = Path.Combine({Path.GetTempPath(), "garberen-test-" & Guid.NewGuid.ToString("N")}.Concat(parts).ToArray)
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' The parent folders are created first, so nested paths such as Views/Solved/V-Solved.dwg can
    ''' be written in one call.
    ''' </summary>
    Private Shared Sub Touch(ParamArray parts As String())
        Dim f As String = Path.Combine(parts)
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.WriteAllText(f, "x")
    End Sub

    <Fact>
    Public Sub CopyJobFolderSkipsSolveFoldersAndRecordsFailures()
        ' job is a sibling of src inside the same GUID folder, so it does not exist before the
        ' copy.
        Dim src As String = NewDir("src"), job As String = Path.Combine(Path.GetDirectoryName(src), "job")
        ' These files cover each case: a top-level file, a file to copy, the Solved and OptionSets
        ' folders, a backup folder, and a folder passed in as excluded.
        For Each f In {"Plan.dwg", "Views/V.dwg", "Views/Solved/V-Solved.dwg", "Views/OptionSets/A/V-A.dwg", "backup/b.xml", "Old/o.dwg"}
            Touch(src, f)
        Next
        Dim errs As New List(Of FailureMessage)
        ' Plan.dwg held open without sharing makes its copy fail
        Using New FileStream(Path.Combine(src, "Plan.dwg"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            ' Old is passed as the one excluded folder.
            Tools.CopyJobFolder(src, job, New List(Of DirectoryInfo) From {New DirectoryInfo(Path.Combine(src, "Old"))}, errs)
        End Using
        Assert.True(File.Exists(Path.Combine(job, "Views", "V.dwg")))
        ' Views in the copy must hold only V.dwg, so its Solved and OptionSets subfolders are
        ' skipped.
        Assert.Equal({"V.dwg"}, Directory.GetFileSystemEntries(Path.Combine(job, "Views")).Select(Function(e) Path.GetFileName(e)))
        ' The job folder's only entry is Views: Plan.dwg failed to copy, and backup and Old are
        ' left out.
        Assert.Equal({"Views"}, Directory.GetFileSystemEntries(job).Select(Function(e) Path.GetFileName(e)))
        ' Exactly one failure is recorded, for the locked Plan.dwg; its StackTrace field carries
        ' the destination folder, and its message is not empty.
        Assert.Equal(job, errs.Single.StackTrace)
        Assert.NotEqual("", errs.Single.Message)
        errs.Clear()
        ' A missing source is recorded rather than thrown: one failure with an empty StackTrace
        ' and a message that names the Missing folder.
        Tools.CopyJobFolder(Path.Combine(src, "Missing"), Path.Combine(job, "x"), New List(Of DirectoryInfo), errs)
        Assert.Equal({"", "Missing"}, {errs.Single.StackTrace, If(errs.Single.Message.Contains("Missing"), "Missing", errs.Single.Message)})
        ' DeleteDirectory removes the whole copied tree, including its subfolders.
        Tools.DeleteDirectory(New DirectoryInfo(job))
        Assert.False(Directory.Exists(job))
    End Sub

    <Fact>
    Public Sub SendMailWithoutSslSkipsStartTls()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint when
        ' SendMail is called.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim heard As New List(Of String)
        ' A minimal SMTP server runs on a background task. It greets with 220, answers 250 to
        ' EHLO, HELO, MAIL and RCPT, takes DATA up to the lone dot, and answers 502 to anything
        ' else. It records each command line it hears.
        Dim server As Task = Task.Run(
            Sub()
                Using client = listener.AcceptTcpClient(), s = client.GetStream(), r As New StreamReader(s), w As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
                    w.WriteLine("220 test")
                    Dim line As String = r.ReadLine()
                    Do While line IsNot Nothing
                        heard.Add(line)
                        Select Case line.Split(" "c)(0).ToUpper
                            Case "EHLO", "HELO", "MAIL", "RCPT" : w.WriteLine("250 ok")
                            Case "DATA"
                                w.WriteLine("354 go")
                                ' Message lines are read and dropped up to the terminating ".", so
                                ' heard holds only command lines.
                                Do : line = r.ReadLine() : Loop Until line Is Nothing OrElse line = "."
                                w.WriteLine("250 queued")
                            Case "QUIT"
                                w.WriteLine("221 bye")
                                Exit Do
                            ' A STARTTLS command would land here and still be recorded in heard.
                            Case Else : w.WriteLine("502 not here")
                        End Select
                        line = r.ReadLine()
                    Loop
                End Using
            End Sub)
        Try
            ' The last argument, False, is the setting under test; with it, STARTTLS must never be
            ' sent.
            Tools.SendMail("from@example.com", "to@example.com", "Done", "Body", Nothing, "127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port.ToString, "pw", False)
        Finally
            listener.Stop()
        End Try
        ' The server task gets up to five seconds to finish before heard, a plain list filled on
        ' that task, is read.
        server.Wait(5000)
        Assert.Contains(heard, Function(l) l.StartsWith("MAIL FROM"))
        Assert.DoesNotContain(heard, Function(l) l.StartsWith("STARTTLS"))
    End Sub

    <Fact>
    Public Sub PipelineJobIsClaimedWrittenAndFailed()
        Dim queue As New DirectoryInfo(NewDir("queue"))
        Dim jobDir As String = NewDir("job")
        ' " Mirror " is expected back untrimmed in Options, yet it still makes MirrorPlan true.
        File.WriteAllLines(Path.Combine(jobDir, "opts.txt"), {"A", " Mirror "})
        ' A line without "=", here "Note", becomes a detail named Note.
        File.WriteAllLines(Path.Combine(jobDir, "info.txt"), {"Area=120", "Note"})
        Dim noteFile As String = Path.Combine(queue.FullName, "garberen.dispatch.note.42.xml")
        File.WriteAllText(noteFile, "<?xml version=""1.0""?><GarbeRenDispatchNote JobId=""42"" JobType=""Lot"" Source=""Pipeline""/>")
        Dim dn As New DispatchNote With {.JobId = "42", .JobName = "Lot 7", .JobNumber = "7", .JobType = JobType.Lot, .Source = JobSource.Pipeline,
            .DispatchNoteFile = New FileInfo(noteFile), .JobOptionsFile = New FileInfo(Path.Combine(jobDir, "opts.txt")),
            .JobDetailsFile = New FileInfo(Path.Combine(jobDir, "info.txt")), .JobFile = New FileInfo(Path.Combine(jobDir, "garberen.job.42.xml"))}

        ' A session folder is requested with True, and the next assertion checks that it was
        ' created.
        Dim session As DirectoryInfo = DispatchTools.GetServerSessionDispatchDir(queue, True)
        Assert.True(Directory.Exists(session.FullName))
        ' Dispatching claims the note: it leaves the queue folder and reappears in the session
        ' folder, with the job file path written under FileLocations/Job.
        Assert.True(DispatchTools.DispatchJob(dn, session))
        Assert.False(File.Exists(noteFile))
        Dim claimed As String = Path.Combine(session.FullName, "garberen.dispatch.note.42.xml")
        Assert.Equal(dn.JobFile.FullName, XDocument.Load(claimed).Root.Element("FileLocations").Element("Job").Value)
        Dim job As XElement = XDocument.Load(dn.JobFile.FullName).Root
        Assert.Equal({"Lot 7", "true"}, {job.Attribute("JobName").Value, job.Attribute("MirrorPlan").Value.ToLower})
        Assert.Equal({"A", " Mirror "}, job.Element("Options").Elements.Select(Function(e) e.Value))
        ' CStr on a missing attribute gives Nothing, and & treats Nothing as empty, so "Note="
        ' passes whether the Value attribute is empty or absent.
        Assert.Equal({"Area=120", "Note="}, job.Element("ProjectDetails").Elements.Select(Function(e) e.Attribute("Name").Value & "=" & CStr(e.Attribute("Value"))))

        ' FailJob is given the queue root, and the note is expected under queue/Failed with the
        ' message under FailedMessages.
        DispatchTools.FailJob(dn, queue, "drawing missing")
        Dim failed As String = Path.Combine(queue.FullName, "Failed", "garberen.dispatch.note.42.xml")
        Assert.Equal("drawing missing", XDocument.Load(failed).Root.Element("FailedMessages").Element("FailedMessage").Value)
    End Sub

    <Fact>
    Public Sub MasterSetNoteIsWrittenToQueueAndCompleted()
        Dim queue As String = NewDir("queue")
        ' Only a bare spec file name is passed, and it is expected back as is in the GarbeRenFile
        ' attribute.
        DispatchTools.CreateMasterSetDispatchNote("garberen.xml", queue, New OptSet("A.G2"), New List(Of FileModel))
        ' Single requires that exactly one file was written to the queue folder.
        Dim noteFile As String = Directory.GetFiles(queue).Single
        Assert.StartsWith(DispatchTools.DispatchNotePrefix, Path.GetFileName(noteFile))
        Dim root As XElement = XDocument.Load(noteFile).Root
        Assert.Equal({"GarbeRen", "A.G2", "MasterSet", "garberen.xml"}, {"Source", "JobName", "JobType", "GarbeRenFile"}.Select(Function(a) root.Attribute(a).Value))
        Assert.NotNull(root.Element("SolveItems"))

        ' Only Source and the note file are set, yet DispatchJob must claim the note and
        ' CompleteJob must file it under queue/Complete with the same name.
        Dim dn As New DispatchNote With {.Source = JobSource.GarbeRen, .DispatchNoteFile = New FileInfo(noteFile)}
        Assert.True(DispatchTools.DispatchJob(dn, DispatchTools.GetServerSessionDispatchDir(New DirectoryInfo(queue), True)))
        DispatchTools.CompleteJob(dn, New DirectoryInfo(queue))
        Assert.True(File.Exists(Path.Combine(queue, "Complete", Path.GetFileName(noteFile))))
    End Sub

End Class
