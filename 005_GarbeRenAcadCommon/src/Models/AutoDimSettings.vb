Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
''' <summary>
''' The auto-dimension settings of one drawing, stored by DwgTools in the named objects dictionary
''' under AutoDimSettingsDictName. Layers and DimStyles are filled only for editing.
''' </summary>
Public Class AutoDimSettings
    Inherits GarbeRen.Common.Helpers.ObjectBase

    ''' <summary>
    ''' The drawing these settings belong to, given once by the constructor.
    ''' </summary>
    Public Property Document As Document

    ''' <summary>
    ''' Raises PropertyChanged on set, as AutoDimLayer and DimStyle do. The offsets and spacings
    ''' below are plain properties and raise nothing, so a view sees their changes only when it
    ''' reads them again.
    ''' </summary>
    Private _UseAutoDims As Boolean
    Public Property UseAutoDims As Boolean
        Get
            Return _UseAutoDims
        End Get
        Set(value As Boolean)
            _UseAutoDims = value
            RaisePropertyChanged("UseAutoDims")
        End Set
    End Property

    ''' <summary>
    ''' Each instance gets its own new lists, so they are never Nothing even when they have not been
    ''' filled.
    ''' </summary>
    Public Property Layers As New ObservableCollection(Of LayerModel)
    Public Property DimStyles As New ObservableCollection(Of DimStyleModel)

    ''' <summary>
    ''' Starts as a blank LayerModel with Name "", the "no layer" entry, so AutoDimLayer.Name can be
    ''' read before any layer is chosen. DimStyle starts the same way, with an empty name.
    ''' </summary>
    Private _AutoDimLayer As New LayerModel
    Public Property AutoDimLayer As LayerModel
        Get
            Return _AutoDimLayer
        End Get
        Set(value As LayerModel)
            _AutoDimLayer = value
            RaisePropertyChanged("AutoDimLayer")
        End Set
    End Property

    Private _DimStyle As New DimStyleModel
    Public Property DimStyle As DimStyleModel
        Get
            Return _DimStyle
        End Get
        Set(value As DimStyleModel)
            _DimStyle = value
            RaisePropertyChanged("DimStyle")
        End Set
    End Property

    ''' <summary>
    ''' One offset and one spacing for each side named by AutoDimOrientation.
    ''' </summary>
    Public Property FrontOffset As Double
    Public Property BackOffset As Double
    Public Property LeftOffset As Double
    Public Property RightOffset As Double
    Public Property FrontSpacing As Double
    Public Property BackSpacing As Double
    Public Property LeftSpacing As Double
    Public Property RightSpacing As Double

    Public Sub New(doc As Document)
        Document = doc
    End Sub

End Class

''' <summary>
''' The side of the plan a run of auto dimensions is placed on.
''' </summary>
Public Enum AutoDimOrientation
    ''' <summary>
    ''' Numbered from 0 in this order: Front 0, Back 1, Left 2, Right 3.
    ''' </summary>
    Front
    Back
    Left
    Right
End Enum

''' <summary>
''' The ids of the auto-dimension marker block definitions in the working database; each is
''' created by DwgTools.CreateBlockId when the drawing lacks it.
''' </summary>
Public Class AutoDimBlocks
    Inherits GarbeRen.Common.Helpers.ObjectBase

    ''' <summary>
    ''' Wall blocks cover the four sides and the four corners; opening blocks cover only the four
    ''' sides.
    ''' </summary>
    Public Property Wall_F As ObjectId
    Public Property Wall_B As ObjectId
    Public Property Wall_L As ObjectId
    Public Property Wall_R As ObjectId
    Public Property Wall_FL As ObjectId
    Public Property Wall_FR As ObjectId
    Public Property Wall_BL As ObjectId
    Public Property Wall_BR As ObjectId
    Public Property Opening_F As ObjectId
    Public Property Opening_B As ObjectId
    Public Property Opening_L As ObjectId
    Public Property Opening_R As ObjectId

    Public Sub New(doc As Document)
        ' The document is locked for the whole run because GetOrCreateBlock may add block
        ' definitions to it. The Using block releases the lock even when a lookup or a creation
        ' throws.
        Using doc.LockDocument()
            Wall_F = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Wall_F)
            Wall_B = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Wall_B)
            Wall_L = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Wall_L)
            Wall_R = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Wall_R)
            Wall_FL = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Wall_FL)
            Wall_FR = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Wall_FR)
            Wall_BL = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Wall_BL)
            Wall_BR = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Wall_BR)
            Opening_F = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Opg_F)
            Opening_B = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Opg_B)
            Opening_L = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Opg_L)
            Opening_R = GetOrCreateBlock(GarbeRenDefaults.AutoDim_Opg_R)
        End Using
    End Sub

    Private Shared Function GetOrCreateBlock(name As String) As ObjectId
        ' A null id from GetBlockId means the name is absent. Otherwise the existing definition's
        ' id is kept and nothing is created.
        Dim id As ObjectId = DwgTools.GetBlockId(name)
        If id.IsNull Then id = DwgTools.CreateBlockId(name)
        Return id
    End Function

End Class
End Namespace
