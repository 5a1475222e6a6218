' Previews an opening block at the cursor and returns the picked point. DragMe passes the jig to
' the editor's Drag, which calls Sampler to store each cursor sample in _point and WorldDraw to
' draw a transient block reference there. DragMe then hands back the last _point together with the
' drag result. _AdimBlks must be set before DragMe, since WorldDraw reads its block ids.
Imports psAutoDimBlocks
Imports GarbeRen.Acad.Common.Models
Imports System.Runtime.InteropServices

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface

Public Class AutoDimOpeningBlockJig
    Inherits DrawJig

    Public _point As Autodesk.AutoCAD.Geometry.Point3d
    Public _AdimBlks As AutoDimBlocks 'AutoDimBlocks
    Public Function DragMe(ByRef o_pnt As Point3d) As PromptResult
        Dim ed As Editor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor

        Dim dr As PromptResult = ed.Drag(Me)
        o_pnt = _point
        Return dr

    End Function
    Protected Overrides Function Sampler(prompts As JigPrompts) As SamplerStatus

        Dim jigOpts As New JigPromptPointOptions()

        jigOpts.UserInputControls = (UserInputControls.Accept3dCoordinates _
            Or UserInputControls.NullResponseAccepted)

        jigOpts.Message = "Specify insertion point:"

        Dim res As PromptPointResult = prompts.AcquirePoint(jigOpts)
        Dim tempPoint As Point3d = res.Value
        ' An unchanged point returns NoChange before the status is tested, so the preview is not
        ' redrawn.
        If tempPoint = _point Then
            Return SamplerStatus.NoChange
        End If

        _point = tempPoint

        ' Escape or a bare Enter (allowed by NullResponseAccepted) ends the drag as Cancel, after
        ' _point has already been updated.
        If res.Status = PromptStatus.OK Then
            Return SamplerStatus.OK
        End If

        Return SamplerStatus.Cancel
    End Function
    Protected Overrides Function WorldDraw(draw As WorldDraw) As Boolean
        Dim BlkRef As Autodesk.AutoCAD.DatabaseServices.BlockReference
        ' The first set flag wins, in the order front, back, left, right; with no flag set,
        ' nothing is drawn.
        If psAutoDimBlocks.ucAutoDimBlocks.OpeningFront Then
            BlkRef = New BlockReference(_point, _AdimBlks.Opening_F)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningBack Then
            BlkRef = New BlockReference(_point, _AdimBlks.Opening_B)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningLeft Then
            BlkRef = New BlockReference(_point, _AdimBlks.Opening_L)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningRight Then
            BlkRef = New BlockReference(_point, _AdimBlks.Opening_R)
        Else
            Return False
        End If

        draw.Geometry.Draw(BlkRef)
        BlkRef.Dispose()

        Return True
    End Function

End Class
