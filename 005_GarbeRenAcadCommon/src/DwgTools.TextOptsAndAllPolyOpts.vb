Imports System.Reflection
Imports System.Runtime.InteropServices

Imports GarbeRen.Acad.Common.Enums
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.Common.Models

'Common Utilities
Imports Acad = Autodesk.AutoCAD.ApplicationServices
Imports AcCm = Autodesk.AutoCAD.Colors
Imports AcDb = Autodesk.AutoCAD.DatabaseServices
Imports AcEd = Autodesk.AutoCAD.EditorInput
Imports AcGe = Autodesk.AutoCAD.Geometry
Imports AcGi = Autodesk.AutoCAD.GraphicsInterface
Imports AcGs = Autodesk.AutoCAD.GraphicsSystem
Imports AcRx = Autodesk.AutoCAD.Runtime

Partial Public Module DwgTools

#Region "Textopt"
    Public Function GetAllTextOpts(Optional btr As AcDb.BlockTableRecord = Nothing, Optional ErrorsOnly As Boolean = False) As List(Of TextOpt)

        ' The user XML is only loaded when filtering for errors. Otherwise the rules are never
        ' validated.
        Dim UserXml As String = ""

        'ErrorsOnly can be passed to get only 'corrupt' opts that the user should deal with in the GUI
        If ErrorsOnly = True Then
            UserXml = GarbeRenDefaults.GetGarbeRenXML
        End If

        ' The long transaction is looked up for the active document, while reads go through
        ' the working database.
        Dim longTransactionId As AcDb.ObjectId = Autodesk.AutoCAD.ApplicationServices.Core.Application.LongTransactionManager.CurrentLongTransactionFor(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument)
        Dim result As List(Of TextOpt) = New List(Of TextOpt)

        Using trans As AcDb.Transaction = AcDb.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            'New way to track errors is as follows:
            'First, test the xml on each textopt.  If "ErrorsOnly" then only return the Textopts that fail without user Xml

            'Ensure that we're using the current-world view
            Dim longTransaction As AcDb.LongTransaction = Nothing 'this is only set if we are working an Long Transaction

            ' When a long transaction is active, only objects in its work set are listed.
            ' Entries outside it are skipped below.
            If Not longTransactionId.IsNull Then
                longTransaction = trans.GetObject(longTransactionId, AcDb.OpenMode.ForRead)
            End If

            'You can pass a Block table record during edit situations
            If btr Is Nothing Then
                ' Model space is used when no block table record is passed in.
                btr = trans.GetObject(AcDb.SymbolUtilityServices.GetBlockModelSpaceId(AcDb.HostApplicationServices.WorkingDatabase), AcDb.OpenMode.ForRead)
            End If

            For Each entId As AcDb.ObjectId In btr
                If longTransaction IsNot Nothing Then
                    If Not longTransaction.WorkSetHas(entId, False) Then
                        Continue For
                    End If
                End If

                ' Every entry is cast to Entity, so the block table record must contain only
                ' entities.
                Dim ent = DirectCast(trans.GetObject(entId, AcDb.OpenMode.ForRead), AcDb.Entity)
                ' Erased entries can still appear when iterating the block table record, so
                ' they are skipped.
                If ent.IsErased Then
                    Continue For
                End If

                If Not ent.ExtensionDictionary.IsNull Then

                    'Get the dictionary of opts on this polyline
                    Dim opts As AcDb.DBDictionary = DirectCast(trans.GetObject(ent.ExtensionDictionary, AcDb.OpenMode.ForRead), AcDb.DBDictionary)

                    If opts.Contains(GarbeRenDefaults.TextOptDictName) Then
                        'Assume at this point there's ONE opt for one polyline
                        Dim errorFound As Boolean = False
                        ' A TextOpt is built for each entity that holds the text opt
                        ' dictionary. It is only added to the result if it ends up with
                        ' conditions.
                        Dim output As New TextOpt(ent)
                        output.Conditions = New System.Collections.ObjectModel.ObservableCollection(Of TextOptCond)

                        Dim innerDictID As AcDb.ObjectId = opts.GetAt(GarbeRenDefaults.TextOptDictName)
                        Dim innerDict As AcDb.DBDictionary = trans.GetObject(innerDictID, AcDb.OpenMode.ForRead)
                        Dim innerDictCount As Integer = innerDict.Count

                        ' Conditions are looked up by name, numbered from 1 up to the entry
                        ' count, so they come back in saved order. This matches the numbering
                        ' SaveTextOpt writes, starting at 1.
                        For i = 1 To innerDictCount
                            errorFound = False
                            Dim cond As New TextOptCond(output, "")  'passing output as the parent
                            Dim curItemID As AcDb.ObjectId = innerDict.GetAt(GarbeRenDefaults.TextOptConditionXrecName & i)
                            Dim itemXRec As AcDb.Xrecord = trans.GetObject(curItemID, AcDb.OpenMode.ForRead)

                            ' The positions follow the ResultBuffer order in SaveTextOpt:
                            ' rule, prefix, text, suffix, then the boolean replace flag.
                            ' Changing one side without the other will mix up the fields.
                            cond.Rule = itemXRec.Data.AsArray.ElementAt(0).Value
                            cond.Prefix = itemXRec.Data.AsArray.ElementAt(1).Value
                            cond.Text = itemXRec.Data.AsArray.ElementAt(2).Value
                            cond.Suffix = itemXRec.Data.AsArray.ElementAt(3).Value
                            cond.ReplaceText = itemXRec.Data.AsArray.ElementAt(4).Value

                            If ErrorsOnly = True Then
                                'Test for valid XML on 'my' qualifier if we are only looking for errors
                                Dim condRule As New OptRule(UserXml, cond.Rule)
                                ' A non-Nothing RulePart from ValidRule counts as a failed
                                ' rule against the user's XML.
                                Dim test As RulePart = condRule.ValidRule(UserXml)
                                If test IsNot Nothing Then
                                    'If so, we mark this cond as TRUE for an error
                                    errorFound = True
                                End If
                            End If

                            If ErrorsOnly = False OrElse (ErrorsOnly And errorFound) Then
                                output.Conditions.Add(cond)
                            End If

                        Next

                        ' Entities with no kept conditions are left out. In errors-only mode,
                        ' this drops every entity whose rules all pass.
                        If output.Conditions.Count > 0 Then
                            result.Add(output)
                        End If

                    End If

                End If

            Next

        End Using

        ' Returns an empty list, never Nothing, when no entity holds text opts.
        Return result

    End Function

    ''' <summary>
    ''' Returns a collection of opt conditions for a given item
    ''' </summary>
    Public Function GetTextOpt(ent As AcDb.Entity) As TextOpt

        'Create a TextOpt for this
        Dim result As New TextOpt(ent)

        ' Only AutoCAD exceptions are swallowed. In that case, whatever conditions were read
        ' before the error decide the return value.
        Try
            'Start a transaction
            Using trans As AcDb.Transaction = AcDb.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                ' This transaction only reads and is never committed.
                If Not ent.ExtensionDictionary.IsNull Then
                    'Get the dictionary of opts on this polyline
                    Dim opts As AcDb.DBDictionary = DirectCast(trans.GetObject(ent.ExtensionDictionary, AcDb.OpenMode.ForRead), AcDb.DBDictionary)

                    If opts.Contains(GarbeRenDefaults.TextOptDictName) Then
                        'Assume at this point there's ONE opt for one polyline
                        result.Conditions = New System.Collections.ObjectModel.ObservableCollection(Of TextOptCond)

                        Dim innerDictID As AcDb.ObjectId = opts.GetAt(GarbeRenDefaults.TextOptDictName)
                        Dim innerDict As AcDb.DBDictionary = trans.GetObject(innerDictID, AcDb.OpenMode.ForRead)
                        Dim innerDictCount As Integer = innerDict.Count
                        For i = 1 To innerDictCount
                            Dim cond As New TextOptCond(result, "")  'passing result as the parent
                            Dim curItemID As AcDb.ObjectId = innerDict.GetAt(GarbeRenDefaults.TextOptConditionXrecName & i)
                            Dim itemXRec As AcDb.Xrecord = trans.GetObject(curItemID, AcDb.OpenMode.ForRead)

                            cond.Rule = itemXRec.Data.AsArray.ElementAt(0).Value
                            cond.Prefix = itemXRec.Data.AsArray.ElementAt(1).Value
                            cond.Text = itemXRec.Data.AsArray.ElementAt(2).Value
                            cond.Suffix = itemXRec.Data.AsArray.ElementAt(3).Value
                            cond.ReplaceText = itemXRec.Data.AsArray.ElementAt(4).Value

                            result.Conditions.Add(cond)
                        Next

                    End If
                End If

            End Using
        Catch ex As AcRx.Exception
            'Nothing here so bypass
        End Try

        ' Returns Nothing rather than an empty TextOpt when the entity holds no conditions.
        If result.Conditions.Count > 0 Then

            Return result

        Else

            Return Nothing

        End If
    End Function

    ''' <summary>
    ''' Save the users options for a given line to a database object, overwriting whatever's already there.
    ''' </summary>
    ''' <param name="ent">Entity</param>
    ''' <param name="opt">Entity option</param>
    Public Sub SaveTextOpt(ent As AcDb.Entity, opt As TextOpt)
        Try
            Using trans As AcDb.Transaction = AcDb.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

                Dim itemDict As AcDb.DBDictionary

                ' Creating the extension dictionary modifies the entity, so it must be open
                ' for write first.
                If ent.ExtensionDictionary.IsNull = True Then
                    'We may need to make a write-enabled version of this line
                    trans.GetObject(ent.ObjectId, AcDb.OpenMode.ForWrite)
                    ent.CreateExtensionDictionary()
                End If

                'Generally a write-enabled dictionary at this point
                itemDict = DirectCast(trans.GetObject(ent.ExtensionDictionary, AcDb.OpenMode.ForWrite), AcDb.DBDictionary)

                'Clear the 'all textopt' option and create a fresh one
                'See if there's already an options dictionary
                If itemDict.Contains(GarbeRenDefaults.TextOptDictName) Then
                    ' The whole inner dictionary is replaced rather than edited entry by
                    ' entry. Otherwise numbered xrecords left over from a longer earlier list
                    ' would still be read back as conditions.
                    EraseEntry(itemDict, GarbeRenDefaults.TextOptDictName, trans)
                End If
                Dim innerDict As New AcDb.DBDictionary
                ' The dictionary holds its xrecords as hard references.
                innerDict.TreatElementsAsHard = True
                itemDict.SetAt(GarbeRenDefaults.TextOptDictName, innerDict)
                ' SetAt comes first so the dictionary has an owner before it is added to the
                ' transaction.
                trans.AddNewlyCreatedDBObject(innerDict, True)

                'Trans trick here
                trans.GetObject(innerDict.ObjectId, AcDb.OpenMode.ForWrite)
                ' Numbering starts at 1 to match the readers' loops.
                Dim cnt As Integer = 1 'for the names of the Xrecords added
                For Each cond As TextOptCond In opt.Conditions
                    Dim data As AcDb.ResultBuffer
                    Dim itm As New AcDb.Xrecord
                    data = New AcDb.ResultBuffer(New AcDb.TypedValue(CInt(AcDb.DxfCode.Text), cond.Rule),
                                                 New AcDb.TypedValue(CInt(AcDb.DxfCode.Text), cond.Prefix),
                                                 New AcDb.TypedValue(CInt(AcDb.DxfCode.Text), cond.Text),
                                                 New AcDb.TypedValue(CInt(AcDb.DxfCode.Text), cond.Suffix),
                                                 New AcDb.TypedValue(CInt(AcDb.DxfCode.Bool), cond.ReplaceText))
                    itm.Data = data
                    innerDict.SetAt(GarbeRenDefaults.TextOptConditionXrecName & cnt, itm)
                    trans.AddNewlyCreatedDBObject(itm, True)
                    cnt += 1
                Next
                ' Nothing is written until every condition has been added. If an exception
                ' occurs before this line, the transaction is disposed without committing and
                ' the drawing stays unchanged.
                trans.Commit()
            End Using
        Catch ex As AcRx.Exception
            ' AutoCAD errors are shown to the user and not rethrown, so callers can't tell
            ' whether the save worked.
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region

