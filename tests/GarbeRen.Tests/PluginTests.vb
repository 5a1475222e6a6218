Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' The plug-in's start as the host example runs it (create MyPlugin, call Initialize) against the
''' refusing licence, its unload, and the object-extents command run behind the licence.
''' </summary>
Public Class PluginTests

    ''' <summary>The handlers on the stand-in application's events that MyPlugin subscribes to.</summary>
    Private Shared Function HandlerCount() As Integer
        Dim n = 0
        For Each ev In {"BeginDoubleClick", "SystemVariableChanged", "QuitWillStart"}
            Dim d = CType(GetType(CoreApp).GetField(ev & "Event", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), [Delegate])
            If d IsNot Nothing Then n += d.GetInvocationList.Length
        Next
        Return n
    End Function

    ''' <summary>
    ''' Initialize reads the licence settings beside the dll and stops at the refusal (here the
    ''' refusal's message box already throws, having no display), before any handler is added.
    ''' </summary>
    <Fact>
    Public Sub InitializeStopsAtLicenceRefusal()
        NewDocument()
        Dim before = HandlerCount()
        Dim p As New GarbeRen.Acad.MyPlugin
        Assert.ThrowsAny(Of Exception)(Sub() p.Initialize())
        Assert.Equal(Path.Combine(Path.GetDirectoryName(GetType(GarbeRen.Acad.MyPlugin).Assembly.Location), "GarbeRen for AutoCAD 1.0.lw.xml"), p.QlmSettingsFilePath)
        Assert.Equal(p.QlmSettingsFilePath, p.lv.SettingsFilePath)
        Assert.Equal(before, HandlerCount())
    End Sub

    ''' <summary>Terminate unloads both menus (as a licensed Initialize loads them) and asks the licence whether it floats.</summary>
    <Fact>
    Public Sub TerminateUnloadsMenus()
        Dim p As New GarbeRen.Acad.MyPlugin
        Assert.ThrowsAny(Of Exception)(Sub() p.Initialize())
        Dim dir = Path.Combine(Path.GetTempPath(), "garberen-test-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        p.cuiGarbeRen = Path.Combine(dir, "GarbeRen.cuix")
        p.cuiGarbeRenServer = Path.Combine(dir, "GarbeRenServer.cuix")
        For Each f In {p.cuiGarbeRen, p.cuiGarbeRenServer}
            File.WriteAllText(f, "")
            AcApp.LoadPartialMenu(f)
        Next
        p.Terminate()
        For Each f In {p.cuiGarbeRen, p.cuiGarbeRenServer}
            Assert.Throws(Of Autodesk.AutoCAD.Runtime.Exception)(Sub() AcApp.UnloadPartialMenu(f))
        Next
    End Sub

    <Fact>
    Public Sub ShowObjectExtentsDrawsCombinedExtentsOnLayer0()
        Dim db = NewDocument().Database
        Dim a As New Line(New Point3d(10, 5, 0), New Point3d(20, 15, 0))
        Dim b As New Line(New Point3d(0, 8, 0), New Point3d(12, 30, 0))
        Dim ids = AddEntities(db, a, b)
        Reply(a.Handle.ToString & " " & b.Handle.ToString)
        Call New GarbeRen.Acad.Commands().lspcShowObjectExtents()
        Dim added = ModelSpace(db).Except(ids).Single
        Dim pl As Polyline
        Using tr As Transaction = db.TransactionManager.StartTransaction
            pl = tr.GetObject(added, OpenMode.ForRead)
        End Using
        Assert.True(pl.Closed)
        Assert.Equal("0", pl.Layer)
        Assert.Equal({New Point2d(0, 5), New Point2d(0, 30), New Point2d(20, 30), New Point2d(20, 5)},
                     Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) pl.GetPoint2dAt(i)))
    End Sub

    <Fact>
    Public Sub ShowObjectExtentsCancelledDrawsNothing()
        Dim db = NewDocument().Database
        Dim ids = AddEntities(db, New Line(New Point3d(0, 0, 0), New Point3d(1, 1, 0)))
        Reply("*Cancel*")
        Call New GarbeRen.Acad.Commands().lspcShowObjectExtents()
        Assert.Equal(ids, ModelSpace(db))
    End Sub

    Private Shared Function ModelSpace(db As Database) As ObjectId()
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Return CType(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId).ToArray
        End Using
    End Function

End Class
