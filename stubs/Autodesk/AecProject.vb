' Stands in for AutoCAD Architecture's .NET API (Autodesk.Aec.Project and Autodesk.Aec.Arch.Project), written
' from GarbeRen's callers: the project manager with a current project opened from an .apj file on disk, and
' the project's categories and files read from the folders beside it.
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.Aec.Project

    ''' <summary>
    ''' The category of a project file. Our files use two sets of names for the same categories:
    ''' Element(s) and Data, Construct(s) and Layouts, View(s); Data files are views (ProjectView) and
    ''' the solve's xref redirection takes Layouts, Views and Data as the three categories it solves.
    ''' </summary>
    Public Enum FileCategory
        Element = 1
        Elements = 1
        Construct = 2
        Constructs = 2
        Layouts = 2
        View = 3
        Views = 3
        Data = 3
        Sheets = 4
    End Enum

    Public Class ProjectBaseServices
        Private Shared ReadOnly _service As New ProjectBaseServices()
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property Service As ProjectBaseServices
            Get
                Return _service
            End Get
        End Property
        Public ReadOnly Property ProjectManager As New ProjectBaseManager()
    End Class

    Public Class ProjectFileName
        Friend Sub New(path As String)
            Me.Path = path
        End Sub
        Public ReadOnly Property Path As String
    End Class

    Public Class ProjectBaseManager
        Private _current As String

        Friend Sub New()
        End Sub

        ''' <summary>Makes the .apj file the current project (what the project command does).</summary>
        Public Sub SetCurrentProject(apjFile As String)
            If Not File.Exists(apjFile) Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.FileNotFound, "Project not found: " & apjFile)
            _current = Path.GetFullPath(apjFile)
        End Sub

        Public ReadOnly Property HasCurrentProject As Boolean
            Get
                Return _current IsNot Nothing AndAlso File.Exists(_current)
            End Get
        End Property

        Public ReadOnly Property CurrentProjectFileName As ProjectFileName
            Get
                Return New ProjectFileName(If(_current, ""))
            End Get
        End Property

        Public Function OpenProject(mode As OpenMode, apjFile As String) As Project
            Return New Project(apjFile)
        End Function

        Public Function OpenProject(mode As OpenMode, apjFile As String, openReadOnly As Boolean) As Project
            Return New Project(apjFile)
        End Function

        ''' <summary>The stand-in's projects write to disk as they go; closing has nothing left to do.</summary>
        Public Sub CloseProject(prj As Project, save As Boolean)
        End Sub
    End Class

    Public Class ProjectConfiguration
        Friend Sub New()
        End Sub
        Public Property Name As String = ""
        Public Property Number As String = ""
        ''' <summary>The folder of the category, ending with a separator.</summary>
        Public Property ElementLocation As String = ""
        Public Property ConstructLocation As String = ""
        Public Property ViewLocation As String = ""
    End Class

    ''' <summary>
    ''' A project: the .apj file (optionally XML with Name and Number attributes on its root) and the
    ''' category folders Elements, Constructs, Views and Sheets beside it. A project file is a drawing (.dwg)
    ''' in one of them, with its project XML of the same name (.xml) beside it. Category strings are
    ''' "Views\Sub"; files are named "Views\Sub\Plan" or by their full path.
    ''' </summary>
    Public Class Project
        Private Shared ReadOnly Sep As Char = Path.DirectorySeparatorChar
        Private ReadOnly _dir As String

        Friend Sub New(apjFile As String)
            If Not File.Exists(apjFile) Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.FileNotFound, "Project not found: " & apjFile)
            _dir = Path.GetDirectoryName(Norm(apjFile))
            Configuration.Name = Path.GetFileNameWithoutExtension(apjFile)
            Try
                Dim root = XDocument.Load(apjFile).Root
                If root.Attribute("Name") IsNot Nothing Then Configuration.Name = root.Attribute("Name").Value
                If root.Attribute("Number") IsNot Nothing Then Configuration.Number = root.Attribute("Number").Value
            Catch ex As System.Xml.XmlException
            End Try
            Configuration.ElementLocation = GetFullPath(ElementCategory) & Sep
            Configuration.ConstructLocation = GetFullPath(SystemCategory) & Sep
            Configuration.ViewLocation = GetFullPath(ViewCategory) & Sep
        End Sub

        Public ReadOnly Property Configuration As New ProjectConfiguration()

        Public ReadOnly Property ElementCategory As String = "Elements"
        Public ReadOnly Property SystemCategory As String = "Constructs"
        Public ReadOnly Property ViewCategory As String = "Views"

