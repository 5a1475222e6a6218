Imports System.IO
Imports GarbeRen.Common
Imports GarbeRen.Common.Models

''' <summary>
''' The option spec (garberen.xml) and the per-user selections file, read and written through
''' GarbeRenXml in a temporary folder.
''' </summary>
Public Class CommonXmlTests

    ''' <summary>
    ''' An empty spec as GarbeRenXml.CreateNewFile writes it (CreateNewFile itself names a WPF
    ''' MessageBox and can't run under Mono).
    ''' </summary>
    Friend Shared Function NewSpec(Optional name As String = "garberen.xml") As String
        ' Each call gets its own GUID folder, so files written beside a spec, such as the user
        ' selections file, never meet another test's files.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "garberen-test-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Dim f As String = Path.Combine(dir, name)
        File.WriteAllText(f, "<?xml version=""1.0""?><GarbeRen><SolveRoutines/><OptGroups/><OptSets/><UserSelections/></GarbeRen>")
        Return f
    End Function

    ''' <summary>
    ''' Elevation (Sort 1, code ELEV, one required, default A): A, B. Garage (Sort 2, rule "A",
    ''' multi): G2, G3 (rule "not A"). Option set A.G2.
    ''' </summary>
    Friend Shared Function SpecWithOptions() As String
        Dim f As String = NewSpec()
        ' Elevation is added with no default. The default A is given later, through EditOptGroup,
        ' once A has been added to the group.
        GarbeRenXml.AddOptGroup(f, New OptGroup("1", "Elevation", "", False, False) With {.Code = "ELEV"})
        GarbeRenXml.AddOptGroup(f, New OptGroup("2", "Garage", "A", True, False))
        AddSel(f, "Elevation", "A", "Elev A", "")
        AddSel(f, "Elevation", "B", "Elev B", "")
        AddSel(f, "Garage", "G2", "Garage 2", "")
        AddSel(f, "Garage", "G3", "Garage 3", "not A")
        ' The stored group is looked up by name. The replacement differs from it in its fifth
        ' argument and in carrying A as its default selection.
        Dim elev As OptGroup = GarbeRenXml.GetOptGroup(f, New OptGroup With {.Name = "Elevation"})
        Dim tog As New OptGroup("1", "Elevation", "", False, True, New OptSel("A")) With {.Code = "ELEV"}
        GarbeRenXml.EditOptGroup(f, elev, tog)
        ' The set names its members by code only. The names Elev A and Garage 2 are expected from
        ' the spec when the set is read back.
        Dim ost As New OptSet("A.G2", "Elev A, Garage 2")
        ost.OptSels.Add(New OptSel("A"))
        ost.OptSels.Add(New OptSel("G2"))
        GarbeRenXml.AddOptSet(f, ost)
        Return f
    End Function

    Private Shared Sub AddSel(f As String, grp As String, code As String, name As String, rule As String)
        ' Each selection uses its code as its abbreviation and refers to its group by name only.
        GarbeRenXml.AddOptSel(f, New OptSel(code, name, rule, code, False, New OptGroup With {.Name = grp}))
    End Sub

    <Fact>
    Public Sub OptionSpecRoundTrip()
        Dim f As String = SpecWithOptions()
        Dim ogs = GarbeRenXml.GetOptGroups(f)
        ' The groups come back in sort order, 1 then 2.
        Assert.Equal({"Elevation", "Garage"}, ogs.Select(Function(og) og.Name))
        Assert.Equal("ELEV", ogs(0).Code)
        Assert.Equal("A", ogs(0).DefaultSel.Code)
        Assert.Equal({"G2", "G3"}, ogs(1).OptSels.Select(Function(os) os.Code))
        Dim sets = GarbeRenXml.GetOptSets(f)
        Assert.Equal("A.G2", sets.Single.Code)
        Assert.Equal({"Elev A", "Garage 2"}, sets(0).OptSels.Select(Function(os) os.Name))
        ' The lower-case "g3" still finds G3, so the code lookup ignores case.
        Dim g3 As OptSel = GarbeRenXml.GetOptSel(f, New OptSel("g3"))
        Assert.Equal("Garage", g3.OptGroup.Name)
        Assert.Equal("not A", g3.Rule)
        ' edit in place, then delete
        Dim tos As New OptSel("G3", "Garage 3 wide", "", "G3W", False, g3.OptGroup)
        Assert.True(GarbeRenXml.EditOptSel(f, g3, tos))
        Assert.Equal("G3W", GarbeRenXml.GetOptSel(f, New OptSel("G3")).Abbr)
        ' The delete is given the edited values, which match what is now stored.
        Assert.True(GarbeRenXml.DelOptSel(f, tos))
        Assert.Null(GarbeRenXml.GetOptSel(f, New OptSel("G3")))
        ' sets(0) was read before G3 was deleted and still identifies A.G2.
        Assert.True(GarbeRenXml.DelOptSet(f, sets(0)))
        Assert.Empty(GarbeRenXml.GetOptSets(f))
        ' Deleting Garage leaves Elevation as the only group.
        Assert.True(GarbeRenXml.DelOptGroup(f, ogs(1)))
        Assert.Equal({"Elevation"}, GarbeRenXml.GetOptGroups(f).Select(Function(og) og.Name))
    End Sub

    <Fact>
    Public Sub OptionGroupsOrderBySortNumber()
        Dim f As String = NewSpec()
        ' Compared as text, "10" would sort before "2" and put Lot first. The expected Garage, Lot
        ' shows the sort is numeric.
        GarbeRenXml.AddOptGroup(f, New OptGroup("10", "Lot", "", False, False))
        GarbeRenXml.AddOptGroup(f, New OptGroup("2", "Garage", "", False, False))
        AddSel(f, "Lot", "L1", "Lot 1", "")
        AddSel(f, "Garage", "G2", "Garage 2", "")
        Assert.Equal({"Garage", "Lot"}, GarbeRenXml.GetOptGroups(f).Select(Function(og) og.Name))
        ' The XDocument overload, called with Nothing and True, is expected to give the same
        ' order.
        Assert.Equal({"Garage", "Lot"}, GarbeRenXml.GetOptGroups(GarbeRenXml.GetXdoc(f), Nothing, True).Select(Function(og) og.Name))
    End Sub

    <Fact>
    Public Sub OptSelLookupsReadGroupSortAttribute()
        Dim f As String = SpecWithOptions()
        ' Each of the four lookups, by code from a file or an XDocument, by name and by
        ' abbreviation, must fill in the group's Sort, "2".
        Assert.Equal("2", GarbeRenXml.GetOptSel(f, New OptSel("G2")).OptGroup.Sort)
        Assert.Equal("2", GarbeRenXml.GetOptSel(GarbeRenXml.GetXdoc(f), New OptSel("G2")).OptGroup.Sort)
        Assert.Equal("2", GarbeRenXml.GetOptSelByName(f, New OptSel("", "Garage 2")).OptGroup.Sort)
        Assert.Equal("2", GarbeRenXml.GetOptSelByAbbr(f, New OptSel("") With {.Abbr = "G2"}).OptGroup.Sort)
    End Sub

    <Fact>
    Public Sub GetOptSetsContainingFindsSetByMemberCode()
        Dim f As String = SpecWithOptions()
        ' Sets are found by member code: G2 is in A.G2, while B belongs to no set.
        Assert.Equal({"A.G2"}, GarbeRenXml.GetOptSetsContaining(f, New OptSel("G2")).Select(Function(ost) ost.Code))
        Assert.Empty(GarbeRenXml.GetOptSetsContaining(f, New OptSel("B")))
    End Sub

    <Fact>
    Public Sub EditOptSelMovesEditedOptionToOtherGroup()
        Dim f As String = SpecWithOptions()
        Dim b As OptSel = GarbeRenXml.GetOptSel(f, New OptSel("B"))
        Dim garage As OptGroup = GarbeRenXml.GetOptGroup(f, New OptGroup With {.Name = "Garage"})
        ' B moves from Elevation to Garage under the new code G4. Afterwards B is gone, and G4
        ' reads back with Garage as its group.
        Assert.True(GarbeRenXml.EditOptSel(f, b, New OptSel("G4", "Garage 4", "A", "G4", False, garage)))
        Assert.Null(GarbeRenXml.GetOptSel(f, New OptSel("B")))
        Dim g4 As OptSel = GarbeRenXml.GetOptSel(f, New OptSel("G4"))
        Assert.Equal({"Garage", "Garage 4", "A"}, {g4.OptGroup.Name, g4.Name, g4.Rule})
    End Sub

    <Fact>
    Public Sub ProjectSettingsAndLotExcludeFoldersRoundTrip()
        Dim f As String = NewSpec()
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(f)
        ' A new spec reads back the defaults 20 and 10.
        Assert.Equal({20.0, 10.0}, {ps.CenterLabelMaxObjectExtents, ps.GroupLabelsMaxObjectDistance})
        ' saved and read where the decimal separator is a comma
        WithCommaDecimals(Sub()
                              ' True, 5.5, 7 and "xray.s3db" are expected back as IsRotatedPlan,
                              ' the two distances and XrayDatabase, with 5.5 still 5.5 after being
                              ' written under comma decimals.
                              Assert.True(GarbeRenXml.SaveProjectSettings(f, New ProjectSettings(True, 5.5, 7, False, "xray.s3db", False) With {.ExportDrawings = True}))
                              ps = GarbeRenXml.GetProjectSettings(f)
                          End Sub)
        Assert.Equal({True, False, False}, {ps.IsRotatedPlan, ps.IgnoreWarningsWithoutResolutions, ps.ReloadLinkedDrawingsAfterSolve})
        Assert.Equal({5.5, 7.0}, {ps.CenterLabelMaxObjectExtents, ps.GroupLabelsMaxObjectDistance})
        ' The XDocument overload reads ExportDrawings as well.
        Assert.True(GarbeRenXml.GetProjectSettings(GarbeRenXml.GetXdoc(f)).ExportDrawings)
        Assert.Equal("xray.s3db", ps.XrayDatabase)
        Dim dir As New DirectoryInfo(Path.Combine(Path.GetDirectoryName(f), "Lots", "Old"))
        GarbeRenXml.SaveLotExcludeFolders(f, New List(Of DirectoryInfo) From {dir})
        ' The folder is stored relative to the spec's folder, as .\Lots\Old with backslashes.
        Assert.Equal(".\Lots\Old", GarbeRenXml.GetXdoc(f).Root.Element("LotExcludeFolders").Element("Folder").Attribute("FolderPath").Value)
        ' The backslashes are turned into slashes before GetFullPath, so the comparison holds
        ' where / is the only path separator.
        Assert.Equal(dir.FullName, Path.GetFullPath(GarbeRenXml.GetLotExcludeFolders(f).Single.FullName.Replace("\", "/")))
    End Sub

    <Fact>
    Public Sub UserSelectionsRoundTrip()
        Dim spec As String = SpecWithOptions()
        ' The user file, garberen-<user>.xml, sits beside the spec and starts with an empty spec's
        ' content.
        Dim f As String = Path.Combine(Path.GetDirectoryName(spec), "garberen-" & Environment.UserName & ".xml")
        File.Copy(NewSpec(), f)
        ' GONE is saved along with the two known codes.
        GarbeRenXml.SaveUserOptSels(f, New List(Of OptSel) From {New OptSel("A"), New OptSel("G2"), New OptSel("GONE")})
        GarbeRenXml.SaveUserMirrorSel(f, True)
        GarbeRenXml.SaveUserFileSels(f, New List(Of String) From {"Views\Plan.dwg"})
        GarbeRenXml.SaveUserOptSetSels(f, New List(Of OptSet) From {New OptSet("A.G2")})
        GarbeRenXml.SaveUserSolveSetting(f, "SolveOnServer", True)
        ' codes resolve through the spec beside the user file; unknown ones drop out
        Assert.Equal({"Elev A", "Garage 2"}, GarbeRenXml.GetUserOptSels(f).Select(Function(os) os.Name))
        Assert.True(GarbeRenXml.GetUserMirrorSel(f))
        ' Preview was never saved, so it is expected to read False.
        Assert.False(GarbeRenXml.GetUserPreviewSel(f))
        Assert.Equal({"Views\Plan.dwg"}, GarbeRenXml.GetUserFileSels(f))
        Assert.Equal("A.G2", GarbeRenXml.GetUserOptSetSels(f).Single.Code)
        Assert.True(GarbeRenXml.GetUserSolveSetting(f, "SolveOnServer"))
        Dim ogs = GarbeRenXml.GetOptGroups(spec)
        ' Loading the user file into the spec's groups marks exactly A and G2 as selected.
        EvalSelections.LoadUserOptSels(f, ogs)
        Assert.Equal({"A", "G2"}, ogs.SelectMany(Function(og) og.OptSels).Where(Function(os) os.IsSelected).Select(Function(os) os.Code))
    End Sub

End Class
