' Shows the server palette holding ucServer, which is created once and refreshed on later calls.
' StartServer opens the palette first so that ucServer exists, then calls the control's start
' handler directly; ServerTools reads ucServer.IsProcessing.
Imports Autodesk.AutoCAD.Windows
Imports GarbeRen.Acad.Common.Views
Public Module psServer
  Public ps As PaletteSet = Nothing
  Public ucServer As ucServer = Nothing
  Sub OpenPalette()
    If ps = Nothing Then
      ucServer = New ucServer()
      ps = New PaletteSet(GarbeRenDefaults.ServerPaletteName, "lspcServer", New Guid("63ECEF30-EFBA-427B-88E3-C91C81668A94"))
      ps.AddVisual("Server", ucServer)
    Else
      RefreshAll()
    End If
    ps.Visible = True
  End Sub
  Sub StartServer()
    OpenPalette()
    ucServer.Start_Click(Nothing, Nothing)
  End Sub
  Sub RefreshAll()
    If Not ps Is Nothing Then ps.Name = GarbeRenDefaults.ServerPaletteName
    If Not ucServer Is Nothing Then ucServer.RefreshAll()
  End Sub
End Module
