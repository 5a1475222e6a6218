' Lazily builds one AutoCAD palette set hosting the Quick Sheets control, then shows it; later
' calls refresh the existing palette instead. Module fields share the palette and control, so
' RefreshAll does nothing until OpenPalette has created them.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.SSM.Views

Module psQuickSheets
    Public ps As Autodesk.AutoCAD.Windows.PaletteSet = Nothing
    Public ucQuickSheets As ucQuickSheets = Nothing

    Public Sub OpenPalette()

        If ps Is Nothing Then
            ucQuickSheets = New ucQuickSheets
            ps = New Autodesk.AutoCAD.Windows.PaletteSet(GarbeRenDefaults.QuickSheetsPaletteName, "lspcQuickSheets", New Guid("E8E8D945-ADA2-4E38-A2B1-84AF00956969"))
            ps.AddVisual("Quick Sheets", ucQuickSheets)
        Else
            RefreshAll()
        End If


        ps.Visible = True
    End Sub

    Public Sub RefreshAll()
        ' Reapplies the configured palette name on each refresh.
        If ps IsNot Nothing Then ps.Name = GarbeRenDefaults.QuickSheetsPaletteName
        If ucQuickSheets IsNot Nothing Then ucQuickSheets.RefreshAll(False)
    End Sub

End Module
