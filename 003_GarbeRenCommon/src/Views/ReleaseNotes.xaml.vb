Imports System.Windows

Namespace Views

''' <summary>
''' Interaction logic for ReleaseNotes.xaml
''' </summary>
Partial Public Class ReleaseNotes

#Region " Declarations "

    ''' <summary>
    ''' The window Title binds to this through the DataContext set in the constructor.
    ''' </summary>
    Public Shared ReadOnly ProductTitleProperty As DependencyProperty = DependencyProperty.Register("ProductTitle", GetType(String), GetType(ReleaseNotes))

#End Region

#Region " Properties "

    Public Property ProductTitle() As String
        Get
            Return CStr(GetValue(ProductTitleProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ProductTitleProperty, value)
        End Set
    End Property


#End Region

#Region " Constructors "

    ''' <summary>
    ''' Constructs an instance; Sets the title so that it can be displayed.
    ''' </summary>
    Public Sub New(ByVal _title As String, ByVal _notes As String)
        InitializeComponent()
        Me.ProductTitle = _title

        'this becomes the Window's life-time storage for the release notes!
        If Not String.IsNullOrEmpty(_notes) Then
            ' The notes are rendered as HTML. Null or empty notes are skipped and leave the
            ' browser blank.
            Me.wb.NavigateToString(_notes)
        End If

        ' The Title binding resolves against this window's own properties.
        Me.DataContext = Me
    End Sub

#End Region

End Class

End Namespace
