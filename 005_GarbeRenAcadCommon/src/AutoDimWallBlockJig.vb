' Previews a wall block at the cursor and returns the picked point, working like the opening jig.
' Drag calls Sampler to keep the latest cursor sample in _point and WorldDraw to draw a transient
' block reference there, and DragMe reports that point with the drag result. WorldDraw picks the
' block from the front, back, left and right wall flags, so _AdimBlks must be set before DragMe.
Imports psAutoDimBlocks
Imports GarbeRen.Acad.Common.Models
Imports System.Runtime.InteropServices

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface

Public Class AutoDimWallBlockJig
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
        ' A repeated sample returns NoChange whatever its status; otherwise _point is updated, and
        ' any non-OK status, such as Escape or an empty Enter, cancels.
        If tempPoint = _point Then
            Return SamplerStatus.NoChange
        End If

        _point = tempPoint

        If res.Status = PromptStatus.OK Then
            Return SamplerStatus.OK
        End If

        Return SamplerStatus.Cancel
    End Function
    Protected Overrides Function WorldDraw(draw As WorldDraw) As Boolean
        Dim BlkRef As Autodesk.AutoCAD.DatabaseServices.BlockReference
        ' A corner case pairs a front or back flag with a side flag; for example, WallFront and
        ' WallRight both set give csFrontRight and the Wall_FR block.
        Dim csFrontLeft As Boolean = psAutoDimBlocks.ucAutoDimBlocks.WallFront AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft
        Dim csBackLeft As Boolean = psAutoDimBlocks.ucAutoDimBlocks.WallBack AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft
        Dim csBackRight As Boolean = psAutoDimBlocks.ucAutoDimBlocks.WallBack AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight

        Dim csFrontRight As Boolean = psAutoDimBlocks.ucAutoDimBlocks.WallFront AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight
        ' Corners are tested before single sides, in the order FL, FR, BL, BR, so with front, back
        ' and left all set, Wall_FL wins. With front and back set but no side, Wall_F is used
        ' because front is checked before back.
        If csFrontLeft Then
            BlkRef = New BlockReference(_point, _AdimBlks.Wall_FL)
        ElseIf csFrontRight Then
            BlkRef = New BlockReference(_point, _AdimBlks.Wall_FR)
        ElseIf csBackLeft Then
            BlkRef = New BlockReference(_point, _AdimBlks.Wall_BL)
        ElseIf csBackRight Then
            BlkRef = New BlockReference(_point, _AdimBlks.Wall_BR)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront Then
            BlkRef = New BlockReference(_point, _AdimBlks.Wall_F)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack Then
            BlkRef = New BlockReference(_point, _AdimBlks.Wall_B)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallLeft Then
            BlkRef = New BlockReference(_point, _AdimBlks.Wall_L)
        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallRight Then
            BlkRef = New BlockReference(_point, _AdimBlks.Wall_R)
        Else
            Return False
        End If

        ' The reference is only drawn transiently and is never added to a database, so it is
        ' disposed right after drawing.
        draw.Geometry.Draw(BlkRef)
        BlkRef.Dispose()

        Return True
    End Function
End Class
