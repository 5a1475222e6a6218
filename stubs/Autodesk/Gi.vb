' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.GraphicsInterface), written from GarbeRen's callers:
' what a jig draws its preview with.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Class WorldDraw
        Friend Sub New()
        End Sub
        Public ReadOnly Property Geometry As New WorldGeometry()
    End Class

    ''' <summary>Keeps what was drawn (a preview has no screen here).</summary>
    Public Class WorldGeometry
        Friend ReadOnly Drawn As New List(Of Entity)
        Friend Sub New()
        End Sub
        Public Function Draw(value As Entity) As Boolean
            Drawn.Add(value)
            Return True
        End Function
    End Class

End Namespace
