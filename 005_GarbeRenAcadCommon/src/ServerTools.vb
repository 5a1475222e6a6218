' Runs the dispatch server's work loop on AutoCAD's idle event. Each call refreshes a heartbeat in
' the session's log.xml, then takes at most one queued AutoCAD job and runs it. Lot, MasterSet and
' PublishAcad jobs go to SolveTools or PublishTools, and the job is then marked complete, or
' failed with the exception message if anything throws. Lot and PublishAcad completions, and all
' failures, send an HTML notification email built from server settings.
' psServer.ucServer.IsProcessing is raised for the length of a job and lowered on both outcomes.
Imports System.IO
Imports System.Xml.Linq
Imports Autodesk.AutoCAD.ApplicationServices
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.Common.Views
''' <summary>
''' Various tools for server tasks
''' </summary>
Public Module ServerTools
  ''' <summary>
  ''' Handler for the Application.Idle Event
  ''' </summary>
  Public Sub OnIdle(sender As Object, e As EventArgs)
    ' When the configured queue folder does not exist, the handler returns at once and does no
    ' work.
    Dim DispatchQueueFolder As New DirectoryInfo(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName))
    If Not DispatchQueueFolder.Exists Then Exit Sub

    Dim CurrentDispatchDirectory As DirectoryInfo = DispatchTools.GetServerSessionDispatchDir(DispatchQueueFolder, True)

    ' log.xml holds a GarbeRen root with a LastPing attribute and a Jobs element, and it is
    ' created on first use.
    Dim ServerLogFile As New FileInfo(CurrentDispatchDirectory.FullName & "\log.xml"), xGarbeRen As XDocument
    If Not ServerLogFile.Exists Then
      xGarbeRen = New XDocument(New XDeclaration("1.0", Nothing, Nothing))
      xGarbeRen.Add(New XElement("GarbeRen"))
      xGarbeRen.Root.Add(New XAttribute("LastPing", Date.Now.ToString))
      xGarbeRen.Root.Add(New XElement("Jobs"))
      Using sw As StreamWriter = File.CreateText(ServerLogFile.FullName)
        xGarbeRen.Save(sw)
      End Using
    Else
      ' The log is loaded and its stream closed before any write, because the later StreamWriter
      ' reopens the same file.
      Using fsInput As New FileStream(ServerLogFile.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
        xGarbeRen = XDocument.Load(fsInput)
      End Using
      If xGarbeRen.Root.Attribute("LastPing") Is Nothing Then
        xGarbeRen.Root.Add(New XAttribute("LastPing", Date.Now.ToString))
        Using sw As New StreamWriter(ServerLogFile.FullName)
          xGarbeRen.Save(sw)
        End Using
      Else
        ' LastPing is rewritten only when it is more than 30 seconds old: a ping 45 seconds old is
        ' refreshed, while one 20 seconds old is left alone, so frequent idle events do not
        ' rewrite the file each time. CDate parses the text in the current culture, which matches
        ' how Date.Now.ToString wrote it.
        Dim xLastPing As Date = CDate(xGarbeRen.Root.Attribute("LastPing").Value)
        If Date.Now.Subtract(xLastPing).TotalSeconds > 30 Then
          xGarbeRen.Root.Attribute("LastPing").Value = Date.Now.ToString
          Using sw As New StreamWriter(ServerLogFile.FullName)
            xGarbeRen.Save(sw)
          End Using
        End If
      End If
    End If

    ' Only one job is taken per idle event, and a Nothing result means the queue has nothing for
    ' AutoCAD.
    Dim CurrentDispatchNote As DispatchNote = DispatchTools.GetNextDispatchNote(ServerType.AutoCAD, DispatchQueueFolder)
    If CurrentDispatchNote Is Nothing Then Exit Sub
    Try
      ' When DispatchJob returns False, the handler leaves the job alone and IsProcessing is never
      ' raised.
      If Not DispatchTools.DispatchJob(CurrentDispatchNote, CurrentDispatchDirectory) Then Exit Sub
      psServer.ucServer.IsProcessing = True
      If CurrentDispatchNote.JobType = JobType.Lot Then
        ' The Lot solve returns file paths, which become both links in the body and mail
        ' attachments.
        Dim attachments As List(Of String) = SolveTools.SolveLotJob(CurrentDispatchNote)
        ' This runs after the lot solve and closes every open drawing without saving.
        OpenDefaultProject()
        Try
          Dim bodyText As New Text.StringBuilder()
          bodyText.AppendLine("<b>" & CurrentDispatchNote.JobType.ToString & " Job Complete: </b>" & CurrentDispatchNote.JobName & "<br /><br />")
          ' Spaces become %20 so that each unquoted href stays a single attribute token; "C:\Job
          ' A" is linked as "C:\Job%20A" but still displayed unchanged.
          bodyText.AppendLine("<b>Job Folder: </b><br /><a href=" & CurrentDispatchNote.JobDirectory.FullName.Replace(" ", "%20") & ">" & CurrentDispatchNote.JobDirectory.FullName & "</a><br /><br />")
          If attachments.Count > 0 Then
            bodyText.AppendLine("<b>Output Files:</b><br />")
            For Each attachment In attachments
              bodyText.AppendLine("<a href=" & attachment.Replace(" ", "%20") & ">" & attachment & "</a><br />")
            Next
          End If
          ' The SSL flag falls back to False when the setting is missing or cannot be converted to
          ' Boolean.
          Dim eSSL As Boolean = False
          Try
            eSSL = CType(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailUseSSLSettingName), Boolean)
          Catch ex As Exception
          End Try
          ' Mail errors are swallowed here, so a job that finished is still marked complete when
          ' the notification fails.
          Tools.SendMail(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailAddressSettingName), CurrentDispatchNote.NotifyEmailAddress, CurrentDispatchNote.JobType.ToString & " Complete: " & CurrentDispatchNote.JobName, bodyText.ToString, attachments, GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailServerNameSettingName), GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPortSettingName), GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPasswordSettingName), eSSL)
        Catch ex As Exception
        End Try
      ElseIf CurrentDispatchNote.JobType = JobType.MasterSet Then
        ' MasterSet jobs send no notification email.
        SolveTools.SolveMasterJob(CurrentDispatchNote)
      ElseIf CurrentDispatchNote.JobType = JobType.PublishAcad Then
        Dim errMsg As String = "", publishedFile As String = PublishTools.PublishJob(CurrentDispatchNote, errMsg)
        ' An empty result turns PublishTools' ErrMsg into an exception, so the outer catch fails
        ' the job with that message.
        If String.IsNullOrEmpty(publishedFile) Then Throw New Exception(errMsg)
        Try
          Dim bodyText As New Text.StringBuilder()
          bodyText.AppendLine("<b>" & CurrentDispatchNote.JobType.ToString & " Job Complete: </b>" & CurrentDispatchNote.JobName & "<br /><br />")
          bodyText.AppendLine("<b>Published File: </b><br /><a href=" & publishedFile.Replace(" ", "%20") & ">" & publishedFile & "</a><br /><br />")
          Dim eSSL As Boolean = False
          Try
            eSSL = CType(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailUseSSLSettingName), Boolean)
          Catch ex As Exception
          End Try
          Tools.SendMail(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailAddressSettingName), CurrentDispatchNote.NotifyEmailAddress, CurrentDispatchNote.JobType.ToString & " Complete: " & CurrentDispatchNote.JobName, bodyText.ToString, Nothing, GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailServerNameSettingName), GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPortSettingName), GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPasswordSettingName), eSSL)
        Catch ex As Exception
        End Try
      End If
      psServer.ucServer.IsProcessing = False
      ' A job type other than the three handled ones is still marked complete.
      DispatchTools.CompleteJob(CurrentDispatchNote, DispatchQueueFolder)
    Catch ex As Exception
      ' IsProcessing is lowered first, so the flag resets before FailJob or the mail code runs.
      psServer.ucServer.IsProcessing = False
      ' FailJob records ex.Message. The failure email then links the job folder, and its own
      ' errors are swallowed.
      DispatchTools.FailJob(CurrentDispatchNote, DispatchQueueFolder, ex.Message)
      Try
        Dim bodyText As New Text.StringBuilder()
        bodyText.AppendLine("<b>" & CurrentDispatchNote.JobType.ToString & " Job Failed: </b>" & CurrentDispatchNote.JobName & "<br /><br />")
        bodyText.AppendLine("<b>Job Folder: </b><br /><a href=" & CurrentDispatchNote.JobDirectory.FullName.Replace(" ", "%20") & ">" & CurrentDispatchNote.JobDirectory.FullName & "</a><br /><br />")
        Dim eSSL As Boolean = False
        Try
          eSSL = CType(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailUseSSLSettingName), Boolean)
        Catch ex2 As Exception
        End Try
        Tools.SendMail(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailAddressSettingName), CurrentDispatchNote.NotifyEmailAddress, CurrentDispatchNote.JobType.ToString & " Failed: " & CurrentDispatchNote.JobName, bodyText.ToString, Nothing, GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailServerNameSettingName), GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPortSettingName), GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPasswordSettingName), eSSL)
      Catch ex2 As Exception
      End Try
    End Try
  End Sub
  ''' <summary>
  ''' Restores the server's default project. When the configured path names an existing file, every
  ''' open document is closed with its changes discarded, a new drawing is made active, and
  ''' _AECSETCURRENTPROJECT is sent with the path quoted and ended by a carriage return.
  ''' </summary>
  Private Sub OpenDefaultProject()
    Dim ProjectPath As String = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultProjectSettingName)
    If Not String.IsNullOrEmpty(ProjectPath) Then
      If File.Exists(ProjectPath) Then
        Dim dm As DocumentCollection = Application.DocumentManager
        For Each doc As Document In dm
          doc.CloseAndDiscard()
        Next
        Dim dwg = dm.Add("")
        dm.MdiActiveDocument = dwg
        Application.AcadApplication.ActiveDocument.SendCommand("_AECSETCURRENTPROJECT """ & ProjectPath & """" & vbCr)
      End If
    End If
  End Sub

End Module
