' Stands in for the sheet-set manager library (ACSMCOMPONENTSLib): the objects of an open sheet
' set, held in memory. A new object is tied to its owner by InitNew, which gives it a handle;
' a subset or sheet is listed in its owner once InsertComponentAfter places it, a sheet view is
' listed in its sheet at InitNew.

Namespace ACSMCOMPONENTSLib

''' <summary>
''' What every object of a sheet set answers: its type name, its handle and its owner.
''' </summary>
Public MustInherit Class AcSmPersistStandIn
    Implements IAcSmComponent

    Private ReadOnly _TypeName As String
    Friend Owner As IAcSmPersist
    Friend Database As AcSmDatabaseStandIn
    Friend ObjectId As AcSmObjectIdStandIn

    Protected Sub New(ByVal typeName As String)
        _TypeName = typeName
    End Sub

    Public Overridable Sub InitNew(ByVal pOwner As IAcSmPersist)
        Owner = pOwner
        Database = CType(pOwner, AcSmPersistStandIn).Database
        ObjectId = New AcSmObjectIdStandIn(Database.NextHandle)
    End Sub

    Public Function GetTypeName() As String Implements IAcSmComponent.GetTypeName, IAcSmPersist.GetTypeName
        Return _TypeName
    End Function

    Public Function GetObjectId() As IAcSmObjectId Implements IAcSmPersist.GetObjectId
        Return ObjectId
    End Function

End Class

Public Class AcSmSubsetStandIn
    Inherits AcSmPersistStandIn
    Implements AcSmSubset

    Private _Name As String = ""
    Private ReadOnly _Components As New List(Of IAcSmComponent)

    Public Sub New()
        MyBase.New("AcSmSubset")
    End Sub

    Protected Sub New(ByVal typeName As String)
        MyBase.New(typeName)
    End Sub

    Public Function GetDatabase() As AcSmDatabase Implements IAcSmSubset.GetDatabase
        Return Database
    End Function

    Private Function GetSubsetObjectId() As IAcSmObjectId Implements IAcSmSubset.GetObjectId
        Return ObjectId
    End Function

    Public Function GetName() As String Implements IAcSmSubset.GetName
        Return _Name
    End Function

    Public Sub SetName(ByVal name As String)
        _Name = name
    End Sub

    ''' <summary>
    ''' A subset puts new sheets where its owner does.
    ''' </summary>
    Public Overridable Function GetNewSheetLocation() As IAcSmFileReference Implements IAcSmSubset.GetNewSheetLocation
        Return CType(Owner, IAcSmSubset).GetNewSheetLocation
    End Function

    Public Function GetSheetEnumerator() As IAcSmEnumComponent Implements IAcSmSubset.GetSheetEnumerator
        Return New AcSmEnumComponentStandIn(_Components.ToList)
    End Function

    ''' <summary>
    ''' With no component to follow, or one not listed here, the new one goes first.
    ''' </summary>
    Public Sub InsertComponentAfter(ByVal newSheet As IAcSmComponent, ByVal afterComp As IAcSmComponent) Implements IAcSmSubset.InsertComponentAfter
        _Components.Remove(newSheet)
        _Components.Insert(_Components.IndexOf(afterComp) + 1, newSheet)
    End Sub

    ''' <summary>
    ''' The sheet is owned here, named after its layout; it is listed once InsertComponentAfter
    ''' places it.
    ''' </summary>
    Public Function ImportSheet(ByVal pLayoutRef As AcSmAcDbLayoutReference) As AcSmSheet Implements IAcSmSubset.ImportSheet
        Dim sheet As New AcSmSheetStandIn(pLayoutRef)
        sheet.InitNew(Me)
        Return sheet
    End Function

    Public Sub RemoveSheet(ByVal sheet As AcSmSheet) Implements IAcSmSubset.RemoveSheet
        _Components.Remove(sheet)
    End Sub

End Class

''' <summary>
''' The root of a sheet set; new sheets go to the folder of its .dst file.
''' </summary>
Public Class AcSmSheetSetStandIn
    Inherits AcSmSubsetStandIn
    Implements AcSmSheetSet

    Private ReadOnly _Folder As String
    Private _NewSheetLocation As AcSmFileReferenceStandIn

    Public Sub New(ByVal folder As String)
        MyBase.New("AcSmSheetSet")
        _Folder = folder
    End Sub

    Public Overrides Sub InitNew(ByVal pOwner As IAcSmPersist)
        MyBase.InitNew(pOwner)
        _NewSheetLocation = New AcSmFileReferenceStandIn(_Folder)
        _NewSheetLocation.InitNew(Me)
    End Sub

    Public Overrides Function GetNewSheetLocation() As IAcSmFileReference
        Return _NewSheetLocation
    End Function

