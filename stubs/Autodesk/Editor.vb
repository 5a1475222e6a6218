' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.EditorInput: Editor and its prompts), written from
' GarbeRen's callers. Every prompt takes the next reply from Editor.Replies (filled by tests directly), or else
' from ReplySource (the host example's standard input); with no reply left it answers Cancel. WriteMessage
' writes to standard output.
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        None = 5000
        Modeless = 5027
        Other = 5028
        OK = 5100
        Keyword = -5005
        Cancel = -5002
        [Error] = -5001
    End Enum

    ''' <summary>
    ''' The editor of one document. Replies, as typed: "" is Enter, "*Cancel*" is Escape, a keyword of the
    ''' prompt answers Keyword; a point is "x,y" or "x,y,z"; an object is its handle (hex) or a point inside
    ''' its extents; a selection is "ALL" or objects separated by spaces. A reply a prompt can't take is
    ''' refused with a message and the prompt takes the next one.
    ''' </summary>
    Public Class Editor

        ''' <summary>The replies waiting for prompts, shared by all documents (one command line).</summary>
        Public Shared ReadOnly Property Replies As New Queue(Of String)

        ''' <summary>Set by the host example: the next reply when the queue is empty (its next input line; Nothing at the end).</summary>
        Public Shared Property ReplySource As Func(Of String)

        Private ReadOnly _doc As Document
        Private _implied As ObjectId() = {}
        Private _view As ViewTableRecord

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then message = String.Format(message, parameter)
            Console.Write(message.Replace(vbLf, Environment.NewLine))
        End Sub

