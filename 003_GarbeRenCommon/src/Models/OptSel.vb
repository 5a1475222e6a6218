' Describes one option selection as bindable dependency properties: its code, name, rule text,
' abbreviation, owning OptGroup and several flags. The constructors start IsEnabled and IsVisible
' at True and set the strings to empty text unless values are passed in. GetOptSelFromList looks
' up the matching entry in a list of groups, first by group name and then by code.
Imports System.Windows

Namespace Models
Public Class OptSel : Inherits DependencyObject
    ''' <summary>
    ''' The Boolean registrations give no default, so IsLinked, IsSelected and IsDefault stay False
    ''' unless set; no constructor sets the first two.
    ''' </summary>
    Public Shared IsLinkedProperty As DependencyProperty = DependencyProperty.Register("IsLinked", GetType(Boolean), GetType(OptSel))
    Public Property IsLinked As Boolean
        Get
            Return GetValue(IsLinkedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsLinkedProperty, value)
        End Set
    End Property

    Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(OptSel))
    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Public Shared IsEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(OptSel))
    Public Property IsEnabled As Boolean
        Get
            Return GetValue(IsEnabledProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsEnabledProperty, value)
        End Set
    End Property

    Public Shared IsVisibleProperty As DependencyProperty = DependencyProperty.Register("IsVisible", GetType(Boolean), GetType(OptSel))
    Public Property IsVisible As Boolean
        Get
            Return GetValue(IsVisibleProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsVisibleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing unless a group is passed in. GetOptSelFromList reads this group's Name, so it
    ''' must be set before that call.
    ''' </summary>
    Public Shared OptGroupProperty As DependencyProperty = DependencyProperty.Register("OptGroup", GetType(OptGroup), GetType(OptSel))
    Public Property OptGroup As OptGroup
        Get
            Return GetValue(OptGroupProperty)
        End Get
        Set(value As OptGroup)
            ' Mono's WindowsBase refuses Nothing in SetValue; clearing the value gives the same Nothing.
            If value Is Nothing Then ClearValue(OptGroupProperty) Else SetValue(OptGroupProperty, value)
        End Set
    End Property

    Public Shared IsDefaultProperty As DependencyProperty = DependencyProperty.Register("IsDefault", GetType(Boolean), GetType(OptSel))
    Public Property IsDefault As Boolean
        Get
            Return GetValue(IsDefaultProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsDefaultProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Code is the key that GetOptSelFromList compares and that OptRule passes to its lookups.
    ''' </summary>
    Public Shared CodeProperty As DependencyProperty = DependencyProperty.Register("Code", GetType(String), GetType(OptSel))
    Public Property Code As String
        Get
            Return GetValue(CodeProperty)
        End Get
        Set(value As String)
            SetValue(CodeProperty, value)
        End Set
    End Property

    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(OptSel))
    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(value As String)
            SetValue(NameProperty, value)
        End Set
    End Property

    Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(OptSel))
    Public Property Rule As String
        Get
            Return GetValue(RuleProperty)
        End Get
        Set(value As String)
            SetValue(RuleProperty, value)
        End Set
    End Property

    Public Shared AbbrProperty As DependencyProperty = DependencyProperty.Register("Abbr", GetType(String), GetType(OptSel))
    Public Property Abbr As String
        Get
            Return GetValue(AbbrProperty)
        End Get
        Set(value As String)
            SetValue(AbbrProperty, value)
        End Set
    End Property

    Public Shared IncludeAllOptSetsProperty As DependencyProperty = DependencyProperty.Register("IncludeAllOptSets", GetType(Boolean), GetType(OptSel))
    Public Property IncludeAllOptSets As Boolean
        Get
            Return GetValue(IncludeAllOptSetsProperty)
        End Get
        Set(value As Boolean)
            SetValue(IncludeAllOptSetsProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Walks the groups in list order. Within every group whose Name equals this selection's group
    ''' Name, it returns the first entry with an equal Code, and Nothing if no pair matches. For
    ''' example, with groups G1 holding A and B and G2 holding A, a selection in G2 with code A
    ''' returns G2's A, not G1's.
    ''' </summary>
    Public Function GetOptSelFromList(ByVal ogList As List(Of OptGroup)) As OptSel
        For Each og As OptGroup In ogList
            If og.Name = Me.OptGroup.Name Then
                For Each osl As OptSel In og.OptSels
                    If osl.Code = Code Then
                        Return osl
                    End If
                Next
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Strings start empty and the selection is enabled and visible, with no group and IsDefault
    ''' False.
    ''' </summary>
    Public Sub New()
        Code = ""
        Name = ""
        Rule = ""
        Abbr = ""
        IsEnabled = True
        IsVisible = True
    End Sub

    ''' <summary>
    ''' OptRule uses this form for bare codes. The name defaults to empty text and no group is
    ''' attached.
    ''' </summary>
    Public Sub New(ByVal _code As String, Optional ByVal _name As String = "")
        Code = _code
        Name = _name
        Rule = ""
        Abbr = ""
        IsEnabled = True
        IsVisible = True
    End Sub

    ''' <summary>
    ''' Passing Nothing for og goes through the OptGroup setter, which clears the value instead of
    ''' setting it.
    ''' </summary>
    Public Sub New(ByVal cd As String, ByVal nm As String, ByVal rl As String, ByVal abr As String, ByVal def As Boolean, Optional ByVal og As OptGroup = Nothing)
        Code = cd
        Name = nm
        Rule = rl
        Abbr = abr
        IsDefault = def
        OptGroup = og
        IsEnabled = True
        IsVisible = True
    End Sub
End Class
End Namespace
