' Stores and reads rule settings for layers and entities, kept in each owner's extension
' dictionary as an Xrecord inside a named sub-dictionary. The Xrecord holds the rule text, an
' else-if rule, an else-if layer (a hard pointer, or empty text), and for entities a
' release-anchor flag. The save methods erase any existing sub-dictionary and rebuild it in one
' committed transaction. The readers decode that same value layout and return Nothing when the
' sub-dictionary is absent. GetAllObjectOpts applies the single-entity read across a block table
' record, with optional filtering by rule validation errors.
Option Explicit On
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports LSCommon = GarbeRen.Common
Imports LSCommonModels = GarbeRen.Common.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Acad.Common.Models

Partial Public Module DwgTools

    ''' <summary>
    ''' Reads inside a transaction on the layer's own database that is never committed, so it only
    ''' opens objects for read. Nothing is returned when the layer has no extension dictionary or
    ''' the dictionary lacks the layer-opt entry.
    ''' </summary>
    Public Function GetLayerOpt(ltr As LayerTableRecord) As LayerOpt
        Using tr As Transaction = ltr.Database.TransactionManager.StartTransaction
            Dim dictId As ObjectId = ltr.ExtensionDictionary
            If Not dictId.IsNull Then
                Dim dict = CType(tr.GetObject(ltr.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                If dict.Contains(GarbeRenDefaults.LayerOptDictName) Then
                    Dim lo As New LayerOpt
                    lo.LayerTableRecord = ltr
                    Dim soDictId As ObjectId = dict.GetAt(GarbeRenDefaults.LayerOptDictName)
                    Dim soDict = CType(tr.GetObject(soDictId, OpenMode.ForRead), DBDictionary)
                    Dim optXRecId As ObjectId = soDict.GetAt(GarbeRenDefaults.LayerOptXrecName)
                    Dim optXRec = CType(tr.GetObject(optXRecId, OpenMode.ForRead), Xrecord)
                    lo.Rule = optXRec.Data.AsArray(0).Value

                    ' SaveLayerOpt always writes at least three values, so a count above one means
                    ' index 2 exists. Example: an empty else-if rule is saved as [rule, "", "",
                    ' False]; index 2 is text, not an ObjectId, so ElseIfLayer stays unset.
                    If optXRec.Data.AsArray.Count > 1 Then
                        lo.ElseIfRule = optXRec.Data.AsArray(1).Value
                        If TypeOf optXRec.Data.AsArray(2).Value Is ObjectId Then lo.ElseIfLayer = GetLayerModel(ltr.Database, optXRec.Data.AsArray(2).Value)
                    End If

                    Return lo
                End If
            End If

        End Using
        Return Nothing
    End Function
    ''' <summary>
    ''' Takes a document lock around the write. AutoCAD runtime errors are shown in a message box
    ''' and swallowed; the transaction is then disposed uncommitted, so nothing from the failed call
    ''' is kept.
    ''' </summary>
    Public Sub SaveLayerOpt(doc As Document, ltr As LayerTableRecord, lo As LayerOpt)
        Try
            Using doclock As DocumentLock = doc.LockDocument
                Using tr As Transaction = doc.Database.TransactionManager.StartTransaction
                    If ltr.ExtensionDictionary.IsNull Then
                        ' The layer record is opened for write in this transaction before its
                        ' extension dictionary is created.
                        tr.GetObject(ltr.ObjectId, OpenMode.ForWrite)
                        ltr.CreateExtensionDictionary()
                    End If

                    Dim dict = CType(tr.GetObject(ltr.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
                    ' The whole sub-dictionary is replaced rather than its Xrecord being edited,
                    ' so no entries from an earlier save survive.
                    If dict.Contains(GarbeRenDefaults.LayerOptDictName) Then
                        EraseEntry(dict, GarbeRenDefaults.LayerOptDictName, tr)
                    End If

                    Dim soDict = New DBDictionary
                    ' The dictionary's references to its entries are treated as hard references.
                    soDict.TreatElementsAsHard = True
                    dict.SetAt(GarbeRenDefaults.LayerOptDictName, soDict)
                    ' SetAt has to come first so the dictionary is owned by the extension
                    ' dictionary; adding it to the transaction then makes it part of the database
                    ' on commit.
                    tr.AddNewlyCreatedDBObject(soDict, True)
                    tr.GetObject(soDict.ObjectId, OpenMode.ForWrite)

                    Dim optXRec As New Xrecord
                    ' Rule and ElseIfRule must not be Nothing, because Trim is called on both. A
                    ' null reference is not an AutoCAD runtime exception, so the handler below
                    ' does not catch it.
                    Dim optRB As New ResultBuffer(New TypedValue(DxfCode.Text, lo.Rule.Trim))
                    optRB.Add(New TypedValue(DxfCode.Text, lo.ElseIfRule.Trim))
                    ' An empty else-if rule gives four values ending in empty text and False. A
                    ' non-empty one gives three values, ending in either a layer pointer or empty
                    ' text.
                    If String.IsNullOrEmpty(lo.ElseIfRule) Then
                        optRB.Add(New TypedValue(DxfCode.Text, ""))
                        optRB.Add(New TypedValue(DxfCode.Bool, False))
                    Else
                        ' ElseIfLayer must be set when an else-if rule is given. The layer is
                        ' looked up by name, and a hard pointer is written only for a valid id, so
                        ' a missing layer is stored as empty text.
                        If Not String.IsNullOrEmpty(lo.ElseIfRule) AndAlso GetLayerId(doc.Database, lo.ElseIfLayer.Name).IsValid Then
                            optRB.Add(New TypedValue(DxfCode.HardPointerId, GetLayerId(doc.Database, lo.ElseIfLayer.Name)))
                        Else
                            optRB.Add(New TypedValue(DxfCode.Text, ""))
                        End If
                    End If
                    optXRec.Data = optRB
                    soDict.SetAt(GarbeRenDefaults.LayerOptXrecName, optXRec)
                    tr.AddNewlyCreatedDBObject(optXRec, True)

                    tr.Commit()
                End Using
            End Using

        Catch ae As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ae.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Without a block table record, the working database's model space is scanned. The active
    ''' document's long transaction, when present, limits the scan to entities in its work set.
    ''' </summary>
    Public Function GetAllObjectOpts(Optional btr As BlockTableRecord = Nothing,
                                     Optional ErrorsOnly As Boolean = False) As List(Of ObjectOpt)
        Dim lsXML As String = ""
        ' The XML is loaded only when it is needed for rule validation.
        If ErrorsOnly Then lsXML = GarbeRenDefaults.GetGarbeRenXML
        Dim ltxnId As ObjectId = Autodesk.AutoCAD.ApplicationServices.Core.Application.LongTransactionManager.CurrentLongTransactionFor(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument)
        Dim objectOptList As New List(Of ObjectOpt)
        Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim longTrans As LongTransaction = Nothing
            If Not ltxnId.IsNull Then
                longTrans = CType(trans.GetObject(ltxnId, OpenMode.ForRead), LongTransaction)
            End If
            If btr Is Nothing Then btr = CType(trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead), BlockTableRecord)
            For Each objId As ObjectId In btr
                If longTrans IsNot Nothing Then
                    If Not longTrans.WorkSetHas(objId, False) Then Continue For
                End If
                Dim ent As Entity = trans.GetObject(objId, OpenMode.ForRead)
                ' Erased entities are skipped even though the block record still enumerates them.
                If ent.IsErased Then Continue For
                Dim dictId As ObjectId = ent.ExtensionDictionary
                If Not dictId.IsNull Then
                    Dim dict = CType(trans.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                    If dict.Contains(GarbeRenDefaults.ObjectOptDictName) Then
                        Dim errorfound As Boolean = False
                        Dim soDictId As ObjectId = dict.GetAt(GarbeRenDefaults.ObjectOptDictName)
                        Dim soDict = CType(trans.GetObject(soDictId, OpenMode.ForRead), DBDictionary)
                        Dim optXRecId As ObjectId = soDict.GetAt(GarbeRenDefaults.ObjectOptXrecName)
                        Dim optXRec = CType(trans.GetObject(optXRecId, OpenMode.ForRead), Xrecord)
                        Dim oo As New ObjectOpt
                        oo.Ent = ent
                        ' Ents holds just this one entity here; GetObjectOpt leaves it unfilled.
                        oo.Ents.Add(ent)
                        oo.Rule = optXRec.Data.AsArray(0).Value

                        If ErrorsOnly Then
                            ' A non-Nothing RulePart from ValidRule counts as an error. The rule
                            ' and the else-if rule are both checked, and either one failing flags
                            ' the entity.
                            Dim optRule As New LSCommonModels.OptRule(lsXML, oo.Rule)
                            Dim partAttr As LSCommonModels.RulePart = optRule.ValidRule(lsXML)
                            If partAttr IsNot Nothing Then errorfound = True
                        End If

                        If optXRec.Data.AsArray.Count > 1 Then
                            oo.ElseIfRule = optXRec.Data.AsArray(1).Value
                            If ErrorsOnly Then
                                Dim optRule As New LSCommonModels.OptRule(lsXML, oo.ElseIfRule)
                                Dim partAttr As LSCommonModels.RulePart = optRule.ValidRule(lsXML)
                                If partAttr IsNot Nothing Then errorfound = True
                            End If
                            If TypeOf optXRec.Data.AsArray(2).Value Is ObjectId Then oo.ElseIfLayer = GetLayerModel(HostApplicationServices.WorkingDatabase, optXRec.Data.AsArray(2).Value)
                            ' SaveObjectOpt writes four values, so ReleaseAnchor is read back.
                            ' With an empty else-if rule that fourth value is always False,
                            ' whatever ReleaseAnchor held when saved.
                            If optXRec.Data.AsArray.Count > 3 Then oo.ReleaseAnchor = optXRec.Data.AsArray(3).Value
                        End If

                        ' Without ErrorsOnly every entity carrying the entry is returned; with it,
                        ' only flagged ones are.
                        If ErrorsOnly = False OrElse (ErrorsOnly And errorfound) Then objectOptList.Add(oo)

                    End If
                End If
            Next objId
        End Using
        Return objectOptList
    End Function

    ''' <summary>
    ''' Uses the same decoding as GetAllObjectOpts but does no validation, reading through a
    ''' transaction on the working database. The entity is expected to belong to that database.
    ''' </summary>
    Public Function GetObjectOpt(ent As Entity) As ObjectOpt
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Dim dictId As ObjectId = ent.ExtensionDictionary
            If Not dictId.IsNull Then
                Dim dict = CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                If dict.Contains(GarbeRenDefaults.ObjectOptDictName) Then
                    Dim oo As New ObjectOpt
                    oo.Ent = ent
                    Dim soDictId As ObjectId = dict.GetAt(GarbeRenDefaults.ObjectOptDictName)
                    Dim soDict = CType(tr.GetObject(soDictId, OpenMode.ForRead), DBDictionary)
                    Dim optXRecId As ObjectId = soDict.GetAt(GarbeRenDefaults.ObjectOptXrecName)
                    Dim optXRec = CType(tr.GetObject(optXRecId, OpenMode.ForRead), Xrecord)
                    oo.Rule = optXRec.Data.AsArray(0).Value

                    If optXRec.Data.AsArray.Count > 1 Then
                        oo.ElseIfRule = optXRec.Data.AsArray(1).Value
                        If TypeOf optXRec.Data.AsArray(2).Value Is ObjectId Then oo.ElseIfLayer = GetLayerModel(HostApplicationServices.WorkingDatabase, optXRec.Data.AsArray(2).Value)
                        If optXRec.Data.AsArray.Count > 3 Then oo.ReleaseAnchor = optXRec.Data.AsArray(3).Value
                    End If

                    Return oo
                End If
            End If
        End Using
        Return Nothing
    End Function
    ''' <summary>
    ''' Writes through the working database and, unlike SaveLayerOpt, takes no document lock itself.
    ''' Errors are handled the same way: a message box, and no commit.
    ''' </summary>
    Public Sub SaveObjectOpt(ent As Entity, oo As ObjectOpt)

        Try
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                If ent.ExtensionDictionary.IsNull Then
                    tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                    ent.CreateExtensionDictionary()
                End If

                Dim dict = CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
                If dict.Contains(GarbeRenDefaults.ObjectOptDictName) Then
                    EraseEntry(dict, GarbeRenDefaults.ObjectOptDictName, tr)
                End If

                Dim soDict = New DBDictionary
                soDict.TreatElementsAsHard = True
                dict.SetAt(GarbeRenDefaults.ObjectOptDictName, soDict)
                tr.AddNewlyCreatedDBObject(soDict, True)
                tr.GetObject(soDict.ObjectId, OpenMode.ForWrite)

                Dim optXRec As New Xrecord
                Dim optRB As New ResultBuffer(New TypedValue(DxfCode.Text, oo.Rule.Trim))
                optRB.Add(New TypedValue(DxfCode.Text, oo.ElseIfRule.Trim))
                ' ReleaseAnchor is stored only when an else-if rule exists. Example: ElseIfRule ""
                ' with ReleaseAnchor True is saved as [rule, "", "", False] and reads back False.
                If String.IsNullOrEmpty(oo.ElseIfRule) Then
                    optRB.Add(New TypedValue(DxfCode.Text, ""))
                    optRB.Add(New TypedValue(DxfCode.Bool, False))
                Else
                    If Not String.IsNullOrEmpty(oo.ElseIfRule) AndAlso GetLayerId(HostApplicationServices.WorkingDatabase, oo.ElseIfLayer.Name).IsValid Then
                        optRB.Add(New TypedValue(DxfCode.HardPointerId, GetLayerId(HostApplicationServices.WorkingDatabase, oo.ElseIfLayer.Name)))
                    Else
                        optRB.Add(New TypedValue(DxfCode.Text, ""))
                    End If
                    optRB.Add(New TypedValue(DxfCode.Bool, oo.ReleaseAnchor))
                End If
                optXRec.Data = optRB
                soDict.SetAt(GarbeRenDefaults.ObjectOptXrecName, optXRec)
                tr.AddNewlyCreatedDBObject(optXRec, True)

                ' The erase of the old entry and both new objects become permanent together here.
                tr.Commit()
            End Using

        Catch ae As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ae.Message)

        End Try
    End Sub

End Module