End Class

Public Class AcSmSheetStandIn
    Inherits AcSmPersistStandIn
    Implements AcSmSheet

    Private ReadOnly _Name As String
    Private _Number As String = ""
    Private _Title As String = ""
    Private ReadOnly _Layout As AcSmAcDbLayoutReference
    Friend ReadOnly SheetViews As New AcSmSheetViewsStandIn

    Friend Sub New(ByVal layout As AcSmAcDbLayoutReference)
        MyBase.New("AcSmSheet")
        _Layout = layout
        _Name = layout.GetName
    End Sub

    Public Function GetOwner() As IAcSmPersist Implements IAcSmSheet.GetOwner
        Return Owner
    End Function

    Public Function GetName() As String Implements IAcSmSheet.GetName
        Return _Name
    End Function

    Public Function GetNumber() As String Implements IAcSmSheet.GetNumber
        Return _Number
    End Function

    Public Sub SetNumber(ByVal num As String) Implements IAcSmSheet.SetNumber
        _Number = num
    End Sub

    Public Function GetTitle() As String Implements IAcSmSheet.GetTitle
        Return _Title
    End Function

    Public Sub SetTitle(ByVal title As String) Implements IAcSmSheet.SetTitle
        _Title = title
    End Sub

    Public Function GetLayout() As AcSmAcDbLayoutReference Implements IAcSmSheet.GetLayout
        Return _Layout
    End Function

    Public Function GetSheetViews() As AcSmSheetViews Implements IAcSmSheet.GetSheetViews
        Return SheetViews
    End Function

End Class

Public Class AcSmSheetViewsStandIn
    Implements AcSmSheetViews

    Friend ReadOnly Views As New List(Of AcSmSheetView)

    Public Function GetEnumerator() As IAcSmEnumSheetView Implements AcSmSheetViews.GetEnumerator
        Return New AcSmEnumSheetViewStandIn(Views.ToList)
    End Function

End Class

Public Class AcSmSheetViewStandIn
    Inherits AcSmPersistStandIn
    Implements AcSmSheetView

    Private _Name As String = ""
    Private _Title As String = ""

    Public Sub New()
        MyBase.New("AcSmSheetView")
    End Sub

    ''' <summary>
    ''' The view is listed in its sheet's views.
    ''' </summary>
    Public Overrides Sub InitNew(ByVal pOwner As IAcSmPersist)
        MyBase.InitNew(pOwner)
        CType(pOwner, AcSmSheetStandIn).SheetViews.Views.Add(Me)
    End Sub

    Public Sub SetName(ByVal name As String) Implements AcSmSheetView.SetName
        _Name = name
    End Sub

    Public Function GetTitle() As String Implements AcSmSheetView.GetTitle
        Return _Title
    End Function

    Public Sub SetTitle(ByVal title As String) Implements AcSmSheetView.SetTitle
        _Title = title
    End Sub

End Class

''' <summary>
''' What New AcSmAcDbLayoutReference makes: a layout of a drawing file.
''' </summary>
Public Class AcSmAcDbLayoutReferenceStandIn
    Inherits AcSmPersistStandIn
    Implements AcSmAcDbLayoutReference

    Private _FileName As String = ""
    Private _Name As String = ""

    Public Sub New()
        MyBase.New("AcSmAcDbLayoutReference")
    End Sub

    Private Sub InitNewLayoutReference(ByVal pOwner As IAcSmPersist) Implements AcSmAcDbLayoutReference.InitNew
        InitNew(pOwner)
    End Sub

    Public Function GetFileName() As String Implements IAcSmFileReference.GetFileName
        Return _FileName
    End Function

    Public Sub SetFileName(ByVal fileName As String) Implements AcSmAcDbLayoutReference.SetFileName
        _FileName = fileName
    End Sub

    Public Function GetName() As String Implements AcSmAcDbLayoutReference.GetName
        Return _Name
    End Function

    Public Sub SetName(ByVal name As String) Implements AcSmAcDbLayoutReference.SetName
        _Name = name
    End Sub

End Class

''' <summary>
''' A folder or file the sheet set points at, e.g. where new sheets go.
''' </summary>
Public Class AcSmFileReferenceStandIn
    Inherits AcSmPersistStandIn
    Implements IAcSmFileReference

    Private ReadOnly _FileName As String

    Public Sub New(ByVal fileName As String)
        MyBase.New("AcSmFileReference")
        _FileName = fileName
    End Sub

    Public Function GetFileName() As String Implements IAcSmFileReference.GetFileName
        Return _FileName
    End Function

End Class

End Namespace
