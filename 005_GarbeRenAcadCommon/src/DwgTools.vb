' Reads and writes per-drawing settings that are kept in AutoCAD dictionaries and Xrecords rather
' than in outside files. Auto-dimension settings are stored as one Xrecord in a named dictionary
' under the named objects dictionary. Solve blocks are marked by an empty dictionary in each block
' definition's extension dictionary. Layer rules are read from Xrecords in layer extension
' dictionaries. Each Get function opens its own transaction and builds model objects, while each
' Save sub locks the document, deletes any existing entry and writes a new one only when the model
' asks for it, so a turned-off feature is stored as the entry being absent.
Imports System.Collections.ObjectModel
Imports GarbeRen.Acad.Common.Models
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports AcAp = Autodesk.AutoCAD.ApplicationServices
Imports AcGe = Autodesk.AutoCAD.Geometry
Imports AcUi = Autodesk.AutoCAD.EditorInput
Imports AcDb = Autodesk.AutoCAD.DatabaseServices
Imports AecDb = Autodesk.Aec.DatabaseServices
Imports Rt = Autodesk.AutoCAD.Runtime
Imports GarbeRen.Common
Imports ed = Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices

Partial Public Module DwgTools

#Region "Dwg Functions"

#Region "AutoDim Tools"

    ''' <summary>
    ''' Always returns a settings object, even when the drawing holds none. UseAutoDims stays False
    ''' unless the stored dictionary exists. ForEdit also fills the layer and dimension style lists
    ''' so they can be offered as choices. A runtime error is shown in a message box, and the partly
    ''' filled settings are still returned.
    ''' </summary>
    Public Function GetAutoDimSettings(doc As AcAp.Document, Optional ByVal ForEdit As Boolean = False) As AutoDimSettings
        Dim settings As AutoDimSettings = New AutoDimSettings(doc)
        Dim db As AcDb.Database = doc.Database
        Try
            Using tx As AcDb.Transaction = db.TransactionManager.StartTransaction()
                If ForEdit Then
                    settings.Layers = New ObservableCollection(Of LayerModel)(GetLayers(db, False))
                    settings.DimStyles = New ObservableCollection(Of DimStyleModel)(GetDimStyles(db, False))
                End If
                Dim nod As AcDb.DBDictionary = _
                     TryCast(tx.GetObject(db.NamedObjectsDictionaryId, AcDb.OpenMode.ForRead), AcDb.DBDictionary)
                ' The dictionary being present is enough to switch UseAutoDims on. The Xrecord
                ' inside it is then read without checking that it exists.
                If nod.Contains(GarbeRenDefaults.AutoDimSettingsDictName) Then
                    settings.UseAutoDims = True
                    Dim dictId As AcDb.ObjectId = nod.GetAt(GarbeRenDefaults.AutoDimSettingsDictName)
                    Dim autoDimDict As AcDb.DBDictionary = _
                        tx.GetObject(dictId, AcDb.OpenMode.ForRead)
                    Dim dataId As AcDb.ObjectId = autoDimDict.GetAt(GarbeRenDefaults.AutoDimSettingsXrecName)
                    Dim rec As AcDb.Xrecord = _
                        tx.GetObject(dataId, AcDb.OpenMode.ForRead)
                    ' Xrecord slots are read by position, in the order SaveAutoDimSettings writes
                    ' them: 0 is the layer id, 1 the dimension style id, 2 to 5 the front, back,
                    ' left and right offsets, and 6 to 9 the matching spacings. For example, slot
                    ' 8 becomes LeftSpacing. Changing the order here or in the save code without
                    ' changing the other mixes up the values.
                    settings.AutoDimLayer = GetLayerModel(db, CType(rec.Data.AsArray(0).Value, AcDb.ObjectId))
                    settings.DimStyle = GetDimStyleModel(db, CType(rec.Data.AsArray(1).Value, AcDb.ObjectId))
                    settings.FrontOffset = CType(rec.Data.AsArray(2).Value, Double)
                    settings.BackOffset = CType(rec.Data.AsArray(3).Value, Double)
                    settings.LeftOffset = CType(rec.Data.AsArray(4).Value, Double)
                    settings.RightOffset = CType(rec.Data.AsArray(5).Value, Double)
                    settings.FrontSpacing = CType(rec.Data.AsArray(6).Value, Double)
                    settings.BackSpacing = CType(rec.Data.AsArray(7).Value, Double)
                    settings.LeftSpacing = CType(rec.Data.AsArray(8).Value, Double)
                    settings.RightSpacing = CType(rec.Data.AsArray(9).Value, Double)
                End If
            End Using
        Catch ex As Rt.Exception
            MsgBox(ex.Message)
        End Try
        Return settings
    End Function

    ''' <summary>
    ''' The document lock is taken around the whole transaction so the database can be changed while
    ''' the settings are saved.
    ''' </summary>
    Public Sub SaveAutoDimSettings(ByVal ads As AutoDimSettings)
        Using ads.Document.LockDocument()
            Try
                Using tx As AcDb.Transaction = _
                    ads.Document.Database.TransactionManager.StartTransaction()
                    Dim nod As AcDb.DBDictionary = _
                        TryCast(tx.GetObject(ads.Document.Database.NamedObjectsDictionaryId, AcDb.OpenMode.ForWrite), AcDb.DBDictionary)
                    ' The old dictionary is always removed first. Disabled or incomplete settings
                    ' therefore leave no dictionary, which GetAutoDimSettings reads back as
                    ' UseAutoDims being False.
                    If nod.Contains(GarbeRenDefaults.AutoDimSettingsDictName) Then
                        nod.Remove(nod.GetAt(GarbeRenDefaults.AutoDimSettingsDictName))
                    End If
                    ' New data is written only when auto dims are on and both a layer and a
                    ' dimension style are chosen. Otherwise only the removal above takes effect.
                    If ads.UseAutoDims AndAlso ads.AutoDimLayer IsNot Nothing AndAlso ads.DimStyle IsNot Nothing Then
                        Dim newDict As New AcDb.DBDictionary
                        newDict.TreatElementsAsHard = True
                        nod.SetAt(GarbeRenDefaults.AutoDimSettingsDictName, newDict)
                        tx.AddNewlyCreatedDBObject(newDict, True)
                        ' Opens the newly added dictionary for write before the Xrecord is stored
                        ' in it with SetAt.
                        tx.GetObject(newDict.ObjectId, AcDb.OpenMode.ForWrite)
                        Dim newXrec As New AcDb.Xrecord
                        Dim rb As New AcDb.ResultBuffer
                        ' The layer and dimension style are stored as soft pointer ObjectIds
                        ' looked up by name. On reading they are turned back into models from
                        ' those ids, so a later rename of the layer or style still resolves.
                        rb.Add(New AcDb.TypedValue(AcDb.DxfCode.SoftPointerId, GetLayerId(ads.Document.Database, ads.AutoDimLayer.Name)))
                        rb.Add(New AcDb.TypedValue(AcDb.DxfCode.SoftPointerId, GetDimStyleId(ads.Document.Database, ads.DimStyle.Name)))
                        rb.Add(New AcDb.TypedValue(AcDb.DxfCode.Real, ads.FrontOffset))
                        rb.Add(New AcDb.TypedValue(AcDb.DxfCode.Real, ads.BackOffset))
                        rb.Add(New AcDb.TypedValue(AcDb.DxfCode.Real, ads.LeftOffset))
                        rb.Add(New AcDb.TypedValue(AcDb.DxfCode.Real, ads.RightOffset))
                        rb.Add(New AcDb.TypedValue(AcDb.DxfCode.Real, ads.FrontSpacing))
                        rb.Add(New AcDb.TypedValue(AcDb.DxfCode.Real, ads.BackSpacing))
                        rb.Add(New AcDb.TypedValue(AcDb.DxfCode.Real, ads.LeftSpacing))
                        rb.Add(New AcDb.TypedValue(AcDb.DxfCode.Real, ads.RightSpacing))
                        newXrec.Data = rb
                        newDict.SetAt(GarbeRenDefaults.AutoDimSettingsXrecName, newXrec)
                        tx.AddNewlyCreatedDBObject(newXrec, True)
                    End If
                    ' Commits in every path, including when only the old dictionary was removed.
                    tx.Commit()
                End Using
            Catch ex As Rt.Exception
                MsgBox(ex.Message)
            End Try
        End Using
    End Sub

