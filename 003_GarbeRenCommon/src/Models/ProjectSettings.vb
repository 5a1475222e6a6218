' Holds per-project options as WPF dependency properties: whether the plan is rotated, two numeric
' limits used for centre labels and grouped labels, whether warnings without resolutions are
' ignored, whether drawings are exported, an XrayDatabase string and whether linked drawings
' reload after a solve. The two constructors give different defaults: the parameterless one sets
' IgnoreWarningsWithoutResolutions to False and leaves both numbers at 0.0, while the other
' requires the numbers and defaults that flag to True. ExportDrawings is not assigned by either
' constructor and starts False.
Imports System.Windows
Namespace Models
Public Class ProjectSettings
    Inherits DependencyObject
    Public Shared ReadOnly IsRotatedPlanProperty As DependencyProperty = DependencyProperty.Register("IsRotatedPlan", GetType(Boolean), GetType(ProjectSettings))
    ''' <summary>
    ''' Registered without metadata, so it holds 0.0 until set; the parameterless constructor leaves
    ''' it there.
    ''' </summary>
    Public Shared CenterLabelMaxObjectExtentsProperty As DependencyProperty = DependencyProperty.Register("CenterLabelMaxObjectExtents", GetType(Double), GetType(ProjectSettings))
    ''' <summary>
    ''' Also 0.0 until set; only the second constructor assigns it.
    ''' </summary>
    Public Shared GroupLabelsMaxObjectDistanceProperty As DependencyProperty = DependencyProperty.Register("GroupLabelsMaxObjectDistance", GetType(Double), GetType(ProjectSettings))
    Public Shared ReadOnly IgnoreWarningsWithoutResolutionsProperty As DependencyProperty = DependencyProperty.Register("IgnoreWarningsWithoutResolutions", GetType(Boolean), GetType(ProjectSettings))
    ''' <summary>
    ''' No constructor assigns this, so every new instance starts with False.
    ''' </summary>
    Public Shared ReadOnly ExportDrawingsProperty As DependencyProperty = DependencyProperty.Register("ExportDrawings", GetType(Boolean), GetType(ProjectSettings))
    Public Shared ReadOnly XrayDatabaseProperty As DependencyProperty = DependencyProperty.Register("XrayDatabase", GetType(String), GetType(ProjectSettings))
    Public Shared ReadOnly ReloadLinkedDrawingsAfterSolveProperty As DependencyProperty = DependencyProperty.Register("ReloadLinkedDrawingsAfterSolve", GetType(Boolean), GetType(ProjectSettings))

    Public Property IsRotatedPlan() As Boolean
        Get
            Return GetValue(IsRotatedPlanProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsRotatedPlanProperty, value)
        End Set
    End Property
    Public Property CenterLabelMaxObjectExtents() As Double
        Get
            Return GetValue(CenterLabelMaxObjectExtentsProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(CenterLabelMaxObjectExtentsProperty, value)
        End Set
    End Property
    Public Property GroupLabelsMaxObjectDistance() As Double
        Get
            Return GetValue(GroupLabelsMaxObjectDistanceProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(GroupLabelsMaxObjectDistanceProperty, value)
        End Set
    End Property
    Public Property IgnoreWarningsWithoutResolutions() As Boolean
        Get
            Return GetValue(IgnoreWarningsWithoutResolutionsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IgnoreWarningsWithoutResolutionsProperty, value)
        End Set
    End Property
    Public Property ExportDrawings() As Boolean
        Get
            Return GetValue(ExportDrawingsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ExportDrawingsProperty, value)
        End Set
    End Property
    Public Property XrayDatabase() As String
        Get
            Return GetValue(XrayDatabaseProperty)
        End Get
        Set(ByVal value As String)
            SetValue(XrayDatabaseProperty, value)
        End Set
    End Property
    Public Property ReloadLinkedDrawingsAfterSolve() As Boolean
        Get
            Return GetValue(ReloadLinkedDrawingsAfterSolveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ReloadLinkedDrawingsAfterSolveProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Assigns only the flags and string; both Double limits stay at 0.0.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        IsRotatedPlan = False
        IgnoreWarningsWithoutResolutions = False
        XrayDatabase = ""
        ' Set explicitly because the registered Boolean default would otherwise be False.
        ReloadLinkedDrawingsAfterSolve = True
    End Sub
    ''' <summary>
    ''' Only the first three arguments are required; for example New(True, 2.5, 10.0) yields
    ''' IgnoreWarningsWithoutResolutions True, XrayDatabase "" and reload True.
    ''' </summary>
    Public Sub New(_RotPlan As Boolean, _CtrLblMaxObjExts As Double, _GrpLblsMaxObjDist As Double, Optional _IgnoreWarningsWithoutRes As Boolean = True, Optional _XrayDatabase As String = "", Optional _ReloadLinkedDrawingsAfterSolve As Boolean = True)
        MyBase.New()
        IsRotatedPlan = _RotPlan
        CenterLabelMaxObjectExtents = _CtrLblMaxObjExts
        GroupLabelsMaxObjectDistance = _GrpLblsMaxObjDist
        IgnoreWarningsWithoutResolutions = _IgnoreWarningsWithoutRes
        XrayDatabase = _XrayDatabase
        ReloadLinkedDrawingsAfterSolve = _ReloadLinkedDrawingsAfterSolve
    End Sub
End Class
End Namespace
