Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
''' <summary>
''' One property of an entity as DwgTools.GetPropListByEntity lists it: its name and current value
''' as text, and what kind of property it is. An object id property also carries its value and the
''' allowed choices as ObjectIdModels; a dynamic block property its allowed values.
''' </summary>
Public Class PropertyModel
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property Name As String

    Private _Value As String
    Public Property Value As String
        Get
            Return _Value
        End Get
        Set(value As String)
            _Value = value
            RaisePropertyChanged("Value")
        End Set
    End Property

    Public Property IsObjectId As Boolean
    Public Property IsColor As Boolean
    Public Property IsDynamicBlockProperty As Boolean
    Public Property IsAttribute As Boolean
    Public Property ValueAsObjectIdModel As ObjectIdModel
    Public Property AllowedObjectIdModels As New ObservableCollection(Of ObjectIdModel)
    Public Property AllowedValues As New ObservableCollection(Of String)

    Public Sub New(name As String, Optional value As String = "", Optional isDynamicBlockProperty As Boolean = False, Optional isAttribute As Boolean = False)
        Me.Name = name
        _Value = value
        Me.IsDynamicBlockProperty = isDynamicBlockProperty
        Me.IsAttribute = isAttribute
    End Sub

End Class

''' <summary>
''' A database object offered as a property value, by id and display name.
''' </summary>
Public Class ObjectIdModel
    Inherits GarbeRen.Common.Helpers.ObjectBase

    Public Property ObjectId As ObjectId
    Public Property Name As String

    Public Sub New(id As ObjectId, name As String)
        ObjectId = id
        Me.Name = name
    End Sub

End Class
End Namespace
