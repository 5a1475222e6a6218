Imports GarbeRen.Common
Imports GarbeRen.Common.Models

''' <summary>
''' Slips in GarbeRen.Common where a value is written one way and read another, each checked
''' through the functions that write and read it.
''' </summary>
Public Class CommonSlipTests

    ''' <summary>
    ''' Drawing entries are written with a Path attribute and must be found again by that path.
    ''' </summary>
    <Fact>
    Public Sub DrawingEntriesAreFoundByTheirPath()
        Dim f As String = CommonXmlTests.NewSpec()
        Dim dwg As String = "Views\Plan.dwg"
        Assert.True(GarbeRenXml.AddDwg(f, dwg))
        Assert.True(GarbeRenXml.GetDwg(f, dwg))
        Assert.False(GarbeRenXml.GetDwg(f, "Views\Other.dwg"))
        Dim sels As New List(Of OptSel) From {New OptSel("A"), New OptSel("G2")}
        Dim ost As OptSet = GarbeRenXml.AddDwgOptSet(f, dwg, sels)
        Assert.NotNull(ost)
        Assert.True(GarbeRenXml.SaveDwgOptSels(f, dwg, sels))
        ' the drawing now holds codes, and is still found by its path
        Assert.Equal({"A", "G2"}, GarbeRenXml.GetDwgOptSels(f, dwg).Select(Function(os) os.Code))
        Assert.Equal({ost.Code}, GarbeRenXml.GetDwgOptSets(f, dwg).Select(Function(s) s.Code))
        Assert.True(GarbeRenXml.SaveDwgOptSets(f, dwg, New List(Of OptSet)))
        Assert.Empty(GarbeRenXml.GetDwgOptSets(f, dwg))
    End Sub

End Class
