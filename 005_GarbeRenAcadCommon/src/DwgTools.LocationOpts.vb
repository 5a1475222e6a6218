' Reads and writes location-optimisation settings kept in an entity's extension dictionary, under
' a sub-dictionary holding one common Xrecord (a delete flag, DXF 290) and numbered condition
' Xrecords (a rule string at 1, then origin and destination ids at 330). SaveLocationOpt rebuilds
' that sub-dictionary from a LocationOpt and numbers the conditions from 1. GetLocationOpt reads
' it back for one entity. GetAllLocationOpt does the same for each entity in a block table record,
' with an optional filter that keeps only conditions whose rule fails validation. Handles are
' stored as object ids and turned back into handle strings on read.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports Autodesk.AecArch.PropertySets
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Util
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Util
Imports GarbeRen.Acad.Common.Acad
Partial Public Module DwgTools

    ''' <summary>
    ''' Collects a LocationOpt for each entity in btr (model space of the working database by
    ''' default) that carries at least one kept condition; with ErrorsOnly the result holds only
    ''' entities with failing rules.
    ''' </summary>
    Function GetAllLocationOpt(Optional btr As BlockTableRecord = Nothing,
                               Optional ErrorsOnly As Boolean = False) As List(Of LocationOpt)

        Dim XML As String = ""

        If ErrorsOnly Then
            ' The rule XML is loaded only when validation is needed, and is passed to both the
            ' OptRule constructor and ValidRule.
            XML = GarbeRenDefaults.GetGarbeRenXML()
        End If

        ' Null when the active document has no long transaction open; otherwise the loop reads
        ' only entities in its work set.
        Dim longTxId As ObjectId = Application.LongTransactionManager.CurrentLongTransactionFor(Application.DocumentManager.MdiActiveDocument)
        Dim opts As New List(Of LocationOpt)

        Using tx As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

            Dim LongTx As LongTransaction = Nothing
            If Not longTxId.IsNull Then
                LongTx = CType(tx.GetObject(longTxId, OpenMode.ForRead), LongTransaction)
            End If

            If btr Is Nothing Then
                btr = CType(tx.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead), BlockTableRecord)
            End If

            ' Each id is cast to Entity, so btr is expected to hold only entities.
            For Each id As ObjectId In btr
                If LongTx IsNot Nothing AndAlso
                    Not LongTx.WorkSetHas(id, False) Then
                    'Do Nothing
                Else
                    Dim ent As Entity = DirectCast(tx.GetObject(id, OpenMode.ForRead), Entity)
                    Dim extDictID As ObjectId = ent.ExtensionDictionary
                    If extDictID.IsNull Then Continue For
                    Dim extDict As DBDictionary = CType(tx.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                    If Not extDict.Contains(GarbeRenDefaults.LocationOptDictName) Then Continue For
                    Dim Err As Boolean = False
                    Dim opt As New LocationOpt
                    opt.Ent = ent
                    Dim scl As ObservableCollection(Of LocationOptCond) = New ObservableCollection(Of LocationOptCond)
                    opt.Conditions = scl

                    Dim ptDictId As ObjectId = extDict.GetAt(GarbeRenDefaults.LocationOptDictName)
                    Dim ptDict As DBDictionary = CType(tx.GetObject(ptDictId, OpenMode.ForRead), DBDictionary)
                    ' need to get the conditions out in order
                    Dim CondCount As Integer = ptDict.Count - 1
                    ' One dictionary entry is the common record, so the rest are conditions; with
                    ' the common record plus 3 conditions, Count is 4 and records 1 to 3 are read.
                    ' GetAt throws if a numbered record is absent, and that exception is not
                    ' caught here.
                    For i As Integer = 1 To CondCount
                        Err = False
                        Dim cond As New LocationOptCond(opt, "")
                        Dim xId As ObjectId = ptDict.GetAt(GarbeRenDefaults.LocationOptConditionXrecName & i)
                        Dim xRec As Xrecord = CType(tx.GetObject(xId, OpenMode.ForRead), Xrecord)
                        ' A record without data is added as a blank condition before any
                        ' filtering, so it appears even when ErrorsOnly is set.
                        If xRec.Data Is Nothing OrElse xRec.Data.AsArray().Length = 0 Then
                            scl.Add(cond)
                            Continue For
                        End If
                        cond.Rule = CStr(xRec.Data.AsArray().ElementAt(0).Value)
                        If ErrorsOnly Then
                            Dim lsRule As New OptRule(XML, cond.Rule)
                            Dim vp As RulePart = lsRule.ValidRule(XML)
                            ' A non-null RulePart from ValidRule marks the condition as failing.
                            If vp IsNot Nothing Then
                                Err = True
                            End If
                        End If

                        ' Only AutoCAD runtime exceptions, such as from GetObject on a null or
                        ' erased id, are caught; the condition then keeps its default origin
                        ' handle.
                        Try
                            Dim OriginId As ObjectId = CType(xRec.Data.AsArray().ElementAt(1).Value, ObjectId)
                            Dim OriginObj As DBObject = tx.GetObject(OriginId, OpenMode.ForRead)
                            cond.OriginHandle = OriginObj.Handle.ToString
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        End Try

                        Try
                            Dim DestinationId As ObjectId = CType(xRec.Data.AsArray().ElementAt(2).Value, ObjectId)
                            Dim DestinationObj As DBObject = tx.GetObject(DestinationId, OpenMode.ForRead)
                            cond.DestinationHandle = DestinationObj.Handle.ToString
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        End Try

                        ' Without ErrorsOnly every condition is kept; with it, only those flagged
                        ' by validation.
                        If Not ErrorsOnly OrElse ErrorsOnly And Err Then
                            scl.Add(cond)
                        End If

                    Next
                    ' In ErrorsOnly mode an entity whose rules all pass ends up with no conditions
                    ' and is left out of the result.
                    If opt.Conditions.Count > 0 Then
                        Dim xObjID As ObjectId = ptDict.GetAt(GarbeRenDefaults.LocationOptCommonXrecName)
                        Dim xRec As Xrecord = CType(tx.GetObject(xObjID, OpenMode.ForRead), Xrecord)
                        ' The delete flag is the first and only value of the common record.
                        Dim lsDelete As TypedValue = xRec.Data.AsArray().ElementAt(0)
                        opt.Delete = CBool(lsDelete.Value)
                        opts.Add(opt)
                    End If
                End If
            Next
        End Using
        Return opts

    End Function


    ''' <summary>
    ''' Builds a LocationOpt for a single entity, with no work-set check or validation; Ent is
    ''' always set, and Conditions and Delete are filled only when the stored dictionary exists.
    ''' </summary>
    Public Function GetLocationOpt(ent As Entity) As LocationOpt

        Dim opt As New LocationOpt
        opt.Ent = ent

        ' Exit Try on a missing extension dictionary or sub-dictionary leaves the Using block,
        ' disposing the read-only transaction, and the partly filled opt is returned.
        Try
            Using tx As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

                Dim extDictID As ObjectId = ent.ExtensionDictionary
                If extDictID.IsNull Then Exit Try
                Dim extDict As DBDictionary = CType(tx.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                If Not extDict.Contains(GarbeRenDefaults.LocationOptDictName) Then Exit Try


                Dim scl As ObservableCollection(Of LocationOptCond) = New ObservableCollection(Of LocationOptCond)
                opt.Conditions = scl

                Dim ptDictId As ObjectId = extDict.GetAt(GarbeRenDefaults.LocationOptDictName)
                Dim ptDict As DBDictionary = CType(tx.GetObject(ptDictId, OpenMode.ForRead), DBDictionary)

                ' Same numbering as in GetAllLocationOpt: entries other than the common record are
                ' read as conditions 1 to Count-1.
                Dim CondCount As Integer = ptDict.Count - 1

                For i As Integer = 1 To CondCount
                    Dim cond As New LocationOptCond(opt, "")
                    Dim xId As ObjectId = ptDict.GetAt(GarbeRenDefaults.LocationOptConditionXrecName & i)
                    Dim xRec As Xrecord = CType(tx.GetObject(xId, OpenMode.ForRead), Xrecord)
                    If xRec.Data Is Nothing OrElse xRec.Data.AsArray().Length = 0 Then
                        scl.Add(cond)
                        Continue For
                    End If
                    cond.Rule = CStr(xRec.Data.AsArray().ElementAt(0).Value)

                    Try
                        Dim OriginId As ObjectId = CType(xRec.Data.AsArray().ElementAt(1).Value, ObjectId)
                        Dim OriginObj As DBObject = tx.GetObject(OriginId, OpenMode.ForRead)
                        cond.OriginHandle = OriginObj.Handle.ToString
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    End Try

                    Try
                        Dim DestinationId As ObjectId = CType(xRec.Data.AsArray().ElementAt(2).Value, ObjectId)
                        Dim DestinationObj As DBObject = tx.GetObject(DestinationId, OpenMode.ForRead)
                        cond.DestinationHandle = DestinationObj.Handle.ToString
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    End Try

                    scl.Add(cond)

                Next

                ' Read after the conditions; if the common record is missing, the resulting
                ' AutoCAD exception is swallowed by the outer Catch and opt keeps its default
                ' Delete value.
                Dim xObjID As ObjectId = ptDict.GetAt(GarbeRenDefaults.LocationOptCommonXrecName)
                Dim xRec2 As Xrecord = CType(tx.GetObject(xObjID, OpenMode.ForRead), Xrecord)
                Dim lsDelete As TypedValue = xRec2.Data.AsArray().ElementAt(0)
                opt.Delete = CBool(lsDelete.Value)

            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
        End Try

        Return opt

    End Function

    ''' <summary>
    ''' Writes opt under ent's extension dictionary, replacing what was stored there, and returns
    ''' True after commit; on an AutoCAD runtime exception it shows the message and returns False,
    ''' and the uncommitted transaction is discarded on dispose.
    ''' </summary>
    Public Function SaveLocationOpt(ent As Entity,
                             opt As LocationOpt) As Boolean

        Try

            Using tx As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

                If ent.ExtensionDictionary.IsNull Then
                    ' The entity is opened for write before the extension dictionary is created.
                    tx.GetObject(ent.ObjectId, OpenMode.ForWrite)
                    ent.CreateExtensionDictionary()
                End If

                Dim extDict As DBDictionary = CType(tx.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
                ' did we create a dictionary already?
                If extDict.Contains(GarbeRenDefaults.LocationOptDictName) Then
                    ' An existing entry goes through EraseEntry before the new dictionary is set
                    ' under the same name.
                    EraseEntry(extDict, GarbeRenDefaults.LocationOptDictName, tx)
                End If
                ' now we create our location optimization dictionary
                Dim ptDict As New DBDictionary
                ' The dictionary's records are treated as hard-owned by it.
                ptDict.TreatElementsAsHard = True

                extDict.SetAt(GarbeRenDefaults.LocationOptDictName, ptDict)  ' new DB dictionary from previous step is now owned by the object
                ' The new dictionary must be registered with the transaction after SetAt gives it
                ' an owner, or it would not be committed with the rest.
                tx.AddNewlyCreatedDBObject(ptDict, True)
                tx.GetObject(ptDict.ObjectId, OpenMode.ForWrite)

                Dim commonXrec As New Xrecord
                ' Group code 290 holds a boolean, which the readers take back with CBool from
                ' index 0.
                Dim commonRb As New ResultBuffer(
                     New TypedValue(290, opt.Delete)
                )
                commonXrec.Data = commonRb
                ptDict.SetAt(GarbeRenDefaults.LocationOptCommonXrecName, commonXrec)
                tx.AddNewlyCreatedDBObject(commonXrec, True)

                ' Numbering starts at 1 to match the readers' loop; two conditions give records 1
                ' and 2, plus the common record, so Count is 3 and the readers read 1 to 2.
                Dim count As Integer = 1
                For Each cond As LocationOptCond In opt.Conditions
                    'get validated lines and arcs
                    Dim rb As ResultBuffer
                    Dim condXrec As New Xrecord

                    ' A condition whose origin or destination handle does not resolve keeps its
                    ' rule with a null id there, which the readers pass over (the solve then
                    ' leaves the object where it is); every record keeps the rule at 0.
                        rb = New ResultBuffer(
                            New TypedValue(1, cond.Rule),
                            New TypedValue(330, GetObjectIdByHandle(cond.OriginHandle)),
                            New TypedValue(330, GetObjectIdByHandle(cond.DestinationHandle))
                            )

                    condXrec.Data = rb

                    ptDict.SetAt(GarbeRenDefaults.LocationOptConditionXrecName & count, condXrec)
                    tx.AddNewlyCreatedDBObject(condXrec, True)

                    count += 1
                Next

                ' Nothing is kept unless this commit runs; any exception before it leaves the
                ' drawing unchanged.
                tx.Commit()
                Return True

            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

End Module
