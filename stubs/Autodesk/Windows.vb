' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.Windows), written from GarbeRen's callers: the
' application and drawing windows, palette sets and the file dialog. Only WPF code shows these; they stay plain.
Namespace Autodesk.AutoCAD.Windows

    Public Class Window
        Friend Sub New()
        End Sub
        ''' <summary>No native window here.</summary>
        Public ReadOnly Property Handle As IntPtr
            Get
                Return IntPtr.Zero
            End Get
        End Property
        Public Sub Focus()
        End Sub
    End Class

    Public Class PaletteSet
        Private ReadOnly _palettes As New List(Of KeyValuePair(Of String, Object))

        Public Sub New(name As String, cmd As String, toolId As Guid)
            Me.Name = name
        End Sub

        Public Property Name As String
        Public Property Visible As Boolean

        ''' <summary>Adds a tab holding the control (a WPF visual).</summary>
        Public Sub AddVisual(name As String, control As Object)
            _palettes.Add(New KeyValuePair(Of String, Object)(name, control))
        End Sub

        ' Our code compares palette sets with = and <> (against Nothing): reference equality.
        Public Shared Operator =(a As PaletteSet, b As PaletteSet) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As PaletteSet, b As PaletteSet) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class OpenFileDialog
        <Flags>
        Public Enum OpenFileDialogFlags
            ForceDefaultFolder = &H10
            NoUrls = &H40
            AllowMultiple = &H100
            DoNotTransferRemoteFiles = &H200
        End Enum

        Private ReadOnly _dialog As New System.Windows.Forms.OpenFileDialog()

        ''' <summary>A file dialog for files of the extension, starting in the folder defaultName.</summary>
        Public Sub New(title As String, defaultName As String, extension As String, dialogName As String, flags As OpenFileDialogFlags)
            _dialog.Title = title
            _dialog.InitialDirectory = defaultName
            _dialog.Filter = extension & " files|*." & extension
            _dialog.Multiselect = (flags And OpenFileDialogFlags.AllowMultiple) <> 0
        End Sub

        Public Function ShowDialog() As System.Windows.Forms.DialogResult
            Return _dialog.ShowDialog()
        End Function

        Public Function GetFilenames() As String()
            Return _dialog.FileNames
        End Function
    End Class

    ''' <summary>The colour picker (only WPF code shows it): a plain system colour dialog.</summary>
    Public Class ColorDialog
        Public Enum ColorTabs
            ACITab = 1
        End Enum

        Public Property Color As Autodesk.AutoCAD.Colors.Color

        Public Sub SetDialogTabs(tabs As ColorTabs)
        End Sub

        Public Function ShowDialog() As System.Windows.Forms.DialogResult
            Using d As New System.Windows.Forms.ColorDialog()
                If Color IsNot Nothing Then d.Color = Color.ColorValue
                Dim r = d.ShowDialog()
                If r = System.Windows.Forms.DialogResult.OK Then Color = Autodesk.AutoCAD.Colors.Color.FromRgb(d.Color.R, d.Color.G, d.Color.B)
                Return r
            End Using
        End Function
    End Class

End Namespace
