' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.Internal), written from GarbeRen's callers.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.Internal

    Public NotInheritable Class Utils
        Private Sub New()
        End Sub

        ''' <summary>Makes the objects the active drawing's pickfirst selection.</summary>
        Public Shared Sub SelectObjects(ids As ObjectId())
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.SetImpliedSelection(ids)
        End Sub

        ''' <summary>Shows the command prompt again.</summary>
        Public Shared Sub PostCommandPrompt()
            Dim doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing Then doc.Editor.WriteMessage(vbLf & "Command: ")
        End Sub
    End Class

End Namespace
