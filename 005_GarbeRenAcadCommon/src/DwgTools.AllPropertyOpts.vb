' Collects the property-option conditions stored on drawing entities. It walks a block table
' record (model space of the working database by default) inside one transaction. For each entity
' it reads a named sub-dictionary of numbered xrecords from the extension dictionary and turns
' each xrecord into a PropertyOptCond attached to a PropertyOpt for that entity. Xrecord values
' are read by position: rule text, property name and value, then optional flags that decide
' whether the value is an object id resolved to a named record or style, an ACI color, or a plain
' value with dynamic-block and attribute flags. When ErrorsOnly is set, each rule is validated
' against the defaults XML and only conditions whose rule fails are kept.
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.Arch.DatabaseServices
Imports Autodesk.Aec.Structural.DatabaseServices
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Common

Partial Public Module DwgTools

    ''' <summary>
    ''' Returns one PropertyOpt per entity that ends up with at least one condition, or an empty
    ''' list when none qualifies; a caller-supplied btr is enumerated as given, otherwise model
    ''' space is opened here.
    ''' </summary>
    Public Function GetAllPropertyOpts(Optional btr As BlockTableRecord = Nothing, Optional ErrorsOnly As Boolean = False) As List(Of PropertyOpt)

        'If ErrorsOnly is true we only show what values are bad so we dont blank out good values
        Dim theXml As String = ""
        ' The XML is loaded only when validation is requested; otherwise theXml stays empty and is
        ' not passed to OptRule.
        If ErrorsOnly = True Then theXml = GarbeRenDefaults.GetGarbeRenXML()

        ' Gets the long transaction of the active document; a null id means there is none, and
        ' then no work-set filtering is done below.
        Dim ltmId As ObjectId = Autodesk.AutoCAD.ApplicationServices.Core.Application.LongTransactionManager.CurrentLongTransactionFor(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument)
        Dim allPropertyOpts As New List(Of PropertyOpt)
        ' Every object in this method is opened ForRead through this single transaction, so
        ' nothing in the drawing is modified.
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

            Dim longTx As LongTransaction = Nothing
            If ltmId.IsNull = False Then
                longTx = tr.GetObject(ltmId, OpenMode.ForRead)
            End If

            If btr Is Nothing Then
                btr = CType(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead), BlockTableRecord)
            End If

            ' Enumerating a BlockTableRecord yields the ObjectIds of the entities it owns.
            For Each entId In btr
                ' While a long transaction is active, entities outside its work set are skipped.
                If longTx IsNot Nothing AndAlso longTx.WorkSetHas(entId, False) = False Then
                    Continue For
                End If

                Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = tr.GetObject(entId, OpenMode.ForRead)
                If ent.IsErased Then Continue For
                Dim xDictObjId As ObjectId = ent.ExtensionDictionary
                ' Entities without an extension dictionary have a null id and carry no options, so
                ' they are passed over.
                If xDictObjId.IsNull = False Then
                    Dim x As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                    With x
                    If .Contains(GarbeRenDefaults.PropertyOptDictName) Then
                        Dim isError As Boolean = False
                        ' The PropertyOpt holds a reference to pocV, so every Add to pocV below
                        ' also fills po.Conditions, which the count check after the loop depends
                        ' on.
                        Dim po As New PropertyOpt(ent)
                        Dim pocV As New ObservableCollection(Of PropertyOptCond)
                        po.Conditions = pocV
                        Dim dictPropertyOptConditionId As ObjectId = x.GetAt(GarbeRenDefaults.PropertyOptDictName)
                        Dim dictPropertyOptCondition As DBDictionary = tr.GetObject(dictPropertyOptConditionId, OpenMode.ForRead)
                        ' Keys are built as the xrecord base name followed by 1 to Count, so the
                        ' xrecords must be numbered contiguously from 1; with Count 3 the keys
                        ' read are name1, name2 and name3, and a gap in the numbering makes GetAt
                        ' find no entry.
                        Dim num As Integer = dictPropertyOptCondition.Count
                        If num >= 1 Then
                            For i = 1 To num
                                ' Reset for each condition so an invalid rule on one xrecord does
                                ' not mark the following ones.
                                isError = False
                                Dim poc As New PropertyOptCond(po, "")
                                Dim xRecordPropertyOptConditionId As ObjectId = dictPropertyOptCondition.GetAt(GarbeRenDefaults.PropertyOptConditionXrecName & i)
                                Dim xRecordPropertyOptCondition As Xrecord = tr.GetObject(xRecordPropertyOptConditionId, OpenMode.ForRead)

                                ' Positions 0 and 1 of every xrecord are always the rule text and
                                ' the selected property name; the remaining PropertyModel flags
                                ' start false and are set from later positions.
                                poc.Rule = xRecordPropertyOptCondition.Data.AsArray.ElementAt(0).Value
                                poc.SelProperty = New PropertyModel(xRecordPropertyOptCondition.Data.AsArray.ElementAt(1).Value, "", False, False)
                                If ErrorsOnly = True Then
                                    ' ValidRule returns a RulePart when the rule does not
                                    ' validate, so any non-Nothing result marks this condition as
                                    ' an error.
                                    Dim vr As New OptRule(theXml, poc.Rule)
                                    Dim rp As RulePart = vr.ValidRule(theXml)
                                    If rp IsNot Nothing Then
                                        isError = True
                                    End If
                                End If
                                ' Position 5, when present and true, means position 2 holds an
                                ' ObjectId; the Count check keeps shorter xrecords from being
                                ' indexed past their end.
                                If xRecordPropertyOptCondition.Data.AsArray.Count > 5 AndAlso CBool(xRecordPropertyOptCondition.Data.AsArray.ElementAt(5).Value) Then
                                    poc.SelProperty.isObjectId = True
                                    ' Autodesk runtime exceptions, such as an id that cannot be
                                    ' opened, are swallowed, so the condition is still kept with
                                    ' its value unresolved.
                                    Try
                                        Dim optObjectId As ObjectId = xRecordPropertyOptCondition.Data.AsArray.ElementAt(2).Value
                                        Dim obj As DBObject = tr.GetObject(optObjectId, OpenMode.ForRead)
                                        ' Each branch uses the Name of the resolved table record
                                        ' or style as the display value and pairs it with the id;
                                        ' an object of any other type leaves OptValue and
                                        ' OptValueAsObjectIdModel unset.
                                        If TypeOf obj Is BlockTableRecord Then
                                            Dim model As BlockTableRecord = obj
                                            poc.OptValue = model.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, model.Name)
                                        ElseIf TypeOf obj Is LinetypeTableRecord Then
                                            Dim lin As LinetypeTableRecord = obj
                                            poc.OptValue = lin.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, lin.Name)
                                        ElseIf TypeOf obj Is LayerTableRecord Then
                                            Dim lay As LayerTableRecord = obj
                                            poc.OptValue = lay.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, lay.Name)
                                        ElseIf TypeOf obj Is WallStyle Then
                                            Dim ws As WallStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)

                                        ElseIf TypeOf obj Is WindowStyle Then
                                            Dim ws As WindowStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)

                                        ElseIf TypeOf obj Is DoorStyle Then
                                            Dim ws As DoorStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)
                                        ElseIf TypeOf obj Is WindowAssemblyStyle Then
                                            Dim ws As WindowAssemblyStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)
                                        ElseIf TypeOf obj Is MemberStyle Then
                                            Dim ws As MemberStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)
                                        ElseIf TypeOf obj Is SlabStyle Then
                                            Dim ws As SlabStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)
                                        ElseIf TypeOf obj Is RoofSlabStyle Then
                                            Dim ws As RoofSlabStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)
                                        ElseIf TypeOf obj Is MultiViewBlockDefinition Then
                                            Dim ws As MultiViewBlockDefinition = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)
                                        ElseIf TypeOf obj Is StairStyle Then
                                            Dim ws As StairStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)
                                        ElseIf TypeOf obj Is RailingStyle Then
                                            Dim ws As RailingStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)
                                        ElseIf TypeOf obj Is Section2dStyle Then
                                            Dim ws As Section2dStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)
                                        ElseIf TypeOf obj Is SpaceStyle Then
                                            Dim ws As SpaceStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)
                                        ElseIf TypeOf obj Is MassElementStyle Then
                                            Dim ws As MassElementStyle = obj
                                            poc.OptValue = ws.Name
                                            poc.OptValueAsObjectIdModel = New ObjectIdModel(optObjectId, ws.Name)

                                        End If
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    End Try

                                ElseIf xRecordPropertyOptCondition.Data.AsArray.Count > 6 AndAlso CBool(xRecordPropertyOptCondition.Data.AsArray.ElementAt(6).Value) Then
                                    ' The color flag at position 6 is considered only when the
                                    ' object-id flag is absent or false; position 2 is then an ACI
                                    ' index, so a stored 1 becomes ByAci color 1 shown through
                                    ' ColorNameForDisplay.
                                    poc.SelProperty.IsColor = True
                                    Dim c As Color = Color.FromColorIndex(ColorMethod.ByAci, xRecordPropertyOptCondition.Data.AsArray.ElementAt(2).Value)
                                    poc.OptValue = c.ColorNameForDisplay
                                    poc.OptValueAsColor = c
                                Else
                                    ' Plain values are taken as stored; positions 3 and 4 are
                                    ' optional, so a four-value xrecord sets the dynamic-block
                                    ' flag and leaves IsAttribute at its default.
                                    poc.OptValue = xRecordPropertyOptCondition.Data.AsArray.ElementAt(2).Value
                                    If xRecordPropertyOptCondition.Data.AsArray.Count > 3 Then
                                        poc.SelProperty.isDynamicBlockProperty = xRecordPropertyOptCondition.Data.AsArray.ElementAt(3).Value
                                        If xRecordPropertyOptCondition.Data.AsArray.Count > 4 Then
                                            poc.SelProperty.IsAttribute = xRecordPropertyOptCondition.Data.AsArray.ElementAt(4).Value
                                        End If
                                    End If
                                End If

                                    ' Without ErrorsOnly every condition is kept; with it, only
                                    ' those whose rule failed validation are kept, so valid
                                    ' conditions do not show up in an error listing.
                                    If Not ErrorsOnly OrElse (ErrorsOnly And isError = True) Then
                                        pocV.Add(poc)
                                    End If
                            Next

                            ' An entity is reported only if a condition survived, which drops
                            ' entities with an empty sub-dictionary and, under ErrorsOnly,
                            ' entities whose rules all validated.
                            If po.Conditions.Count >0 Then
                                allPropertyOpts.Add(po)
                            End If

                        End If
                    End If
                    End With
                End If

        Next
        End Using
        ' The list is filled in the order the block table record enumerates its entities, with
        ' conditions in xrecord number order.
        Return allPropertyOpts
End Function

End Module