#Region "Paths"

        ''' <summary>A full path in this system's form (either separator accepted, ".." resolved).</summary>
        Friend Shared Function Norm(p As String) As String
            Return Path.GetFullPath(p.Replace("\"c, Sep).Replace("/"c, Sep)).TrimEnd(Sep)
        End Function

        Public Function GetCategoryString(category As FileCategory) As String
            Select Case category
                Case FileCategory.Element : Return ElementCategory
                Case FileCategory.Construct : Return SystemCategory
                Case FileCategory.View : Return ViewCategory
                Case FileCategory.Sheets : Return "Sheets"
            End Select
            Throw New ArgumentException("No such category: " & category.ToString())
        End Function

        ''' <summary>The folder of a category string ("Views\Sub"), or the path itself when it is rooted.</summary>
        Public Function GetFullPath(category As String) As String
            If Path.IsPathRooted(category.Replace("\"c, Sep)) Then Return Norm(category)
            Return Norm(_dir & Sep & category)
        End Function

        ''' <summary>The category a path lies in; 0 when it is outside the project's categories.</summary>
        Public Function GetCategory(fullPath As String) As FileCategory
            Dim p = Norm(fullPath)
            For Each c In {FileCategory.Element, FileCategory.Construct, FileCategory.View, FileCategory.Sheets}
                Dim root = GetFullPath(GetCategoryString(c))
                If p.Equals(root, StringComparison.OrdinalIgnoreCase) OrElse p.StartsWith(root & Sep, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return 0
        End Function

        ''' <summary>The path below its category's folder, with "\" ("Sub\Plan.dwg"; "" for the folder itself).</summary>
        Public Function GetCategoryRelativePath(fullPath As String) As String
            Dim c = GetCategory(fullPath)
            If c = 0 Then Return ""
            Dim p = Norm(fullPath)
            Return p.Substring(GetFullPath(GetCategoryString(c)).Length).TrimStart(Sep).Replace(Sep, "\"c)
        End Function

        Public Function FileBelongToProject(fullPath As String) As Boolean
            Return GetCategory(fullPath) <> 0 AndAlso File.Exists(Norm(fullPath))
        End Function

        Public Function FileBelongToProject(db As Database) As Boolean
            Return Not String.IsNullOrEmpty(db.Filename) AndAlso FileBelongToProject(db.Filename)
        End Function

        ''' <summary>The drawing a name stands for ("Views\Sub\Plan" or a full path, with or without .dwg).</summary>
        Private Function DrawingPath(name As String) As String
            Dim p = GetFullPath(name)
            If Not p.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) Then p &= ".dwg"
            Return p
        End Function

#End Region

#Region "Files"

        Private Function FileOf(dwg As String) As ProjectFile
            Dim f As ProjectFile
            If GetCategory(dwg) = FileCategory.View Then f = New Autodesk.Aec.Arch.Project.ProjectView(Me) Else f = New ProjectFile(Me)
            f.Category = GetCategoryString(GetCategory(dwg))
            Dim rel = GetCategoryRelativePath(Path.GetDirectoryName(dwg))
            If rel <> "" Then f.Category &= "\" & rel
            f.FileName = Path.GetFileNameWithoutExtension(dwg)
            Return f
        End Function

        Private Function FilesIn(folder As String, recursive As Boolean) As ProjectFile()
            If Not Directory.Exists(folder) Then Return New ProjectFile() {}
            Return Directory.GetFiles(folder, "*.dwg", If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)).
                OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase).Select(Function(f) FileOf(f)).ToArray()
        End Function

        Public Function GetFiles(category As FileCategory) As ProjectFile()
            Return FilesIn(GetFullPath(GetCategoryString(category)), True)
        End Function

        Public Function GetFiles(category As String, recursive As Boolean) As ProjectFile()
            Return FilesIn(GetFullPath(category), recursive)
        End Function

        Public Function GetAllFiles(includeCategories As Boolean) As ProjectFile()
            Return {FileCategory.Element, FileCategory.Construct, FileCategory.View, FileCategory.Sheets}.SelectMany(Function(c) GetFiles(c)).ToArray()
        End Function

        Public Function GetSheets(includeCategories As Boolean) As ProjectFile()
            Return GetFiles(FileCategory.Sheets)
        End Function

        ''' <summary>The project file of a drawing, or Nothing when the drawing isn't one.</summary>
        Public Function GetFile(name As String) As ProjectFile
            Dim dwg = DrawingPath(name)
            If GetCategory(dwg) = 0 OrElse Not File.Exists(dwg) Then Return Nothing
            Return FileOf(dwg)
        End Function

        Public Function GetFile(db As Database) As ProjectFile
            Return GetFile(db.Filename)
        End Function

        Public Function CategoryExists(category As String) As Boolean
            Return Directory.Exists(GetFullPath(category))
        End Function

        Public Sub AddCategory(category As String)
            Directory.CreateDirectory(GetFullPath(category))
        End Sub

        ''' <summary>Copies a project file (drawing and project XML; a fresh XML when the source has none).</summary>
        Public Function CopyFile(source As String, target As String, newName As String, overwrite As Boolean) As Boolean
            Dim src = DrawingPath(source), dst = DrawingPath(target)
            If Not File.Exists(src) OrElse (File.Exists(dst) AndAlso Not overwrite) Then Return False
            Directory.CreateDirectory(Path.GetDirectoryName(dst))
            File.Copy(src, dst, True)
            Dim srcXml = Path.ChangeExtension(src, ".xml"), dstXml = Path.ChangeExtension(dst, ".xml")
            If File.Exists(srcXml) Then
                File.Copy(srcXml, dstXml, True)
            Else
                Call New XDocument(New XElement("ProjectFile", New XAttribute("Name", newName))).Save(dstXml)
            End If
            Return True
        End Function

        Public Function RenameFile(oldName As String, newName As String, newFileName As String) As Boolean
            Dim src = DrawingPath(oldName), dst = DrawingPath(newName)
            If Not File.Exists(src) OrElse File.Exists(dst) Then Return False
            File.Move(src, dst)
            If File.Exists(Path.ChangeExtension(src, ".xml")) Then File.Move(Path.ChangeExtension(src, ".xml"), Path.ChangeExtension(dst, ".xml"))
            Return True
        End Function

        Public Function RenameSubcategory(oldCategory As String, newCategory As String) As Boolean
            Dim src = GetFullPath(oldCategory), dst = GetFullPath(newCategory)
            If Not Directory.Exists(src) OrElse Directory.Exists(dst) Then Return False
            Directory.Move(src, dst)
            Return True
        End Function

        Private Function RemoveFile(category As String, name As String) As Boolean
            Dim dwg = DrawingPath(category & "\" & name)
            If Not File.Exists(dwg) Then Return False
            File.Delete(dwg)
            If File.Exists(Path.ChangeExtension(dwg, ".xml")) Then File.Delete(Path.ChangeExtension(dwg, ".xml"))
            Return True
        End Function

        Public Function RemoveConstruct(category As String, name As String) As Boolean
            Return RemoveFile(category, name)
        End Function

        Public Function RemoveSheet(category As String, name As String) As Boolean
            Return RemoveFile(category, name)
        End Function

#End Region

    End Class

    ''' <summary>A drawing of the project, named by its category string and file name.</summary>
    Public Class ProjectFile
        Private ReadOnly _prj As Project

        Public Sub New(prj As Project)
            _prj = prj
        End Sub

        Public Property Category As String = ""
        Public Property FileName As String = ""

        Public ReadOnly Property Name As String
            Get
                Return FileName
            End Get
        End Property

        ''' <summary>The stand-in lists drawings only, no category entries.</summary>
        Public ReadOnly Property IsCategory As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property FileCategory As FileCategory
            Get
                Return _prj.GetCategory(CategoryFullPath)
            End Get
        End Property

        ''' <summary>The category below the top one ("Sub" for "Views\Sub"; "" at the top).</summary>
        Public ReadOnly Property RelativeCategory As String
            Get
                Dim i = Category.IndexOf("\"c)
                Return If(i < 0, "", Category.Substring(i + 1))
            End Get
        End Property

        Public ReadOnly Property CategoryFullPath As String
            Get
                Return _prj.GetFullPath(Category)
            End Get
        End Property

        Public ReadOnly Property DrawingFullPath As String
            Get
                Return CategoryFullPath & Path.DirectorySeparatorChar & FileName & ".dwg"
            End Get
        End Property

        ''' <summary>The project XML of the file.</summary>
        Public ReadOnly Property FileFullPath As String
            Get
                Return CategoryFullPath & Path.DirectorySeparatorChar & FileName & ".xml"
            End Get
        End Property

        ''' <summary>The path of the drawing relative to a folder, with "\" (as an xref stores it).</summary>
        Public Function GetRelativePath(fromFolder As String, useDots As Boolean) As String
            Dim sep = Path.DirectorySeparatorChar
            Dim a = Project.Norm(fromFolder).Split(sep), b = Project.Norm(DrawingFullPath).Split(sep)
            Dim n = 0
            While n < a.Length AndAlso n < b.Length - 1 AndAlso String.Equals(a(n), b(n), StringComparison.OrdinalIgnoreCase)
                n += 1
            End While
            Return String.Join("\", Enumerable.Repeat("..", a.Length - n).Concat(b.Skip(n)))
        End Function
    End Class

End Namespace

Namespace Autodesk.Aec.Arch.Project

    Public Enum ViewType
        General = 0
        Section = 1
        Elevation = 2
    End Enum

    ''' <summary>A view drawing; its kind comes from the ViewType attribute on the root of its project XML.</summary>
    Public Class ProjectView
        Inherits Autodesk.Aec.Project.ProjectFile

        Friend Sub New(prj As Autodesk.Aec.Project.Project)
            MyBase.New(prj)
        End Sub

        Public ReadOnly Property ViewType As ViewType
            Get
                If Not IO.File.Exists(FileFullPath) Then Return ViewType.General
                Dim a = XDocument.Load(FileFullPath).Root.Attribute("ViewType")
                If a Is Nothing Then Return ViewType.General
                Return CType([Enum].Parse(GetType(ViewType), a.Value, True), ViewType)
            End Get
        End Property
    End Class

End Namespace
