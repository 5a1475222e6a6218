Imports System.Collections.ObjectModel

Namespace Models
''' <summary>
''' A node of the grouped option set tree. ChildGroups holds OptSetGroup nodes, one per option of
''' the grouping level, or the OptSets themselves below the last level.
''' </summary>
Public Class OptSetGroup
    Inherits Helpers.ObjectBase

    ''' <summary>
    ''' BuildOptSetTree copies lspecFile to each child group it creates, and nothing else here reads
    ''' it.
    ''' </summary>
    Public Property lspecFile As String
    Private _Name As String = ""
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
            RaisePropertyChanged("Name")
        End Set
    End Property
    Private _IsSelected As Boolean
    Public Property IsSelected() As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            _IsSelected = value
            RaisePropertyChanged("IsSelected")
        End Set
    End Property
    Private _IsExpanded As Boolean
    Public Property IsExpanded() As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(ByVal value As Boolean)
            _IsExpanded = value
            RaisePropertyChanged("IsExpanded")
        End Set
    End Property
    ''' <summary>
    ''' ChildGroups is typed Object because it holds groups or sets. SelAllSets casts every
    ''' non-group child to OptSet, so any other type in it throws InvalidCastException.
    ''' </summary>
    Private _ChildGroups As New ObservableCollection(Of Object)
    Public Property ChildGroups() As ObservableCollection(Of Object)
        Get
            Return _ChildGroups
        End Get
        Set(ByVal value As ObservableCollection(Of Object))
            _ChildGroups = value
            RaisePropertyChanged("ChildGroups")
        End Set
    End Property

#Region "Methods"
    ''' <summary>
    ''' Groups the sets by the name of their option in each level's group (levels match by group
    ''' Name); with no levels the sets are the children. New groups start with IsSelected = sel.
    ''' </summary>
    Public Sub BuildOptSetTree(ByVal sets As List(Of OptSet), ByVal levels As List(Of OptGroup), ByVal sel As Boolean)
        Dim children As New ObservableCollection(Of Object)
        ' The recursion stops here: each call uses up one level, so the tree depth is levels.Count
        ' plus the layer of sets.
        If levels.Count < 1 Then
            For Each ost As OptSet In sets
                children.Add(ost)
            Next
        Else
            Dim levelName As String = levels(0).Name
            ' Sets with no option in this level's group get the key "", which sorts first. Take
            ' levels Bedrooms then Garage, with sets A {3BR, G1}, B {3BR, G2} and C {4BR}. This
            ' builds "3BR", holding "G1" with A and "G2" with B, and "4BR", holding "" with C.
            For Each grp In sets.GroupBy(Function(ost) LevelOptName(ost, levelName)).OrderBy(Function(g) g.Key)
                Dim osg As New OptSetGroup With {.lspecFile = lspecFile, .Name = grp.Key, .IsSelected = sel}
                ' Skip(1).ToList builds a new list, so the caller's levels list is not changed.
                osg.BuildOptSetTree(grp.ToList, levels.Skip(1).ToList, sel)
                children.Add(osg)
            Next
        End If
        ' The children are swapped in with one assignment, which raises a single PropertyChanged
        ' instead of one change per item.
        ChildGroups = children
    End Sub

    Private Shared Function LevelOptName(ByVal ost As OptSet, ByVal levelName As String) As String
        ' If a set holds several options of the level's group, only the first counts. Selections
        ' whose OptGroup is Nothing are ignored.
        Dim os As OptSel = ost.OptSels.FirstOrDefault(Function(s) s.OptGroup IsNot Nothing AndAlso s.OptGroup.Name = levelName)
        If os Is Nothing Then Return ""
        Return os.Name
    End Function

    ''' <summary>
    ''' This node and every group and set below it end with the same value.
    ''' </summary>
    Public Sub SelAllSets(ByVal sel As Boolean)
        IsSelected = sel
        For Each child In ChildGroups
            If TypeOf child Is OptSetGroup Then
                CType(child, OptSetGroup).SelAllSets(sel)
            Else
                CType(child, OptSet).IsSelected = sel
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only groups are visited, because sets have no IsExpanded.
    ''' </summary>
    Public Sub ExpandAllSets(ByVal expand As Boolean)
        IsExpanded = expand
        For Each osg In ChildGroups.OfType(Of OptSetGroup)()
            osg.ExpandAllSets(expand)
        Next
    End Sub

    Public Function GetSelectedOptSets() As List(Of OptSet)
        ' Only the sets' own flags count, and a group's IsSelected is ignored. The result lists
        ' this node's selected sets first, then each child group's sets, depth-first in
        ' ChildGroups order.
        Dim result As List(Of OptSet) = ChildGroups.OfType(Of OptSet)().Where(Function(ost) ost.IsSelected).ToList
        For Each osg In ChildGroups.OfType(Of OptSetGroup)()
            result.AddRange(osg.GetSelectedOptSets())
        Next
        Return result
    End Function
#End Region

    Public Sub New()
        MyBase.New()
    End Sub
End Class
End Namespace
