' Shows the Auto Dim Blocks palette, building the PaletteSet and its ucAutoDimBlocks control on
' the first call. Later calls refresh the existing control and name instead of creating new ones.
Imports Autodesk.AutoCAD.Windows
Imports GarbeRen.Acad.Common.Views
Public Module psAutoDimBlocks
  Public ps As PaletteSet = Nothing
  Public ucAutoDimBlocks As ucAutoDimBlocks = Nothing
  Sub OpenPalette()
    If ps = Nothing Then
      ucAutoDimBlocks = New ucAutoDimBlocks()
      ps = New PaletteSet(GarbeRenDefaults.AutoDimBlocksPaletteName, "lspcAutoDimBlocks", New Guid("41B0B6BB-55E0-4B8E-9181-3DF4FBD58225"))
      ps.AddVisual("Auto Dim Blocks", ucAutoDimBlocks)
    Else
      RefreshAll()
    End If
    ps.Visible = True
  End Sub

  Sub RefreshAll()
    If Not ps Is Nothing Then ps.Name = GarbeRenDefaults.AutoDimBlocksPaletteName
    If Not ucAutoDimBlocks Is Nothing Then ucAutoDimBlocks.RefreshAll()
  End Sub
End Module
