' Models one token of a rule as WPF dependency properties: its display text, its kind (option
' selection, operator, negation or parenthesis), an optional OptSel and an IsTmp flag. The
' parameterized constructor sets all four, with IsTmp always False.
Imports System.Windows
Namespace Models
Public Class RulePart
    Inherits DependencyObject

    ''' <summary>
    ''' OptSel is 1, so Oper is 2, Neg 3, OpenParen 4 and CloseParen 5; the unset default 0 names no
    ''' member.
    ''' </summary>
    Public Enum RulePartType
        OptSel = 1
        [Oper]
        Neg
        OpenParen
        CloseParen
    End Enum
    Public Shared DisplayTextProperty As DependencyProperty = DependencyProperty.Register("DisplayText", GetType(String), GetType(RulePart))
    Public Shared OptSelProperty As DependencyProperty = DependencyProperty.Register("OptSel", GetType(OptSel), GetType(RulePart))
    Public Shared PartTypeProperty As DependencyProperty = DependencyProperty.Register("PartType", GetType(RulePartType), GetType(RulePart))
    Public Shared IsTmpProperty As DependencyProperty = DependencyProperty.Register("IsTmp", GetType(Boolean), GetType(RulePart))

    Public Property DisplayText() As String
        Get
            Return GetValue(DisplayTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DisplayTextProperty, value)
        End Set
    End Property
    Public Property OptSel() As OptSel
        Get
            Return GetValue(OptSelProperty)
        End Get
        Set(ByVal value As OptSel)
            SetValue(OptSelProperty, value)
        End Set
    End Property
    Public Property PartType() As RulePartType
        Get
            Return GetValue(PartTypeProperty)
        End Get
        Set(ByVal value As RulePartType)
            SetValue(PartTypeProperty, value)
        End Set
    End Property
    Public Property IsTmp() As Boolean
        Get
            Return GetValue(IsTmpProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsTmpProperty, value)
        End Set
    End Property

#Region "Constructors"
    ''' <summary>
    ''' Leaves every property at its registered default: Nothing for DisplayText and OptSel, 0 for
    ''' PartType, False for IsTmp.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' os defaults to Nothing, so parts of any kind can be built without an OptSel.
    ''' </summary>
    Public Sub New(dt As String, rpt As RulePartType, Optional os As OptSel = Nothing)
        MyBase.New()
        DisplayText = dt
        PartType = rpt
        ' Me. is needed because OptSel is both this property's name and its type's name.
        Me.OptSel = os
        IsTmp = False
    End Sub
#End Region

End Class
End Namespace
