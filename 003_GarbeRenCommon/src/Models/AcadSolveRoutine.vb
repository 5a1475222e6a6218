' Holds one configurable solve routine as WPF dependency properties: when it fires (Trigger), what
' it does (Action, whose only member is ExecuteCommand, with ActionString as its text), an
' optional Rule string, an enabled flag, a post-mirror flag and a GUID string. A change callback
' on Trigger ties the two flags together by resetting ExecutePostMirror to False whenever Trigger
' takes any value other than PostDrawing. That callback runs only on Trigger changes, so the order
' in which a constructor assigns properties decides what ExecutePostMirror ends up holding.
Imports System.Windows
Namespace Models
Public Class AcadSolveRoutine
    Inherits DependencyObject

    ''' <summary>
    ''' Numbered from 1, so the registered default of 0 names no member until a constructor assigns
    ''' Trigger.
    ''' </summary>
    Public Enum SolveRoutineTrigger
        PreProject = 1
        PreDrawing = 2
        PostDrawing = 3
        PostProject = 4
    End Enum
    Public Enum SolveRoutineAction
        ExecuteCommand = 1
    End Enum
    ''' <summary>
    ''' WPF calls OnTriggerPropertyChanged only when the stored value actually changes; setting
    ''' PreProject over the default 0 in the parameterless constructor fires it once.
    ''' </summary>
    Public Shared TriggerProperty As DependencyProperty = DependencyProperty.Register("Trigger", GetType(SolveRoutineTrigger), GetType(AcadSolveRoutine), New FrameworkPropertyMetadata(AddressOf OnTriggerPropertyChanged))
    Public Shared ActionProperty As DependencyProperty = DependencyProperty.Register("Action", GetType(SolveRoutineAction), GetType(AcadSolveRoutine))
    Public Shared ActionStringProperty As DependencyProperty = DependencyProperty.Register("ActionString", GetType(String), GetType(AcadSolveRoutine))
    Public Shared ExecutePostMirrorProperty As DependencyProperty = DependencyProperty.Register("ExecutePostMirror", GetType(Boolean), GetType(AcadSolveRoutine))
    Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(AcadSolveRoutine))
    Public Shared IsEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(AcadSolveRoutine))
    Public Shared GUIDProperty As DependencyProperty = DependencyProperty.Register("GUID", GetType(String), GetType(AcadSolveRoutine))

    Public Property Trigger() As SolveRoutineTrigger
        Get
            Return GetValue(TriggerProperty)
        End Get
        Set(ByVal value As SolveRoutineTrigger)
            SetValue(TriggerProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The property is registered for this owner type, so d is an AcadSolveRoutine and the
    ''' assignment narrows it without a cast.
    ''' </summary>
    Private Shared Sub OnTriggerPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim routine As AcadSolveRoutine = d
        ' Reads the new value back through the property, which at this point equals e.NewValue.
        If routine.Trigger <> SolveRoutineTrigger.PostDrawing Then
            routine.ExecutePostMirror = False
        End If
    End Sub

    Public Property Action() As SolveRoutineAction
        Get
            Return GetValue(ActionProperty)
        End Get
        Set(ByVal value As SolveRoutineAction)
            SetValue(ActionProperty, value)
        End Set
    End Property

    Public Property ActionString() As String
        Get
            Return GetValue(ActionStringProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ActionStringProperty, value)
        End Set
    End Property

    Public Property ExecutePostMirror() As Boolean
        Get
            Return GetValue(ExecutePostMirrorProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ExecutePostMirrorProperty, value)
        End Set
    End Property

    Public Property Rule() As String
        Get
            Return GetValue(RuleProperty)
        End Get
        Set(ByVal value As String)
            SetValue(RuleProperty, value)
        End Set
    End Property

    Public Property IsEnabled() As Boolean
        Get
            Return GetValue(IsEnabledProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsEnabledProperty, value)
        End Set
    End Property

    Public Property GUID() As String
        Get
            Return GetValue(GUIDProperty)
        End Get
        Set(ByVal value As String)
            SetValue(GUIDProperty, value)
        End Set
    End Property

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' Trigger is assigned while ExecutePostMirror is still at its Boolean default of False, so
        ' the callback's reset changes nothing here.
        Trigger = SolveRoutineTrigger.PreProject
        Action = SolveRoutineAction.ExecuteCommand
        ActionString = ""
        Rule = ""
        IsEnabled = True
        ' Each routine made this way gets a fresh GUID in its standard hyphenated string form.
        GUID = System.Guid.NewGuid.ToString
    End Sub
    ''' <summary>
    ''' Takes the identifier as given, with no new GUID generated.
    ''' </summary>
    Public Sub New(ByVal trg As SolveRoutineTrigger, act As SolveRoutineAction, actString As String, _ExecutePostMirror As Boolean, rl As String, enab As Boolean, id As String)
        Trigger = trg
        Action = act
        ActionString = actString
        ' Runs after Trigger is set, so the passed value is kept whatever the trigger; the
        ' callback's reset only applies to later Trigger changes.
        ExecutePostMirror = _ExecutePostMirror
        Rule = rl
        IsEnabled = enab
        GUID = id
    End Sub
#End Region

End Class
End Namespace