#Region "PolyOpt"

    ''' <summary>
    ''' Returns a list of opts for ALL polylines in this document
    ''' </summary>
    Public Function GetAllPolyOpts(Optional btr As AcDb.BlockTableRecord = Nothing, Optional ErrorsOnly As Boolean = False) As List(Of PolyOpt)

        Dim UserXml As String = ""
        'ErrorsOnly can be passed to get only 'corrupt' opts that the user should deal wit htin the GUI
        If ErrorsOnly = True Then
            UserXml = GarbeRenDefaults.GetGarbeRenXML
        End If

        Dim longTransactionId As AcDb.ObjectId = Autodesk.AutoCAD.ApplicationServices.Core.Application.LongTransactionManager.CurrentLongTransactionFor(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument)
        Dim result As List(Of PolyOpt) = New List(Of PolyOpt)

        Using trans As AcDb.Transaction = AcDb.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

            'Ensure that we're using the current-world view
            Dim longTransaction As AcDb.LongTransaction = Nothing 'this is only set if we are working an Long Transaction

            If Not longTransactionId.IsNull Then
                longTransaction = trans.GetObject(longTransactionId, AcDb.OpenMode.ForRead)
            End If

            'You can pass a Block table record during edit situations
            If btr Is Nothing Then
                btr = trans.GetObject(AcDb.SymbolUtilityServices.GetBlockModelSpaceId(AcDb.HostApplicationServices.WorkingDatabase), AcDb.OpenMode.ForRead)
            End If

            For Each entId As AcDb.ObjectId In btr
                If longTransaction IsNot Nothing Then
                    If Not longTransaction.WorkSetHas(entId, False) Then
                        Continue For
                    End If
                End If

                ' The class is checked on the ObjectId before opening, so non-polyline
                ' entities are never opened.
                If entId.ObjectClass.IsDerivedFrom(AcRx.RXObject.GetClass(GetType(AcDb.Polyline))) Then
                    Dim poly = DirectCast(trans.GetObject(entId, AcDb.OpenMode.ForRead), AcDb.Polyline)

                    If Not poly.ExtensionDictionary.IsNull Then

                        'Get the dictionary of opts on this polyline
                        Dim opts As AcDb.DBDictionary = DirectCast(trans.GetObject(poly.ExtensionDictionary, AcDb.OpenMode.ForRead), AcDb.DBDictionary)

                        If opts.Contains(GarbeRenDefaults.PolyOptDictName) Then
                            'Assume at this point there's ONE opt for one polyline
                            Dim errorFound As Boolean = False
                            Dim output As New PolyOpt
                            output.Polyline = poly
                            ' The area is copied when the opts are read and is not updated if
                            ' the polyline changes later.
                            output.Area = poly.Area
                            Dim oc As New System.Collections.ObjectModel.ObservableCollection(Of PolyOptCond)
                            output.Conditions = oc

                            Dim innerDictID As AcDb.ObjectId = opts.GetAt(GarbeRenDefaults.PolyOptDictName)
                            Dim innerDict As AcDb.DBDictionary = trans.GetObject(innerDictID, AcDb.OpenMode.ForRead)
                            ' The common xrecord sits in the same dictionary as the numbered
                            ' condition xrecords, so it is left out of the count. With 4
                            ' entries, conditions 1 to 3 are read.
                            Dim innerDictCount As Integer = innerDict.Count - 1 '-1 since the common data is there
                            For i = 1 To innerDictCount
                                errorFound = False
                                Dim cond As New PolyOptCond(output, "")  'passing output as the parent
                                Dim curItemID As AcDb.ObjectId = innerDict.GetAt(GarbeRenDefaults.PolyOptConditionXrecName & i)
                                Dim itemXRec As AcDb.Xrecord = trans.GetObject(curItemID, AcDb.OpenMode.ForRead)

                                cond.Rule = itemXRec.Data.AsArray.ElementAt(0).Value

                                If ErrorsOnly = True Then
                                    'Test for valid XML on 'my' qualifier if we are only looking for errors
                                    Dim condRule As New OptRule(UserXml, cond.Rule)
                                    Dim test As RulePart = condRule.ValidRule(UserXml)
                                    If test IsNot Nothing Then
                                        'If so, we mark this cond as TRUE for an error
                                        errorFound = True
                                    End If
                                End If

                                If ErrorsOnly = False OrElse (ErrorsOnly And errorFound) Then
                                    oc.Add(cond)

                                    ' Records with three or more values also hold origin and
                                    ' destination object ids at positions 1 and 2. Records
                                    ' holding only the rule leave both handles unset.
                                    If itemXRec.Data.AsArray.Count >= 3 Then
                                        'We could have a case where the origin poly and destination are not available
                                        'Originally this code threw an eKeyNotFound but should not (errant case)

                                        Try
                                            ' An id whose object can't be opened leaves the
                                            ' handle unset instead of failing the whole read.
                                            cond.OriginHandle = trans.GetObject(itemXRec.Data.AsArray.ElementAt(1).Value, AcDb.OpenMode.ForRead).Handle.ToString
                                        Catch ex As AcRx.Exception
                                        End Try

                                        'Destination
                                        Try
                                            cond.DestinationHandle = trans.GetObject(itemXRec.Data.AsArray.ElementAt(2).Value, AcDb.OpenMode.ForRead).Handle.ToString
                                        Catch ex As AcRx.Exception

                                        End Try
                                    End If
                                End If
                            Next

                            If output.Conditions.Count > 0 Then
                                'Stretch is put on the polyopt xrec interestingly
                                Dim commID As AcDb.ObjectId = innerDict.GetAt(GarbeRenDefaults.PolyOptCommonXrecName)
                                Dim commXRec As AcDb.Xrecord = trans.GetObject(commID, AcDb.OpenMode.ForRead)
                                output.Stretch = commXRec.Data.AsArray.ElementAt(0).Value

                                result.Add(output)
                            End If

                        End If

                    End If
                End If
            Next
        End Using

        ' Returns an empty list, never Nothing, when no polyline holds opts.
        Return result

    End Function

#End Region

End Module
