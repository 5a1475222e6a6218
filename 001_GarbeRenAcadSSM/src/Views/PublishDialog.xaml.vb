Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.SSM.Models

Namespace Views
''' <summary>
''' Where and how to publish the given sheets. After ShowDialog returns True, the caller reads the
''' location, name, output format and the server choice.
''' </summary>
Public Class PublishDialog
    Inherits Window

    ''' <summary>
    ''' Registered without metadata, so the strings start as Nothing and the Booleans as False until
    ''' the dialog's bindings or the constructor set them.
    ''' </summary>
    Public Shared ReadOnly PublishLocationProperty As DependencyProperty = _
        DependencyProperty.Register("PublishLocation", GetType(String), _
        GetType(PublishDialog))

    Public Shared ReadOnly PublishNameProperty As DependencyProperty = _
        DependencyProperty.Register("PublishName", GetType(String), _
        GetType(PublishDialog))

    Public Shared ReadOnly NotifyEmailAddressProperty As DependencyProperty = _
        DependencyProperty.Register("NotifyEmailAddress", GetType(String), _
        GetType(PublishDialog))

    ''' <summary>
    ''' All three output flags are False at start, so OK stays disabled until the user ticks at
    ''' least one format.
    ''' </summary>
    Public Shared ReadOnly OutputDWFProperty As DependencyProperty = _
        DependencyProperty.Register("OutputDWF", GetType(Boolean), _
        GetType(PublishDialog))

    Public Shared ReadOnly OutputDWFxProperty As DependencyProperty = _
        DependencyProperty.Register("OutputDWFx", GetType(Boolean), _
        GetType(PublishDialog))

    Public Shared ReadOnly OutputPDFProperty As DependencyProperty = _
        DependencyProperty.Register("OutputPDF", GetType(Boolean), _
        GetType(PublishDialog))

    Public Shared ReadOnly PublishOnServerProperty As DependencyProperty = _
        DependencyProperty.Register("PublishOnServer", GetType(Boolean), _
        GetType(PublishDialog))

    ''' <summary>
    ''' The wrappers only pass to GetValue and SetValue. WPF bindings write the dependency property
    ''' directly, so logic added to a wrapper's setter would not run for edits made in the dialog.
    ''' </summary>
    Public Property PublishLocation() As String
        Get
            ' GetValue returns Object, which is converted to the property's type on return.
            Return GetValue(PublishLocationProperty)
        End Get
        Set(ByVal value As String)
            SetValue(PublishLocationProperty, value)
        End Set
    End Property

    Public Property PublishName() As String
        Get
            Return GetValue(PublishNameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(PublishNameProperty, value)
        End Set
    End Property

    Public Property NotifyEmailAddress() As String
        Get
            Return GetValue(NotifyEmailAddressProperty)
        End Get
        Set(ByVal value As String)
            SetValue(NotifyEmailAddressProperty, value)
        End Set
    End Property

    Public Property OutputDWF() As Boolean
        Get
            Return GetValue(OutputDWFProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(OutputDWFProperty, value)
        End Set
    End Property

    Public Property OutputDWFx() As Boolean
        Get
            Return GetValue(OutputDWFxProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(OutputDWFxProperty, value)
        End Set
    End Property

    Public Property OutputPDF() As Boolean
        Get
            Return GetValue(OutputPDFProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(OutputPDFProperty, value)
        End Set
    End Property

    Public Property PublishOnServer() As Boolean
        Get
            Return GetValue(PublishOnServerProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(PublishOnServerProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A plain property with no change notification. It is set in the constructor before
    ''' DataContext, so bindings already see it.
    ''' </summary>
    Public Property Sheets As List(Of SheetModel)

    ''' <summary>
    ''' Each read builds a new RelayCommand; the button binding reads it when DataContext is set.
    ''' </summary>
    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' The caller picks the plot format from the output flags, so one of them must be set.
    ''' </summary>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Or on Booleans evaluates all three flags; for example, only PDF ticked gives False Or
        ' False Or True = True.
        Return OutputDWF Or OutputDWFx Or OutputPDF
    End Function

    Private Sub OkCommand_Execute(ByVal obj As Object)
        ' Only this path sets DialogResult, so only OK makes ShowDialog return True.
        Me.DialogResult = True
        Close()
    End Sub

    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute)
        End Get
    End Property

    Private Sub CancelCommand_Execute(ByVal obj As Object)
        ' Closes without setting DialogResult, so ShowDialog returns False.
        Close()
    End Sub

    ''' <summary>
    ''' shts is kept by reference, so the dialog works on the caller's own list.
    ''' </summary>
    Public Sub New(ByVal shts As List(Of SheetModel))
        Me.InitializeComponent()
        Sheets = shts
        ' The dispatch note writes the address as an attribute, which cannot be Nothing.
        NotifyEmailAddress = ""
        ' Set last, so the bindings resolve against the dialog itself once Sheets and
        ' NotifyEmailAddress already hold their values.
        Me.DataContext = Me
    End Sub
End Class
End Namespace