#End Region

#Region "SolveBlock Tools"
    ''' <summary>
    ''' Layouts, anonymous blocks and dynamic blocks are skipped. Each remaining block definition
    ''' becomes a SolveBlock that is flagged when its extension dictionary holds the marker entry.
    ''' Without ForEdit only flagged blocks are returned; with ForEdit every usable block is
    ''' returned so flags can be toggled. For example, with block B flagged and block A not, the
    ''' result is [B], or [A, B] with ForEdit.
    ''' </summary>
    Public Function GetSolveBlocks(ByVal doc As AcAp.Document, Optional ForEdit As Boolean = False) As List(Of SolveBlock)
        Dim db As AcDb.Database = doc.Database
        Dim solveBlocks As List(Of SolveBlock) = New List(Of SolveBlock)
        Using trans As AcDb.Transaction = db.TransactionManager.StartTransaction
            Dim bt As AcDb.BlockTable = _
                DirectCast(trans.GetObject(db.BlockTableId, AcDb.OpenMode.ForRead), AcDb.BlockTable)
            For Each btrId As AcDb.ObjectId In bt
                Dim btrCheck As AcDb.BlockTableRecord = _
                    DirectCast(trans.GetObject(btrId, AcDb.OpenMode.ForRead), AcDb.BlockTableRecord)
                If btrCheck.IsLayout OrElse btrCheck.IsAnonymous OrElse _
                    btrCheck.IsDynamicBlock Then 'filters out non-usable BTRs
                    Continue For
                End If
                Dim sb As New SolveBlock(btrCheck, False)
                If Not btrCheck.ExtensionDictionary.IsNull Then
                    Dim xdict As AcDb.DBDictionary = _
                        trans.GetObject(btrCheck.ExtensionDictionary, AcDb.OpenMode.ForRead)
                    If xdict.Contains(GarbeRenDefaults.SolveBlockDictName) Then
                        sb.IsSolveBlock = True
                    End If
                End If
                If sb.IsSolveBlock OrElse ForEdit Then
                    solveBlocks.Add(sb)
                End If
            Next
            ' Sorted by block name so the list order does not depend on block table order.
            Return solveBlocks.OrderBy(Function(sb As SolveBlock) sb.BlockTableRecord.Name).ToList
        End Using
    End Function

    ''' <summary>
    ''' The marker is an empty dictionary whose presence alone means the block is a solve block.
    ''' Each block in the settings is brought into line with its IsSolveBlock value.
    ''' </summary>
    Public Sub SaveSolveBlocks(ByVal sbs As SolveBlockSettings)
        Using sbs.Document.LockDocument
            Try
                Dim db As AcDb.Database = sbs.Document.Database
                Using trans As AcDb.Transaction = db.TransactionManager.StartTransaction
                    For Each sb As SolveBlock In sbs.SolveBlocks
                        Dim btr As AcDb.BlockTableRecord = _
                            DirectCast(trans.GetObject(sb.BlockTableRecord.ObjectId, AcDb.OpenMode.ForRead), AcDb.BlockTableRecord)
                        ' An unflagged block with no extension dictionary is skipped, so saving
                        ' does not create extension dictionaries just to leave them empty.
                        If btr.ExtensionDictionary.IsNull AndAlso _
                                Not sb.IsSolveBlock Then
                            Continue For
                        End If
                        ' Reopening the same id in this transaction upgrades btr to write.
                        ' CreateExtensionDictionary needs the block open for write.
                        trans.GetObject(btr.ObjectId, AcDb.OpenMode.ForWrite)
                        If btr.ExtensionDictionary.IsNull Then
                            btr.CreateExtensionDictionary()
                        End If
                        Dim xdict As AcDb.DBDictionary = _
                            trans.GetObject(btr.ExtensionDictionary, AcDb.OpenMode.ForWrite)
                        ' Any existing marker is deleted and added back only for flagged blocks,
                        ' so clearing a flag removes the marker. The extension dictionary itself
                        ' is kept even if it ends up empty.
                        If xdict.Contains(GarbeRenDefaults.SolveBlockDictName) Then
                            xdict.Remove(xdict.GetAt(GarbeRenDefaults.SolveBlockDictName))
                        End If
                        If sb.IsSolveBlock Then
                            Dim newDict As New AcDb.DBDictionary
                            xdict.SetAt(GarbeRenDefaults.SolveBlockDictName, newDict)
                            trans.AddNewlyCreatedDBObject(newDict, True)
                        End If
                    Next
                    trans.Commit()
                End Using
            Catch ex As Rt.Exception
                MsgBox(ex.Message)
            End Try
        End Using
    End Sub

#End Region

#Region "LayerOpt Tools"

    ''' <summary>
    ''' Works on the working database, not on a passed document. Xref-dependent layers are skipped.
    ''' A layer appears in the result only when its extension dictionary holds the LayerOpt
    ''' dictionary, and its Xrecord then supplies Rule at slot 0.
    ''' </summary>
    Public Function GetAllLayerOpts() As List(Of LayerOpt)
        Dim result As List(Of LayerOpt) = New List(Of LayerOpt)
        Using tx As AcDb.Transaction = AcDb.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim ltable As AcDb.LayerTable = _
                tx.GetObject(AcDb.HostApplicationServices.WorkingDatabase.LayerTableId, AcDb.OpenMode.ForRead)
            For Each layerId As AcDb.ObjectId In ltable
                Dim ltr As AcDb.LayerTableRecord = _
                    tx.GetObject(layerId, AcDb.OpenMode.ForRead)
                If ltr.IsDependent Then Continue For
                Dim xdictId As AcDb.ObjectId = ltr.ExtensionDictionary
                If Not xdictId.IsNull Then
                    Dim xdict As AcDb.DBDictionary = tx.GetObject(ltr.ExtensionDictionary, AcDb.OpenMode.ForRead)
                    If xdict.Contains(GarbeRenDefaults.LayerOptDictName) Then
                        Dim lo As LayerOpt = New LayerOpt
                        lo.LayerTableRecord = ltr
                        Dim xrecDictId As AcDb.ObjectId = xdict.GetAt(GarbeRenDefaults.LayerOptDictName)
                        Dim xrecDict As AcDb.DBDictionary = tx.GetObject(xrecDictId, AcDb.OpenMode.ForRead)
                        Dim dataId As AcDb.ObjectId = xrecDict.GetAt(GarbeRenDefaults.LayerOptXrecName)
                        Dim rec As AcDb.Xrecord = tx.GetObject(dataId, AcDb.OpenMode.ForRead)
                        lo.Rule = CType(rec.Data.AsArray(0).Value, String)
                        ' The else-if part is optional, so a record with a single entry gives only
                        ' Rule. Slot 1 holds the else-if rule text and slot 2 the else-if layer.
                        If rec.Data.AsArray.Count > 1 Then
                            lo.ElseIfRule = CType(rec.Data.AsArray(1).Value, String)
                            ' ElseIfLayer is set only when slot 2 really holds an ObjectId.
                            ' Otherwise it is left at whatever LayerOpt starts with.
                            If TypeOf rec.Data.AsArray(2).Value Is AcDb.ObjectId Then
                                lo.ElseIfLayer = GetLayerModel(AcDb.HostApplicationServices.WorkingDatabase, CType(rec.Data.AsArray(2).Value, AcDb.ObjectId))
                            End If
                        End If
                        result.Add(lo)
                    End If
                End If
            Next
        End Using
        Return result
    End Function

#End Region

#End Region

End Module
