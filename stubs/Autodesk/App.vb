' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.ApplicationServices and .Core), written from GarbeRen's
' callers: the application with its documents, system variables from a table, the events the plug-in
' subscribes to, partial menus, modal windows and the late-bound COM application.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public Class Application

        Protected Sub New()
        End Sub

        Private Shared ReadOnly _documents As New DocumentCollection()
        Private Shared ReadOnly _mainWindow As New Autodesk.AutoCAD.Windows.Window()
        Private Shared ReadOnly _ltm As New LongTransactionManager()
        Private Shared ReadOnly _ucm As New UserConfigurationManager()

        ' The system variables our code reads, with the values a fresh session starts with.
        Private Shared ReadOnly _sysVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"DBMOD", CShort(0)},
            {"CVPORT", CShort(2)},
            {"PROJNAVIPALETTESTATE", CShort(0)}}

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return _documents
            End Get
        End Property

        Public Shared ReadOnly Property MainWindow As Autodesk.AutoCAD.Windows.Window
            Get
                Return _mainWindow
            End Get
        End Property

        Public Shared ReadOnly Property LongTransactionManager As LongTransactionManager
            Get
                Return _ltm
            End Get
        End Property

        Public Shared ReadOnly Property UserConfigurationManager As UserConfigurationManager
            Get
                Return _ucm
            End Get
        End Property

        ''' <summary>The version of the host the stand-in plays (the release GarbeRen-Acad-Common_2015 is built for).</summary>
        Public Shared ReadOnly Property Version As Version
            Get
                Return New Version(20, 0)
            End Get
        End Property

        Public Shared Function GetSystemVariable(name As String) As Object
            If Not _sysVars.ContainsKey(name) Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "Unknown system variable " & name)
            Return _sysVars(name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            _sysVars(name) = value
            RaiseEvent SystemVariableChanged(Nothing, New SystemVariableChangedEventArgs(name, True))
        End Sub

        Public Shared Event SystemVariableChanged As SystemVariableChangedEventHandler
        Public Shared Event BeginDoubleClick As BeginDoubleClickEventHandler
        Public Shared Event QuitWillStart As EventHandler
        Public Shared Event Idle As EventHandler

        ''' <summary>Shows the window as a dialog (WPF: not run under Mono).</summary>
        Public Shared Function ShowModalWindow(window As System.Windows.Window) As Boolean?
            Return window.ShowDialog()
        End Function

        Public Shared Sub ShowModelessWindow(window As System.Windows.Window)
            window.Show()
        End Sub

