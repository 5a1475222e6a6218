' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.Publishing), written from GarbeRen's callers: the
' publisher, which writes, instead of a DWF or PDF, a text file that lists the sheets it published.
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.PlottingServices

Namespace Autodesk.AutoCAD.Publishing

    Public Class Publisher
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Publishes the sheets of the DSD file to its destination: the file's first line names the
        ''' format ("GARBEREN-STANDIN-PUBLISH MultiPdf"), then one line a sheet: drawing|layout|title.
        ''' A sheet whose drawing or layout is missing fails the publish.
        ''' </summary>
        Public Sub PublishDsd(dsdFileName As String, progress As PlotProgressDialog)
            Dim dsd As New DsdData()
            dsd.ReadDsd(dsdFileName)
            Dim lines As New List(Of String) From {"GARBEREN-STANDIN-PUBLISH " & dsd.SheetType.ToString()}
            For Each e In dsd.GetDsdEntryCollection()
                Using db As New Database(False, True)
                    db.ReadDwgFile(e.DwgName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                    Using tr = db.TransactionManager.StartTransaction()
                        Dim layouts = DirectCast(tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                        If Not layouts.Contains(e.Layout) Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "Missing layout '" & e.Layout & "' in " & e.DwgName)
                    End Using
                End Using
                lines.Add(e.DwgName & "|" & e.Layout & "|" & e.Title)
            Next
            File.WriteAllLines(dsd.DestinationName, lines)
        End Sub
    End Class

End Namespace
