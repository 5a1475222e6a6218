' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.ApplicationServices: DocumentCollection, Document,
' DocumentLock), written from GarbeRen's callers: open drawings, each with its database and editor, the active
' one being the working database, and a small command line for the commands our code sends.
Imports System.Globalization
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class DocumentCollection
        Implements IEnumerable

        Private ReadOnly _docs As New List(Of Document)
        Private _active As Document
        Private _newCount As Integer

        Friend Sub New()
        End Sub

        ''' <summary>The active drawing; setting it makes its database the working database.</summary>
        Public Property MdiActiveDocument As Document
            Get
                Return _active
            End Get
            Set(value As Document)
                _active = value
                HostApplicationServices.WorkingDatabase = If(value Is Nothing, Nothing, value.Database)
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _docs.Count
            End Get
        End Property

        ''' <summary>A new drawing (the template is not read: the stand-in starts every drawing alike), made active.</summary>
        Public Function Add(templateFileName As String) As Document
            _newCount += 1
            Return Attach(New Document(New Database(True, False), "Drawing" & _newCount & ".dwg", False))
        End Function

        ''' <summary>Opens a drawing saved by the stand-in and makes it active.</summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            Dim db As New Database(False, False)
            db.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
            Return Attach(New Document(db, fileName, forReadOnly))
        End Function

        Private Function Attach(doc As Document) As Document
            _docs.Add(doc)
            MdiActiveDocument = doc
            Return doc
        End Function

        Friend Sub Remove(doc As Document)
            _docs.Remove(doc)
            If _active Is doc Then MdiActiveDocument = _docs.LastOrDefault()
        End Sub

        ''' <summary>Walks a copy, so a document may be closed while the collection is walked.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _docs.ToList().GetEnumerator()
        End Function

    End Class

    Public Class Document

        Private ReadOnly _db As Database
        Private ReadOnly _editor As Editor
        Private ReadOnly _window As New Autodesk.AutoCAD.Windows.Window()

        Friend Sub New(db As Database, name As String, isReadOnly As Boolean)
            _db = db
            Me.Name = name
            Me.IsReadOnly = isReadOnly
            If String.IsNullOrEmpty(db.Filename) Then db.Filename = name
            _editor = New Editor(Me)
        End Sub

        ''' <summary>The drawing's file name (full path once opened or saved).</summary>
        Public ReadOnly Property Name As String

        Public ReadOnly Property IsReadOnly As Boolean

        Public ReadOnly Property Database As Database
            Get
                Return _db
            End Get
        End Property

        Public ReadOnly Property Editor As Editor
            Get
                Return _editor
            End Get
        End Property

        Public ReadOnly Property Window As Autodesk.AutoCAD.Windows.Window
            Get
                Return _window
            End Get
        End Property

        ''' <summary>Our code locks a document before it changes it from outside a command; nothing else edits it here.</summary>
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function

        Public Sub CloseAndDiscard()
            Core.Application.DocumentManager.Remove(Me)
        End Sub

        Public Sub CloseAndSave(fileName As String)
            _db.SaveAs(fileName, True, DwgVersion.Current, _db.SecurityParameters)
            CloseAndDiscard()
        End Sub