#Region "Raised by the host example"

        ''' <summary>The host calls this when it has nothing to do (between input lines).</summary>
        Public Shared Sub RaiseIdle()
            RaiseEvent Idle(Nothing, EventArgs.Empty)
        End Sub

        ''' <summary>The host calls this for a double click at a point of the active drawing.</summary>
        Public Shared Sub RaiseBeginDoubleClick(location As Autodesk.AutoCAD.Geometry.Point3d)
            RaiseEvent BeginDoubleClick(Nothing, New BeginDoubleClickEventArgs(location))
        End Sub

        ''' <summary>The host calls this before it ends.</summary>
        Public Shared Sub RaiseQuitWillStart()
            RaiseEvent QuitWillStart(Nothing, EventArgs.Empty)
        End Sub

#End Region

    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    ''' <summary>The application as the plug-in names it outside Core: everything of Core's, plus menus,
    ''' the publisher and the COM application.</summary>
    Public Class Application
        Inherits Core.Application

        Protected Sub New()
        End Sub

        Private Shared ReadOnly _menus As New List(Of String)
        Private Shared ReadOnly _publisher As New Autodesk.AutoCAD.Publishing.Publisher()
        Private Shared ReadOnly _acad As New AcadApplication()

        ''' <summary>Loads a menu file (.cuix); the file must exist.</summary>
        Public Shared Sub LoadPartialMenu(fileName As String)
            If Not IO.File.Exists(fileName) Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.FileNotFound, "Menu file not found: " & fileName)
            If Not _menus.Contains(fileName, StringComparer.OrdinalIgnoreCase) Then _menus.Add(fileName)
        End Sub

        Public Shared Sub UnloadPartialMenu(fileName As String)
            Dim i = _menus.FindIndex(Function(m) String.Equals(m, fileName, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "Menu not loaded: " & fileName)
            _menus.RemoveAt(i)
        End Sub

        Public Shared ReadOnly Property Publisher As Autodesk.AutoCAD.Publishing.Publisher
            Get
                Return _publisher
            End Get
        End Property

        ''' <summary>The COM application; our code calls it late-bound.</summary>
        Public Shared ReadOnly Property AcadApplication As Object
            Get
                Return _acad
            End Get
        End Property

    End Class

    Public Delegate Sub SystemVariableChangedEventHandler(sender As Object, e As SystemVariableChangedEventArgs)

    Public Class SystemVariableChangedEventArgs
        Inherits EventArgs
        Public Sub New(name As String, changed As Boolean)
            Me.Name = name
            Me.Changed = changed
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Changed As Boolean
    End Class

    Public Delegate Sub BeginDoubleClickEventHandler(sender As Object, e As BeginDoubleClickEventArgs)

    Public Class BeginDoubleClickEventArgs
        Inherits EventArgs
        Public Sub New(location As Autodesk.AutoCAD.Geometry.Point3d)
            Me.Location = location
        End Sub
        Public ReadOnly Property Location As Autodesk.AutoCAD.Geometry.Point3d
    End Class

    ''' <summary>In-place reference editing (long transactions): the stand-in has none running.</summary>
    Public Class LongTransactionManager
        Friend Sub New()
        End Sub
        Public Function CurrentLongTransactionFor(doc As Document) As ObjectId
            Return ObjectId.Null
        End Function
    End Class

#Region "User profile"

    Public Class UserConfigurationManager
        Private ReadOnly _profile As New IConfigurationSection()
        Friend Sub New()
        End Sub
        ''' <summary>The current user profile, kept in memory for the session.</summary>
        Public Function OpenCurrentProfile() As IConfigurationSection
            Return _profile
        End Function
    End Class

    ''' <summary>A section of the user profile: properties and subsections.</summary>
    Public Class IConfigurationSection
        Implements IDisposable

        Private ReadOnly _props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _subs As New Dictionary(Of String, IConfigurationSection)(StringComparer.OrdinalIgnoreCase)

        Public Function ContainsSubsection(name As String) As Boolean
            Return _subs.ContainsKey(name)
        End Function

        Public Function OpenSubsection(name As String) As IConfigurationSection
            Return _subs(name)
        End Function

        Public Function CreateSubsection(name As String) As IConfigurationSection
            If Not _subs.ContainsKey(name) Then _subs(name) = New IConfigurationSection()
            Return _subs(name)
        End Function

        Public Function ReadProperty(name As String, defaultValue As Object) As Object
            If _props.ContainsKey(name) Then Return _props(name)
            Return defaultValue
        End Function

        Public Sub WriteProperty(name As String, value As Object)
            _props(name) = value
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

#End Region

#Region "COM application (late-bound)"

    Public Class AcadApplication
        Friend Sub New()
        End Sub

        Public ReadOnly Property ActiveDocument As AcadDocument
            Get
                Dim doc = Core.Application.DocumentManager.MdiActiveDocument
                If doc Is Nothing Then Return Nothing
                Return New AcadDocument(doc)
            End Get
        End Property

        ''' <summary>Zooms the active view to the drawing's extents.</summary>
        Public Sub ZoomExtents()
            Dim doc = Core.Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing Then doc.Editor.ZoomToExtents()
        End Sub
    End Class

    Public Class AcadDocument
        Private ReadOnly _doc As Document
        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public Sub Save()
            _doc.Database.SaveAs(_doc.Name, True, DwgVersion.Current, _doc.Database.SecurityParameters)
        End Sub

        ''' <summary>Runs the text as if typed at the command line, and waits for it to end.</summary>
        Public Sub SendCommand(text As String)
            _doc.RunCommandLine(text)
        End Sub
    End Class

#End Region

End Namespace
