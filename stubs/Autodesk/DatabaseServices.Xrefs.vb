' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices), written from GarbeRen's callers:
' external references and their graph, long transactions, data links, underlays and layouts.
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum XrefStatus
        NotAnXref = 0
        Resolved = 1
        Unloaded = 2
        Unreferenced = 3
        FileNotFound = 4
    End Enum

    ''' <summary>One drawing in a host's xref graph; node 0 is the host itself.</summary>
    Public Class XrefGraphNode
        Friend Sub New(btrId As ObjectId, nested As Boolean)
            BlockTableRecordId = btrId
            IsNested = nested
        End Sub
        Public ReadOnly Property BlockTableRecordId As ObjectId
        Public ReadOnly Property IsNested As Boolean
    End Class

    ''' <summary>The host drawing and the xref blocks of its block table (the stand-in keeps no nested xrefs).</summary>
    Public Class XrefGraph
        Private ReadOnly _nodes As New List(Of XrefGraphNode)

        Friend Sub New(db As Database)
            _nodes.Add(New XrefGraphNode(ObjectId.Null, False))
            For Each id In DirectCast(db.BlockTableId.Target, BlockTable)
                If DirectCast(id.Target, BlockTableRecord).IsFromExternalReference Then _nodes.Add(New XrefGraphNode(id, False))
            Next
        End Sub

        Public ReadOnly Property NumNodes As Integer
            Get
                Return _nodes.Count
            End Get
        End Property

        Public Function GetXrefNode(index As Integer) As XrefGraphNode
            Return _nodes(index)
        End Function
    End Class

    ''' <summary>An in-place edit session's set of objects (none is ever started in the stand-in).</summary>
    Public Class LongTransaction
        Inherits DBObject

        Friend _workSet As New List(Of ObjectId)

        Public Function WorkSetHas(id As ObjectId, includeErased As Boolean) As Boolean
            Return _workSet.Contains(id) AndAlso (includeErased OrElse Not id.IsErased)
        End Function
    End Class

    Public Enum UpdateDirection
        SourceToData = 1
    End Enum

    Public Enum UpdateOption
        None = 0
    End Enum

    ''' <summary>A link from the drawing to outside data, e.g. an Excel range ("file!sheet").</summary>
    Public Class DataLink
        Inherits DBObject

        Friend _dataAdapterId As String = ""
        Friend _connectionString As String = ""

        Public Property DataAdapterId As String
            Get
                Return _dataAdapterId
            End Get
            Set(value As String)
                _dataAdapterId = value
            End Set
        End Property

        Public Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = value
            End Set
        End Property
    End Class

    ''' <summary>The data links of a database.</summary>
    Public Class DataLinkManager
        Private ReadOnly _db As Database

        Friend Sub New(db As Database)
            _db = db
        End Sub

        Public Function GetDataLink() As ObjectId()
            Return _db.AllObjects.OfType(Of DataLink)().Where(Function(d) Not d.IsErased).Select(Function(d) d.ObjectId).ToArray()
        End Function

        ''' <summary>Refreshes the links from their sources; the stand-in has no data adapters, so the data stays as it is.</summary>
        Public Function Update(direction As UpdateDirection, options As UpdateOption) As Integer
            Return 0
        End Function
    End Class

    ''' <summary>A PDF underlay's definition: the file it shows.</summary>
    Public Class PdfDefinition
        Inherits DBObject

        Friend _sourceFileName As String = ""

        Public Property SourceFileName As String
            Get
                Return _sourceFileName
            End Get
            Set(value As String)
                _sourceFileName = value
            End Set
        End Property
    End Class

    ''' <summary>The working database's layouts: which one is current.</summary>
    Public NotInheritable Class LayoutManager
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As LayoutManager
            Get
                Return New LayoutManager()
            End Get
        End Property

        Public Property CurrentLayout As String
            Get
                Return HostApplicationServices.WorkingDatabase.CurrentLayoutName
            End Get
            Set(value As String)
                HostApplicationServices.WorkingDatabase.CurrentLayoutName = value
            End Set
        End Property
    End Class

End Namespace
