' Publishes the sheets listed in a dispatch note's XML as one multi-sheet DWF, DWFx or PDF. The
' note's Output element supplies the name, the folder, the format flags, and either a Sheets list
' or the path of an existing DSD file. Before anything is published, each sheet's drawing is
' opened in a side database to confirm that the file and layout exist, so one bad sheet aborts the
' whole job. The result is the published path, or an empty string with ErrMsg set, and
' ServerTools.OnIdle relies on that empty string to fail the job.
Imports System.IO
Imports Autodesk.AutoCAD.PlottingServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports System.Xml.Linq
Public Module PublishTools
  ''' <summary>
  ''' Every failure path sets ErrMsg and returns "" rather than throwing, including any exception
  ''' caught at the bottom.
  ''' </summary>
  Public Function PublishJob(dn As DispatchNote, ByRef ErrMsg As String) As String
    Dim FileName As String = ""
    Try
      Dim xDoc As XDocument = XDocument.Load(dn.DispatchNoteFile.FullName)
      Dim xOutput As XElement = xDoc.Root.Element("Output")
      Dim xOutputName As String = xOutput.Element("Name").Value
      Dim xOutputFolder As String = xOutput.Element("Location").Value
      Dim xOutputDWF As Boolean = CBool(xOutput.Element("DWF").Value)
      Dim xOutputDWFx As Boolean = CBool(xOutput.Element("DWFx").Value)
      Dim xOutputPDF As Boolean = CBool(xOutput.Element("PDF").Value)
      ' The flags are tested in a fixed order, so when more than one is true the first wins; for
      ' example, DWF and PDF both true yields a .dwf file.
      Dim xOutputSheetType As SheetType, xExtension As String = ""
      If xOutputDWF Then
        xOutputSheetType = SheetType.MultiDwf
        xExtension = ".dwf"
      ElseIf xOutputDWFx Then
        xOutputSheetType = SheetType.MultiDwfx
        xExtension = ".dwfx"
      ElseIf xOutputPDF Then
        xOutputSheetType = SheetType.MultiPdf
        xExtension = ".pdf"
      Else
        ErrMsg = "No output type specified (DWF, DWFx, PDF)."
        Return ""
      End If
      ' When both Sheets and DSD are present, Sheets is used and the DSD element is ignored.
      Dim xSheets As XElement = xOutput.Element("Sheets"), xDSD As XElement = xOutput.Element("DSD")
      If Not xSheets Is Nothing Then
        Dim pm As New ProgressMeter()
        pm.Start("Validating " & xSheets.Elements.Count & " sheets")
        pm.SetLimit(xSheets.Elements.Count)
        Dim dsdCollection As New DsdEntryCollection
        For Each xSheet As XElement In xSheets.Elements
          pm.MeterProgress()
          Dim xFilePath As String = xSheet.Attribute("DwgName").Value
          Dim xLayout As String = xSheet.Attribute("Layout").Value
          Dim xTitleBlock As String = xSheet.Attribute("Title").Value
          If File.Exists(xFilePath) Then
            ' The drawing is opened without a default drawing or a document, read-only and shared,
            ' so files open elsewhere can still be checked; the database is disposed before the
            ' next sheet is read.
            Using db As New Database(False, True)
              db.ReadDwgFile(xFilePath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
              Using ts As Transaction = db.TransactionManager.StartTransaction
                Dim layoutDict As DBDictionary = ts.GetObject(db.LayoutDictionaryId, OpenMode.ForRead)
                If Not layoutDict.Contains(xLayout) Then
                  ErrMsg = "Missing layout: '" & xLayout & "' in " & xFilePath
                  pm.Stop()
                  Return ""
                End If
              End Using
            End Using
            Dim dsdEntry As New DsdEntry
            dsdEntry.DwgName = xFilePath
            dsdEntry.Layout = xLayout
            dsdEntry.Title = xTitleBlock
            dsdEntry.Nps = ""
            dsdEntry.NpsSourceDwg = ""
            dsdCollection.Add(dsdEntry)
          Else
            ErrMsg = "File not found: " & xFilePath
            pm.Stop()
            Return ""
          End If
        Next
        pm.Stop()
        ' The DSD gets a unique name in the temp folder, so repeated or overlapping jobs never
        ' write to the same file.
        Dim dsdFile As String = IO.Path.GetTempPath & Guid.NewGuid.ToString & ".dsd"
        ' Example: Location "Out" and Name "Set1" with PDF true give "Out\Set1.pdf", which is then
        ' passed to Tools.IncrmentFileName.
        FileName = xOutputFolder & "\" & xOutputName & xExtension

        Tools.IncrmentFileName(FileName)

        Dim dmc As New DsdData
        dmc.SetDsdEntryCollection(dsdCollection)
        dmc.SheetType = xOutputSheetType
        dmc.NoOfCopies = 1
        dmc.DestinationName = FileName
        dmc.WriteDsd(dsdFile)

        Try
          Dim OriginalSheetPath As String = ""
          ' Each DWG= value is copied into the next OriginalSheetPath= line, so every sheet points
          ' back at its own drawing; "DWG=X.dwg" followed by "OriginalSheetPath=" becomes
          ' "OriginalSheetPath=X.dwg". A read or write error here leaves the DSD as WriteDsd
          ' produced it.
          Dim dsdContents() As String = File.ReadAllLines(dsdFile)
          For line = 0 To dsdContents.Length - 1
            If dsdContents(line).StartsWith("DWG=") Then
              OriginalSheetPath = dsdContents(line).Substring(4)
            ElseIf dsdContents(line).StartsWith("OriginalSheetPath=") Then
              dsdContents(line) = "OriginalSheetPath=" & OriginalSheetPath
            End If
          Next
          File.WriteAllLines(dsdFile, dsdContents)
        Catch ex As Exception
        End Try
        ' The dialog is sized to the sheet count, and PublishDsd runs while the dialog is alive;
        ' the dialog is disposed as soon as publishing returns.
        Using ppd As New PlotProgressDialog(False, dsdCollection.Count, False)
          Application.Publisher.PublishDsd(dsdFile, ppd)
        End Using
        ' Deleting the temp DSD is best effort, so a locked or missing file does not turn a
        ' finished publish into a failure.
        Try
          File.Delete(dsdFile)
        Catch ex As Exception
        End Try
      ElseIf Not xDSD Is Nothing Then
        ' This first read only validates the DSD's sheets against their drawings and layouts,
        ' using the same rules as the Sheets branch.
        Dim dsdFileInfo As New FileInfo(xDSD.Value)
        Using dsdReader As New DsdData
          dsdReader.ReadDsd(dsdFileInfo.FullName)
          Dim dsdCol As DsdEntryCollection = dsdReader.GetDsdEntryCollection
          Dim pm As New ProgressMeter()
          pm.Start("Validating " & dsdCol.Count & " sheets")
          pm.SetLimit(dsdCol.Count)
          For Each dsdEntry As DsdEntry In dsdReader.GetDsdEntryCollection
            pm.MeterProgress()
            If File.Exists(dsdEntry.DwgName) Then
              Using db As New Database(False, True)
                db.ReadDwgFile(dsdEntry.DwgName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                Using ts As Transaction = db.TransactionManager.StartTransaction
                  Dim layoutDict As DBDictionary = ts.GetObject(db.LayoutDictionaryId, OpenMode.ForRead)
                  If Not layoutDict.Contains(dsdEntry.Layout) Then
                    ErrMsg = "Missing layout: '" & dsdEntry.Layout & "' in " & dsdEntry.DwgName
                    Return ""
                  End If
                End Using
              End Using
            Else
              ErrMsg = "File not found: " & dsdEntry.DwgName
              Return ""
            End If
          Next
          pm.Stop()
        End Using
        FileName = xOutputFolder & "\" & xOutputName & xExtension

        Tools.IncrmentFileName(FileName)

        Dim dsdFile As String = Path.GetTempPath & Guid.NewGuid.ToString & ".dsd"

        ' The DSD is read again into a fresh DsdData. Its entries go to SolveTools.Publish along
        ' with a new temp DSD path, the computed destination and the chosen sheet type.
        Dim newDmc As New DsdData
        newDmc.ReadDsd(dsdFileInfo.FullName)
        Dim dsdEntries As DsdEntryCollection = newDmc.GetDsdEntryCollection
        newDmc.Dispose()
        SolveTools.Publish(dsdFile, dsdEntries, FileName, xOutputSheetType)

        Try
          File.Delete(dsdFile)
        Catch ex As Exception
        End Try
      Else
        ErrMsg = "No sheets provided."
        Return ""
      End If
    Catch ex As Exception
      ErrMsg = ex.Message
      Return ""
    End Try
    Return FileName
  End Function
End Module
