Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' What the tests of the drawing jobs share: a new active drawing on the stand-in, entities added to
''' its model space, queued prompt replies, and a temporary project folder with an .apj, its
''' category folders and a garberen.xml beside it.
''' </summary>
Friend Module AcadFixture

    ''' <summary>A new active drawing with no replies waiting.</summary>
    Friend Function NewDocument() As Document
        Editor.Replies.Clear()
        Return Core.Application.DocumentManager.Add("")
    End Function

    ''' <summary>Adds entities to model space in one committed transaction and returns their ids.</summary>
    Friend Function AddEntities(db As Database, ParamArray ents As Entity()) As ObjectId()
        Dim ids As New List(Of ObjectId)
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            For Each ent In ents
                ids.Add(ms.AppendEntity(ent))
                tr.AddNewlyCreatedDBObject(ent, True)
            Next
            tr.Commit()
        End Using
        Return ids.ToArray
    End Function

    ''' <summary>Runs an action where the decimal separator is a comma (de-DE), then restores the culture.</summary>
    Friend Sub WithCommaDecimals(action As Action)
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            action()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>A closed polyline through the corners (x1,y1) and (x2,y2), added to model space.</summary>
    Friend Function AddRectangle(db As Database, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Polyline
        Dim pl As New Polyline With {.Closed = True}
        For Each p In {New Point2d(x1, y1), New Point2d(x2, y1), New Point2d(x2, y2), New Point2d(x1, y2)}
            pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
        Next
        AddEntities(db, pl)
        Return pl
    End Function

    ''' <summary>Queues replies for the next prompts, as typed at the command line.</summary>
    Friend Sub Reply(ParamArray replies As String())
        For Each r In replies
            Editor.Replies.Enqueue(r)
        Next
    End Sub

    ''' <summary>
    ''' A project folder (Project.apj, Elements, Constructs, Views, Sheets) made current, with the
    ''' option spec of CommonXmlTests.SpecWithOptions as its garberen.xml; returns the spec's path.
    ''' </summary>
    Friend Function NewProject() As String
        Dim spec As String = CommonXmlTests.SpecWithOptions()
        Dim dir As String = Path.GetDirectoryName(spec)
        For Each cat In {"Elements", "Constructs", "Views", "Sheets"}
            Directory.CreateDirectory(Path.Combine(dir, cat))
        Next
        File.WriteAllText(Path.Combine(dir, "Project.apj"), "<Project Name=""Test"" Number=""1""/>")
        Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.SetCurrentProject(Path.Combine(dir, "Project.apj"))
        Return spec
    End Function

End Module
