' Shows the options palette with two tabs, Options and Option Sets, creating both controls and the
' PaletteSet only on the first call. After that, OpenPalette re-applies the palette name from
' defaults and refreshes both controls before showing it.
Imports Autodesk.AutoCAD.Windows
Imports GarbeRen.Acad.Common.Views
Public Module psGarbeRen
  Public ps As PaletteSet = Nothing
  Public ucEditOpts As ucEditOptions = Nothing
  Public ucOptSets As ucOptionSets = Nothing
  Sub OpenPalette()
    If ps = Nothing Then
      ucEditOpts = New ucEditOptions()
      ucOptSets = New ucOptionSets()
      ps = New PaletteSet(GarbeRenDefaults.OptionsPaletteName, "lspcEditOptions", New Guid("0C5C7844-29E1-4691-8714-8839197DBD35"))
      ps.AddVisual("Options", ucEditOpts)
      ps.AddVisual("Option Sets", ucOptSets)
    Else
      RefreshAll()
    End If
    ps.Visible = True
  End Sub

  Sub RefreshAll()
    If Not ps Is Nothing Then ps.Name = GarbeRenDefaults.OptionsPaletteName
    If Not ucEditOpts Is Nothing Then ucEditOpts.RefreshAll()
    If Not ucOptSets Is Nothing Then ucOptSets.RefreshAll()
  End Sub
End Module