#Region "Command line"

        ''' <summary>
        ''' Set by the host example: runs the registered command of that name (its prompts then read
        ''' Editor.Replies) and answers whether there was one.
        ''' </summary>
        Public Shared Property CommandRunner As Func(Of String, Boolean)

        ''' <summary>
        ''' Runs text as typed at the command line: a space or Enter ends each input. The first input
        ''' names the command, the rest answer its prompts. The stand-in itself knows the project
        ''' command (_AECSETCURRENTPROJECT), _AECREFRESHPROJECT (projects are read from disk each time),
        ''' MIRROR and STRETCH; other names go to the host's CommandRunner.
        ''' </summary>
        Friend Sub RunCommandLine(text As String)
            _editor.WriteMessage(vbLf & "Command: " & text.TrimEnd() & vbLf)
            Dim tokens As New Queue(Of String)(text.Replace(vbCrLf, vbCr).Split(" "c, ChrW(13), ChrW(10)))
            If tokens.Count > 0 AndAlso tokens.Last() = "" Then
                ' The last separator ends the last input; it is no empty input of its own.
                tokens = New Queue(Of String)(tokens.Take(tokens.Count - 1))
            End If
            Dim name = tokens.Dequeue().TrimStart("_"c, "."c).ToUpperInvariant()
            Select Case name
                Case "AECSETCURRENTPROJECT"
                    ' The file name runs to the Enter, spaces included; quotes around it are dropped.
                    Dim rest = text.Substring(text.IndexOf(" "c) + 1)
                    Dim cr = rest.IndexOfAny({ChrW(13), ChrW(10)})
                    If cr >= 0 Then rest = rest.Substring(0, cr)
                    Try
                        Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.SetCurrentProject(rest.Trim().Trim(""""c))
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        _editor.WriteMessage(ex.Message & vbLf)
                    End Try
                Case "AECREFRESHPROJECT"
                Case "MIRROR"
                    Mirror(tokens)
                Case "STRETCH"
                    Stretch(tokens)
                Case Else
                    Dim replies = Editor.Replies
                    Dim before = replies.Count
                    Dim queued = tokens.Concat(replies).ToList()
                    replies.Clear()
                    For Each t In queued
                        replies.Enqueue(t)
                    Next
                    If CommandRunner Is Nothing OrElse Not CommandRunner.Invoke(name) Then
                        _editor.WriteMessage("Unknown command """ & name & """." & vbLf)
                    End If
                    ' Inputs of this line that no prompt took are dropped.
                    While replies.Count > before
                        replies.Dequeue()
                    End While
            End Select
        End Sub

        ''' <summary>
        ''' MIRROR: objects (ALL, R/A to remove or add, WP window polygon ending with an empty input,
        ''' an empty input ending the selection), two points of the mirror line, then Y to erase the
        ''' source objects (they are mirrored in place) or N to keep them (mirrored copies are added).
        ''' </summary>
        Private Sub Mirror(tokens As Queue(Of String))
            Using tr = _db.TransactionManager.StartTransaction()
                Dim space = DirectCast(tr.GetObject(_db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)
                Dim all = space.Cast(Of ObjectId)().Select(Function(id) DirectCast(tr.GetObject(id, OpenMode.ForRead), Entity)).ToList()
                Dim selected As New List(Of Entity)
                Dim removing = False
                Do
                    If tokens.Count = 0 Then Return
                    Dim t = tokens.Dequeue().ToUpperInvariant()
                    Select Case t
                        Case ""
                            Exit Do
                        Case "ALL"
                            For Each e In all
                                If removing Then selected.Remove(e) Else If Not selected.Contains(e) Then selected.Add(e)
                            Next
                        Case "R"
                            removing = True
                        Case "A"
                            removing = False
                        Case "WP"
                            Dim poly = ReadPolygon(tokens)
                            For Each e In all.Where(Function(x) InsidePolygon(x, poly))
                                If removing Then selected.Remove(e) Else If Not selected.Contains(e) Then selected.Add(e)
                            Next
                    End Select
                Loop
                If tokens.Count < 3 Then Return
                Dim p1 = Editor.ParsePoint(tokens.Dequeue())
                Dim p2 = Editor.ParsePoint(tokens.Dequeue())
                If p1 Is Nothing OrElse p2 Is Nothing Then Return
                Dim m = Matrix3d.Mirroring(New Line3d(p1.Value, p2.Value))
                Dim eraseSource = tokens.Dequeue().ToUpperInvariant().StartsWith("Y")
                For Each e In selected
                    If eraseSource Then
                        e.UpgradeOpen()
                        e.TransformBy(m)
                    Else
                        Dim c = e.GetTransformedCopy(m)
                        space.AppendEntity(c)
                        tr.AddNewlyCreatedDBObject(c, True)
                    End If
                Next
                tr.Commit()
            End Using
        End Sub

        ''' <summary>
        ''' STRETCH: objects by a crossing polygon (CP, its points, an empty input closing it; an empty
        ''' input ending the selection), then the base point and the second point. Of lines and
        ''' polylines the points inside the polygon move; other objects move when they lie inside it.
        ''' </summary>
        Private Sub Stretch(tokens As Queue(Of String))
            Dim poly As New List(Of Point3d)
            Do
                If tokens.Count = 0 Then Return
                Dim t = tokens.Dequeue().ToUpperInvariant()
                If t = "" Then Exit Do
                If t = "CP" Then poly.AddRange(ReadPolygon(tokens))
            Loop
            If tokens.Count < 2 OrElse poly.Count < 3 Then Return
            Dim p1 = Editor.ParsePoint(tokens.Dequeue())
            Dim p2 = Editor.ParsePoint(tokens.Dequeue())
            If p1 Is Nothing OrElse p2 Is Nothing Then Return
            Dim m = Matrix3d.Displacement(p1.Value.GetVectorTo(p2.Value))
            Using tr = _db.TransactionManager.StartTransaction()
                Dim space = DirectCast(tr.GetObject(_db.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
                For Each id In space.Cast(Of ObjectId)().ToList()
                    Dim e = DirectCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                    If e.IsErased Then Continue For
                    If TypeOf e Is Line Then
                        Dim l = DirectCast(e, Line)
                        e.UpgradeOpen()
                        If PointInPolygon(l._start, poly) Then l._start = m.Apply(l._start)
                        If PointInPolygon(l._end, poly) Then l._end = m.Apply(l._end)
                    ElseIf TypeOf e Is Polyline Then
                        Dim pl = DirectCast(e, Polyline)
                        e.UpgradeOpen()
                        For i = 0 To pl._points.Count - 1
                            Dim q = m.Apply(New Point3d(pl._points(i).X, pl._points(i).Y, pl._elevation))
                            If PointInPolygon(New Point3d(pl._points(i).X, pl._points(i).Y, 0), poly) Then pl._points(i) = New Point2d(q.X, q.Y)
                        Next
                    ElseIf InsidePolygon(e, poly) Then
                        e.UpgradeOpen()
                        e.TransformBy(m)
                    End If
                Next
                tr.Commit()
            End Using
        End Sub

        ''' <summary>The points of a window or crossing polygon, up to and taking the empty input that closes it.</summary>
        Private Shared Function ReadPolygon(tokens As Queue(Of String)) As List(Of Point3d)
            Dim poly As New List(Of Point3d)
            While tokens.Count > 0 AndAlso tokens.Peek() <> ""
                poly.Add(Editor.ParsePoint(tokens.Dequeue()).Value)
            End While
            If tokens.Count > 0 Then tokens.Dequeue()
            Return poly
        End Function

        ''' <summary>Whether the entity's extents lie inside the polygon (in plan).</summary>
        Private Shared Function InsidePolygon(e As Entity, poly As List(Of Point3d)) As Boolean
            If poly.Count < 3 Then Return False
            Dim ext As Extents3d
            Try
                ext = e.GeometricExtents
            Catch ex As System.Exception
                Return False
            End Try
            For Each p In {ext.MinPoint, ext.MaxPoint, New Point3d(ext.MinPoint.X, ext.MaxPoint.Y, 0), New Point3d(ext.MaxPoint.X, ext.MinPoint.Y, 0)}
                If Not PointInPolygon(p, poly) Then Return False
            Next
            Return True
        End Function

        ''' <summary>Whether the point lies inside the polygon (in plan).</summary>
        Private Shared Function PointInPolygon(p As Point3d, poly As List(Of Point3d)) As Boolean
            Dim inside = False
            Dim j = poly.Count - 1
            For i = 0 To poly.Count - 1
                If (poly(i).Y > p.Y) <> (poly(j).Y > p.Y) AndAlso
                    p.X < (poly(j).X - poly(i).X) * (p.Y - poly(i).Y) / (poly(j).Y - poly(i).Y) + poly(i).X Then inside = Not inside
                j = i
            Next
            Return inside
        End Function

#End Region

    End Class

    Public Class DocumentLock
        Implements IDisposable

        Friend Sub New()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
