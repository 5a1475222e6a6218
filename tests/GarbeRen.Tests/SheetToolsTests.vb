Imports System.IO
Imports ACSMCOMPONENTSLib
Imports Autodesk.Aec.Project
Imports GarbeRen.Acad.SSM
Imports GarbeRen.Acad.SSM.Models

''' <summary>
''' SheetTools' lookups in the sheet set of a temporary project (its .dst beside the .apj, opened
''' on the sheet-set stand-in as the host has it open):
''' root: S1 (S1a, sheet A101 layouts Plan and Elev), an unnamed subset (Hidden), S2.
''' </summary>
Public Class SheetToolsTests

    ''' <summary>
    ''' Path of A101.dwg in the Sheets folder beside the project file. Both sheets' layout
    ''' references point at this one file, so GetSheet can tell them apart only by layout name.
    ''' </summary>
    Private ReadOnly sheetFile As String
    ''' <summary>
    ''' Kept so that GetSubsetFindsNestedSubsetByHandle can check that GetSubset returns this very
    ''' object (Assert.Same), not just an equal one.
    ''' </summary>
    Private ReadOnly s1a As AcSmSubset

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh project and a freshly
    ''' built subset tree.
    ''' </summary>
    Public Sub New()
        NewProject()
        Dim apj As String = ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path
        sheetFile = Path.Combine(Path.GetDirectoryName(apj), "Sheets", "A101.dwg")
        ' The sheet set database is opened from the project file's path with .apj swapped for
        ' .dst, so it sits next to the project.
        Dim root As AcSmSheetSet = New AcSmSheetSetMgrStandIn().OpenDatabase(Replace(apj, ".apj", ".dst")).GetSheetSet
        Dim s1 = AddSubset(root, "S1", Nothing)
        s1a = AddSubset(s1, "S1a", Nothing)
        ' Elev is inserted after S1a, and Plan is then inserted after S1a as well, so Plan lands
        ' between S1a and Elev.
        AddSheet(s1, "Elev", s1a)
        AddSheet(s1, "Plan", s1a)
        ' The unnamed subset follows S1 at the root. Its child Hidden has a name, but
        ' GetSubsetsListsNamedSubsetsDepthFirst expects neither of them to be listed.
        Dim unnamed = AddSubset(root, "", s1)
        AddSubset(unnamed, "Hidden", Nothing)
        ' S2 is placed after the unnamed subset, giving the root order S1, unnamed, S2.
        AddSubset(root, "S2", unnamed)
    End Sub

    Private Shared Function AddSubset(owner As AcSmSubset, name As String, after As IAcSmComponent) As AcSmSubset
        Dim ss As New AcSmSubsetStandIn
        ' The subset is initialised against its owner before it is named and inserted after the
        ' given component.
        ss.InitNew(owner)
        ss.SetName(name)
        owner.InsertComponentAfter(ss, after)
        Return ss
    End Function

    ''' <summary>As SheetTools.PasteSheets adds a sheet.</summary>
    Private Sub AddSheet(owner As AcSmSubset, layout As String, after As IAcSmComponent)
        Dim layRef As AcSmAcDbLayoutReference = New AcSmAcDbLayoutReference
        ' The layout reference is initialised against the owning subset and points at the shared
        ' sheet file and the given layout. Both sheets get number A101 and differ only in layout
        ' name and title.
        layRef.InitNew(owner)
        layRef.SetFileName(sheetFile)
        layRef.SetName(layout)
        Dim sheet = owner.ImportSheet(layRef)
        sheet.SetNumber("A101")
        sheet.SetTitle(layout)
        owner.InsertComponentAfter(sheet, after)
    End Sub

    <Fact>
    Public Sub GetSubsetsListsNamedSubsetsDepthFirst()
        ' S1a appears between S1 and S2 because the walk enters S1 before moving on. The unnamed
        ' subset and its child Hidden are left out.
        Assert.Equal({"S1", "S1a", "S2"}, SheetTools.GetSubsets().Select(Function(ss) ss.Name))
    End Sub

    <Fact>
    Public Sub GetSheetMatchesFileAndLayout()
        Dim sheet = SheetTools.GetSheet(New SheetModel With {.FilePath = sheetFile, .LayoutName = "Elev"})
        Assert.Equal("Elev", sheet.GetLayout.GetName)
        Assert.Equal("S1", CType(sheet.GetOwner, AcSmSubset).GetName)
        ' The file matches but no sheet has layout "Section", so the result is Nothing.
        Assert.Null(SheetTools.GetSheet(New SheetModel With {.FilePath = sheetFile, .LayoutName = "Section"}))
    End Sub

    <Fact>
    Public Sub GetSubsetFindsNestedSubsetByHandle()
        ' Index 1 is S1a in the depth-first list. GetSubset must resolve that list entry back to
        ' the nested subset object itself.
        Assert.Same(s1a, SheetTools.GetSubset(SheetTools.GetSubsets()(1)))
    End Sub

    <Fact>
    Public Sub IsProjectSheetOnlyForDrawingsInSheets()
        ' Views is a sibling of Sheets in the same project folder, so the two files differ only in
        ' which folder they sit in.
        Dim view As String = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(sheetFile)), "Views", "Plan.dwg")
        For Each f In {sheetFile, view}
            ' Both files are created empty so that neither check turns on a file being absent;
            ' only the folder decides the result.
            File.WriteAllText(f, "")
        Next
        Assert.True(SheetTools.IsProjectSheet(sheetFile))
        Assert.False(SheetTools.IsProjectSheet(view))
    End Sub

End Class
