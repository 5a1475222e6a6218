Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
''' <summary>
''' The blocks of one drawing that may be marked for solving (DwgTools.GetSolveBlocks/SaveSolveBlocks).
''' </summary>
Public Class SolveBlockSettings
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property Document As Document
    Public Property SolveBlocks As New ObservableCollection(Of SolveBlock)

    Public Sub New(doc As Document)
        Document = doc
    End Sub

End Class

''' <summary>
''' A block definition and whether its contents are solved like model space.
''' </summary>
Public Class SolveBlock
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property BlockTableRecord As BlockTableRecord

    Private _IsSolveBlock As Boolean
    Public Property IsSolveBlock As Boolean
        Get
            Return _IsSolveBlock
        End Get
        Set(value As Boolean)
            _IsSolveBlock = value
            RaisePropertyChanged("IsSolveBlock")
        End Set
    End Property

    Public Sub New(btr As BlockTableRecord, isSolveBlock As Boolean)
        BlockTableRecord = btr
        _IsSolveBlock = isSolveBlock
    End Sub

End Class
End Namespace