#Region "Replies"

        ''' <summary>Shows the prompt and takes the next reply; Nothing when none is left (Cancel).</summary>
        Private Function NextReply(opts As PromptOptions) As String
            If opts IsNot Nothing Then WriteMessage(opts.Message & If(opts.Keywords.Names.Count > 0, " [" & String.Join("/", opts.Keywords.Names) & "]", "") & ": ")
            Dim r As String = Nothing
            If Replies.Count > 0 Then
                r = Replies.Dequeue()
            ElseIf ReplySource IsNot Nothing Then
                r = ReplySource.Invoke()
            End If
            If r Is Nothing OrElse r = "*Cancel*" Then
                WriteMessage("*Cancel*" & vbLf)
                Return Nothing
            End If
            WriteMessage(r & vbLf)
            Return r
        End Function

        ''' <summary>The prompt's keyword that the reply names (whole or its start), or Nothing.</summary>
        Private Shared Function MatchKeyword(opts As PromptOptions, reply As String) As String
            If opts Is Nothing OrElse reply = "" Then Return Nothing
            Return opts.Keywords.Names.FirstOrDefault(Function(k) k.StartsWith(reply, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Shared Function ParsePoint(s As String) As Point3d?
            Dim parts = s.Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return Nothing
            Dim v(2) As Double
            For i = 0 To parts.Length - 1
                If Not Double.TryParse(parts(i).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, v(i)) Then Return Nothing
            Next
            Return New Point3d(v(0), v(1), v(2))
        End Function

        Private Function CurrentSpace() As IEnumerable(Of Entity)
            Dim db = _doc.Database
            Dim btr = DirectCast(db.CurrentSpaceId.GetObject(OpenMode.ForRead), BlockTableRecord)
            Return btr.Cast(Of ObjectId)().Select(Function(id) DirectCast(id.GetObject(OpenMode.ForRead), Entity)).ToList()
        End Function

        ''' <summary>The entity a reply names: by handle, or the last one whose extents hold the point.</summary>
        Private Function FindEntity(reply As String) As Entity
            Dim p = ParsePoint(reply)
            If p.HasValue Then
                Return CurrentSpace().LastOrDefault(Function(e) Holds(e, p.Value))
            End If
            Dim h As Long
            If Not Long.TryParse(reply, NumberStyles.HexNumber, CultureInfo.InvariantCulture, h) Then Return Nothing
            Try
                Dim id = _doc.Database.GetObjectId(False, New Handle(h), 0)
                Dim e = TryCast(id.GetObject(OpenMode.ForRead), Entity)
                If e Is Nothing OrElse e.IsErased Then Return Nothing
                Return e
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Return Nothing
            End Try
        End Function

        Private Shared Function Holds(e As Entity, p As Point3d) As Boolean
            Try
                Dim ext = e.GeometricExtents
                Return p.X >= ext.MinPoint.X AndAlso p.X <= ext.MaxPoint.X AndAlso p.Y >= ext.MinPoint.Y AndAlso p.Y <= ext.MaxPoint.Y
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Return False
            End Try
        End Function

        Private Function OnLockedLayer(e As Entity) As Boolean
            Dim layer = DirectCast(e.LayerId.GetObject(OpenMode.ForRead), LayerTableRecord)
            Return layer.IsLocked
        End Function

#End Region

#Region "Prompts"

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Do
                Dim r = NextReply(options)
                If r Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel)
                If r = "" Then Return New PromptPointResult(PromptStatus.None)
                Dim kw = MatchKeyword(options, r)
                If kw IsNot Nothing Then Return New PromptPointResult(PromptStatus.Keyword) With {.StringResult = kw}
                Dim p = ParsePoint(r)
                If p.HasValue Then Return New PromptPointResult(PromptStatus.OK) With {.Value = p.Value}
                WriteMessage("Invalid point." & vbLf)
            Loop
        End Function

        Public Function GetCorner(options As PromptCornerOptions) As PromptPointResult
            Return GetPoint(options)
        End Function

        Public Function GetString(options As PromptStringOptions) As PromptResult
            Dim r = NextReply(options)
            If r Is Nothing Then Return New PromptResult(PromptStatus.Cancel)
            Return New PromptResult(PromptStatus.OK) With {.StringResult = r}
        End Function

        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim r = NextReply(options)
                If r Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel)
                If r = "" Then Return New PromptEntityResult(PromptStatus.None)
                Dim kw = MatchKeyword(options, r)
                If kw IsNot Nothing Then Return New PromptEntityResult(PromptStatus.Keyword) With {.StringResult = kw}
                Dim e = FindEntity(r)
                If e Is Nothing Then
                    WriteMessage("Nothing selected." & vbLf)
                ElseIf Not options.Allows(e) Then
                    WriteMessage(options.RejectMessage & vbLf)
                ElseIf Not options.AllowObjectOnLockedLayer AndAlso OnLockedLayer(e) Then
                    WriteMessage("The object is on a locked layer." & vbLf)
                Else
                    Return New PromptEntityResult(PromptStatus.OK) With {.ObjectId = e.ObjectId}
                End If
            Loop
        End Function

        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), Nothing)
        End Function

        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Return GetSelection(options, Nothing)
        End Function

        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Do
                Dim r = NextReply(options)
                If r Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
                Dim found As New List(Of Entity)
                Dim bad = False
                For Each item In r.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If item.Equals("ALL", StringComparison.OrdinalIgnoreCase) Then
                        found.AddRange(CurrentSpace())
                    Else
                        Dim e = FindEntity(item)
                        If e Is Nothing Then bad = True Else found.Add(e)
                    End If
                Next
                If bad Then
                    WriteMessage("Invalid selection." & vbLf)
                    Continue Do
                End If
                Dim kept = found.Distinct().Where(Function(e) (filter Is Nothing OrElse filter.Accepts(e)) AndAlso
                                                           Not (options.RejectObjectsOnLockedLayers AndAlso OnLockedLayer(e))).ToList()
                If kept.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
                Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(kept.Select(Function(e) e.ObjectId)))
            Loop
        End Function

        ''' <summary>The pickfirst selection (set by SetImpliedSelection).</summary>
        Public Function SelectImplied() As PromptSelectionResult
            Dim ids = _implied.Where(Function(id) Not id.IsNull AndAlso Not id.IsErased).ToList()
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Public Sub SetImpliedSelection(selectedObjects As ObjectId())
            _implied = If(selectedObjects, New ObjectId() {})
        End Sub

        ''' <summary>Runs the jig on the next reply: the point is sampled and the jig drawn there.</summary>
        Public Function Drag(jig As DrawJig) As PromptResult
            Dim prompts As New JigPrompts(Me)
            Dim s = jig.Sampler(prompts)
            Dim last = prompts.LastResult
            If last Is Nothing OrElse s = SamplerStatus.Cancel AndAlso last.Status = PromptStatus.OK Then Return New PromptResult(PromptStatus.Cancel)
            If last.Status <> PromptStatus.OK Then Return New PromptResult(last.Status)
            jig.WorldDraw(New Autodesk.AutoCAD.GraphicsInterface.WorldDraw())
            Return New PromptResult(PromptStatus.OK)
        End Function

        Friend Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            Return GetPoint(New PromptPointOptions(options.Message))
        End Function

        ''' <summary>Lets a modal window hand the drawing to the user; nothing to give back here.</summary>
        Public Function StartUserInteraction(window As Object) As EditorUserInteraction
            Return New EditorUserInteraction()
        End Function

#End Region

#Region "View"

        Public Sub Regen()
        End Sub

        Public Sub UpdateTiledViewportsFromDatabase()
        End Sub

        ''' <summary>The view of the drawing window (starts centred on the origin).</summary>
        Public Function GetCurrentView() As ViewTableRecord
            If _view Is Nothing Then _view = New ViewTableRecord() With {.Width = 100, .Height = 100, .ViewDirection = Vector3d.ZAxis}
            Dim v As New ViewTableRecord()
            CopyView(_view, v)
            Return v
        End Function

        Public Sub SetCurrentView(value As ViewTableRecord)
            If _view Is Nothing Then _view = New ViewTableRecord()
            CopyView(value, _view)
        End Sub

        Private Shared Sub CopyView(a As ViewTableRecord, b As ViewTableRecord)
            b.CenterPoint = a.CenterPoint
            b.Width = a.Width
            b.Height = a.Height
            b.Target = a.Target
            b.ViewDirection = a.ViewDirection
            b.ViewTwist = a.ViewTwist
        End Sub

        ''' <summary>Zooms to the extents of the current space (the COM ZoomExtents).</summary>
        Friend Sub ZoomToExtents()
            Dim ext As Extents3d? = Nothing
            For Each e In CurrentSpace()
                Try
                    Dim x = e.GeometricExtents
                    If ext.HasValue Then
                        Dim t = ext.Value
                        t.AddExtents(x)
                        ext = t
                    Else
                        ext = x
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
            Next
            If Not ext.HasValue Then Return
            Dim v = GetCurrentView()
            v.ViewDirection = Vector3d.ZAxis
            v.Target = Point3d.Origin
            v.ViewTwist = 0
            v.CenterPoint = New Point2d((ext.Value.MinPoint.X + ext.Value.MaxPoint.X) / 2, (ext.Value.MinPoint.Y + ext.Value.MaxPoint.Y) / 2)
            v.Width = ext.Value.MaxPoint.X - ext.Value.MinPoint.X
            v.Height = ext.Value.MaxPoint.Y - ext.Value.MinPoint.Y
            SetCurrentView(v)
        End Sub

#End Region

    End Class

    Public Class EditorUserInteraction
        Implements IDisposable
        Friend Sub New()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
