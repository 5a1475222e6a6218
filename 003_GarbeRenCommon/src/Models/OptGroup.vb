' Represents one group of options for a WPF view, with its settings held as dependency properties
' so that bindings see changes without extra notification code, and the object belongs to the
' thread that created it. The options live in OptSels. SelAllOpts pushes one selection state into
' the group and its options, subject to IsEnabled, and GetSelOpts reads the enabled, selected
' options back out. GetOptGroupFromList finds the group with the same Name in another list. Both
' constructors fill the string properties with "" and create an empty OptSels, so these methods
' can run at once.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Models
Public Class OptGroup
    Inherits DependencyObject

#Region "Properties"

    ''' <summary>
    ''' Registered without metadata, so until assigned the Boolean properties read False and the
    ''' string and reference properties read Nothing.
    ''' </summary>
    Public Shared IsLinkedProperty As DependencyProperty = DependencyProperty.Register("IsLinked", GetType(Boolean), GetType(OptGroup))
    Public Property IsLinked As Boolean
        Get
            ' Each getter returns the Object from GetValue and relies on VB's implicit conversion
            ' to the property's type.
            Return GetValue(IsLinkedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsLinkedProperty, value)
        End Set
    End Property

    Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(OptGroup))
    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Public Shared IsEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(OptGroup))
    Public Property IsEnabled As Boolean
        Get
            Return GetValue(IsEnabledProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsEnabledProperty, value)
        End Set
    End Property

    Public Shared IsVisibleProperty As DependencyProperty = DependencyProperty.Register("IsVisible", GetType(Boolean), GetType(OptGroup))
    Public Property IsVisible As Boolean
        Get
            Return GetValue(IsVisibleProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsVisibleProperty, value)
        End Set
    End Property

    Public Shared SortProperty As DependencyProperty = DependencyProperty.Register("Sort", GetType(String), GetType(OptGroup))
    Public Property Sort As String
        Get
            Return GetValue(SortProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SortProperty, value)
        End Set
    End Property

    Public Shared CodeProperty As DependencyProperty = DependencyProperty.Register("Code", GetType(String), GetType(OptGroup))
    Public Property Code As String
        Get
            Return GetValue(CodeProperty)
        End Get
        Set(ByVal value As String)
            SetValue(CodeProperty, value)
        End Set
    End Property

    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(OptGroup))
    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(NameProperty, value)
        End Set
    End Property

    Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(OptGroup))
    Public Property Rule As String
        Get
            Return GetValue(RuleProperty)
        End Get
        Set(ByVal value As String)
            SetValue(RuleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Assigning a different collection raises a dependency property change, while options added to
    ''' or removed from it are reported only by the ObservableCollection itself.
    ''' </summary>
    Public Shared OptSelsProperty As DependencyProperty = DependencyProperty.Register("OptSels", GetType(ObservableCollection(Of OptSel)), GetType(OptGroup))
    Public Property OptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(OptSelsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptSel))
            SetValue(OptSelsProperty, value)
        End Set
    End Property

    Public Shared MultiSelProperty As DependencyProperty = DependencyProperty.Register("MultiSel", GetType(Boolean), GetType(OptGroup))
    Public Property MultiSel As Boolean
        Get
            Return GetValue(MultiSelProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(MultiSelProperty, value)
        End Set
    End Property

    Public Shared RequireSelProperty As DependencyProperty = DependencyProperty.Register("RequireSel", GetType(Boolean), GetType(OptGroup))
    ''' <summary>
    ''' If true, one opt in this group MUST be selected in order to consider this as valid - depending on whether linked.
    ''' </summary>
    ''' <value>True if an option must be selected for the group to be considered valid.</value>
    ''' <returns>True if an option must be selected for the group to be considered valid.</returns>
    Public Property RequireSel As Boolean
        Get
            Return GetValue(RequireSelProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(RequireSelProperty, value)
        End Set
    End Property

    Public Shared DefaultSelProperty As DependencyProperty = DependencyProperty.Register("DefaultSel", GetType(OptSel), GetType(OptGroup))
    Public Property DefaultSel As OptSel
        Get
            ' Reads Nothing unless a value was set; only the second constructor and this setter
            ' assign it.
            Return GetValue(DefaultSelProperty)
        End Get
        Set(ByVal value As OptSel)
            ' Mono's WindowsBase refuses Nothing in SetValue; clearing the value gives the same Nothing.
            If value Is Nothing Then ClearValue(DefaultSelProperty) Else SetValue(DefaultSelProperty, value)
        End Set
    End Property

#End Region

#Region "Functions"

    Public Sub SelAllOpts(ByVal sel As Boolean)
        ' The group's own flag follows sel when the group is enabled or when sel is False, so a
        ' disabled group can be cleared but not selected; sel True on a disabled group leaves
        ' IsSelected unchanged but still selects its enabled options.
        If IsEnabled Or Not sel Then
            IsSelected = sel
        End If
        For Each tmpOptSel In OptSels
            ' Disabled options are skipped only when selecting; deselecting clears every option.
            If sel And Not tmpOptSel.IsEnabled Then
                Continue For
            End If
            tmpOptSel.IsSelected = sel
        Next
    End Sub

    Public Function GetSelOpts() As List(Of OptSel)
        Dim tmpOpts As New List(Of OptSel)
        For Each tmpOptSel In OptSels
            If tmpOptSel.IsSelected And tmpOptSel.IsEnabled Then
                tmpOpts.Add(tmpOptSel)
            End If
        Next
        ' When at least one option qualifies and Code is non-empty, a new OptSel built from the
        ' group's Code and Name is appended last; two selected options in a group with Code "G"
        ' return three entries, while with none selected the group entry is not added.
        If tmpOpts.Count > 0 AndAlso Not String.IsNullOrEmpty(Me.Code) Then
            tmpOpts.Add(New OptSel(Me.Code, Me.Name))
        End If
        Return tmpOpts
    End Function

    Public Function GetOptGroupFromList(ByVal ogList As List(Of OptGroup)) As OptGroup
        ' The match is on Name alone and the first match wins; when nothing matches, or any
        ' exception arises during the lookup, the result is Nothing.
        Dim tmpOptGroupC = From tmpOG As OptGroup In ogList Where tmpOG.Name = Me.Name
        Try
            Return tmpOptGroupC(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "New"

    ''' <summary>
    ''' RequireSel and DefaultSel are not set here, so they keep their registered defaults of False
    ''' and Nothing.
    ''' </summary>
    Public Sub New()
        Sort = ""
        Code = ""
        Name = ""
        Rule = ""
        MultiSel = False
        OptSels = New ObservableCollection(Of OptSel)
        IsEnabled = True
        IsVisible = True
    End Sub

    ''' <summary>
    ''' Code is always "" here whatever the arguments are; when def is omitted it is Nothing, which
    ''' the DefaultSel setter turns into ClearValue.
    ''' </summary>
    Public Sub New(ByVal srt As String, ByVal nm As String, ByVal rl As String, ByVal ms As Boolean, ByVal rs As Boolean, Optional ByVal def As OptSel = Nothing)
        Sort = srt
        Code = ""
        Name = nm
        Rule = rl
        MultiSel = ms
        RequireSel = rs
        DefaultSel = def
        OptSels = New ObservableCollection(Of OptSel)
        IsEnabled = True
        IsVisible = True
    End Sub

#End Region

End Class
End Namespace
