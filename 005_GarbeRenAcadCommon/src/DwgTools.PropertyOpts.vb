' Stores a list of property conditions on an AutoCAD entity inside a named subdictionary of its
' extension dictionary, and reads them back. SavePropertyOpt replaces that subdictionary with one
' Xrecord per condition, keyed by a name prefix plus a 1-based index. GetPropertyOpt walks the
' same keys from 1 to Count and rebuilds PropertyOptCond objects. The two methods must agree on
' fixed value positions: 0 rule, 1 property name, 2 value, 3 dynamic block flag, 4 attribute flag,
' 5 object-id flag, 6 colour flag. Each method runs in its own transaction on the working
' database.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors

Imports System
Imports System.IO.Compression

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Security.Cryptography

Imports GarbeRen.Acad.Common.Models

Partial Public Module DwgTools

    ''' <summary>
    ''' Returns a PropertyOpt only when at least one condition was read, otherwise Nothing, so
    ''' callers can test the result for Nothing to see whether the entity carries any conditions.
    ''' </summary>
    Public Function GetPropertyOpt(ByVal ent As Entity) As PropertyOpt

        Dim po As New PropertyOpt(ent)

        Try
            ' The transaction is only read from and never committed, and disposing it on leaving
            ' the Using block discards nothing of value.
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

                Dim oid As ObjectId = ent.ExtensionDictionary

                ' An entity without an extension dictionary yields no conditions and falls through
                ' to the Nothing result.
                If oid.IsNull = False Then

                    ' Read Extension Dictionary
                    Dim ext As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                    If ext.Contains(PropertyOptDictName) Then
                        ' Replaces any collection set by the PropertyOpt constructor, so only the
                        ' stored conditions end up in the result.
                        po.Conditions = New ObservableCollection(Of PropertyOptCond)
                        Dim xrecDictID As ObjectId = ext.GetAt(PropertyOptDictName)
                        Dim optDict As DBDictionary = tr.GetObject(xrecDictID, OpenMode.ForRead)
                        Dim count As Integer = optDict.Count
                        ' Relies on the Xrecords being numbered contiguously from 1 to Count, as
                        ' SavePropertyOpt writes them, because each key is rebuilt from the loop
                        ' index rather than enumerated.
                        For n As Integer = 1 To count
                            Dim poc As New PropertyOptCond(po, "")


                            Dim xoid As ObjectId = optDict.GetAt(GarbeRenDefaults.PropertyOptConditionXrecName & n)
                            Dim xrec As Xrecord = tr.GetObject(xoid, OpenMode.ForRead)

                            ' Slots 0 and 1 are written as text (DXF code 1) by SavePropertyOpt,
                            ' so Value holds strings here.
                            poc.Rule = xrec.Data.AsArray(0).Value
                            poc.SelProperty = New PropertyModel(xrec.Data.AsArray(1).Value)

                            ' AndAlso keeps shorter records from indexing past their end; a record
                            ' with only five values (rule, name, value, two flags) skips both the
                            ' object-id and colour tests and is read by the plain text branch.
                            If xrec.Data.AsArray.Count > 5 AndAlso xrec.Data.AsArray(5).Value Then
                                poc.SelProperty.IsObjectId = True

                                ' If the id cannot be cast or opened, the catch below leaves
                                ' OptValue and the id model unset, but the condition is still
                                ' added to the list.
                                Try
                                    ' test for object and cast to objectids
                                    Dim oid2 As ObjectId = CType(xrec.Data.AsArray(2).Value, ObjectId)

                                    Dim obj As DBObject = tr.GetObject(oid2, OpenMode.ForRead)

                                    ' The first matching type wins; an object of any other type
                                    ' leaves OptValue unset. Each branch keeps the record's name
                                    ' both as display text and paired with its id, so the id can
                                    ' be written back on save.
                                    If TypeOf obj Is BlockTableRecord Then
                                        Dim btr As BlockTableRecord = obj
                                        poc.OptValue = btr.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, btr.Name)

                                    ElseIf TypeOf obj Is LinetypeTableRecord Then
                                        Dim lt As LinetypeTableRecord = obj
                                        poc.OptValue = lt.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, lt.Name)

                                    ElseIf TypeOf obj Is LayerTableRecord Then
                                        Dim lay As LayerTableRecord = obj
                                        poc.OptValue = lay.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, lay.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.Arch.DatabaseServices.WallStyle Then
                                        Dim style As Autodesk.Aec.Arch.DatabaseServices.WallStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.Arch.DatabaseServices.WindowStyle Then
                                        Dim style As Autodesk.Aec.Arch.DatabaseServices.WindowStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.Arch.DatabaseServices.DoorStyle Then
                                        Dim style As Autodesk.Aec.Arch.DatabaseServices.DoorStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.Arch.DatabaseServices.WindowAssemblyStyle Then
                                        Dim style As Autodesk.Aec.Arch.DatabaseServices.WindowAssemblyStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.Structural.DatabaseServices.MemberStyle Then
                                        Dim style As Autodesk.Aec.Structural.DatabaseServices.MemberStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.Arch.DatabaseServices.SlabStyle Then
                                        Dim style As Autodesk.Aec.Arch.DatabaseServices.SlabStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.Arch.DatabaseServices.RoofSlabStyle Then
                                        Dim style As Autodesk.Aec.Arch.DatabaseServices.RoofSlabStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.DatabaseServices.MultiViewBlockDefinition Then
                                        Dim style As Autodesk.Aec.DatabaseServices.MultiViewBlockDefinition = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.Arch.DatabaseServices.StairStyle Then
                                        Dim style As Autodesk.Aec.Arch.DatabaseServices.StairStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.Arch.DatabaseServices.RailingStyle Then
                                        Dim style As Autodesk.Aec.Arch.DatabaseServices.RailingStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.DatabaseServices.Section2dStyle Then
                                        Dim style As Autodesk.Aec.DatabaseServices.Section2dStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.Arch.DatabaseServices.SpaceStyle Then
                                        Dim style As Autodesk.Aec.Arch.DatabaseServices.SpaceStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    ElseIf TypeOf obj Is Autodesk.Aec.DatabaseServices.MassElementStyle Then
                                        Dim style As Autodesk.Aec.DatabaseServices.MassElementStyle = obj
                                        poc.OptValue = style.Name
                                        poc.OptValueAsObjectIdModel = New ObjectIdModel(oid2, style.Name)

                                    End If

                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    ' Exit Try only leaves this inner block; the loop continues
                                    ' and still adds the condition.
                                    Exit Try
                                End Try

                            ElseIf xrec.Data.AsArray.Count > 6 AndAlso xrec.Data.AsArray(6).Value Then
                                poc.SelProperty.IsColor = True
                                ' Slot 2 was written with DXF code 62 as the colour index, hence
                                ' the Int16 cast; for example a stored 1 becomes the ACI colour
                                ' with index 1, plus its display name for OptValue.
                                Dim col As Color = Color.FromColorIndex(ColorMethod.ByAci, CType(xrec.Data.AsArray(2).Value, Int16))
                                poc.OptValue = col.ColorNameForDisplay
                                poc.OptValueAsColor = col
                            Else
                                poc.OptValue = xrec.Data.AsArray(2).Value

                                ' Flags 3 and 4 are restored only on this plain path; the
                                ' object-id and colour paths leave them at the PropertyModel
                                ' defaults even though they are stored.
                                If xrec.Data.AsArray.Count > 3 Then
                                    poc.SelProperty.IsDynamicBlockProperty = xrec.Data.AsArray(3).Value
                                    If xrec.Data.AsArray.Count > 4 Then
                                        poc.SelProperty.IsAttribute = xrec.Data.AsArray(4).Value

                                    End If
                                End If
                            End If
                            po.Conditions.Add(poc)
                        Next
                    End If
                End If

            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception

        End Try

        ' A dictionary with zero Xrecords produces an empty collection and therefore Nothing, the
        ' same as an entity that has no conditions.
        If po.Conditions.Count > 0 Then
            Return po
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Rewrites the whole condition set of a database-resident entity; on an AutoCAD runtime error
    ''' the transaction is never committed, so nothing is changed.
    ''' </summary>
    Public Sub SavePropertyOpt(ByVal ent As Entity, ByVal po As PropertyOpt)
        Try
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

                If ent.ExtensionDictionary.IsNull Then
                    ' The entity is opened for write in this transaction first so that
                    ' CreateExtensionDictionary can modify it.
                    tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                    ent.CreateExtensionDictionary()

                End If

                Dim extDict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)

                If extDict.Contains(PropertyOptDictName) Then
                    ' Removing the old subdictionary lets numbering restart at 1 and ensures no
                    ' Xrecords from a longer earlier list are left behind for the reader to pick
                    ' up.
                    EraseEntry(extDict, PropertyOptDictName, tr)
                End If

                Dim pod As New DBDictionary
                ' Makes the subdictionary own its Xrecords with hard references.
                pod.TreatElementsAsHard = True
                extDict.SetAt(PropertyOptDictName, pod)
                ' SetAt adds the new dictionary to the database, and the transaction must then be
                ' told about it so it is managed and committed with the rest.
                tr.AddNewlyCreatedDBObject(pod, True)
                tr.GetObject(pod.ObjectId, OpenMode.ForWrite)

                ' Starts at 1 to match the loop index that GetPropertyOpt uses to rebuild the
                ' keys.
                Dim i As Integer = 1
                For Each pc As PropertyOptCond In po.Conditions

                    Dim resBuf As ResultBuffer
                    Dim xrec As New Xrecord
                    ' The three layouts differ only in slot 2: an object id (code 340), a colour
                    ' index (code 62) or text (code 1). All four flags follow as code 290 booleans
                    ' in the same order in each layout, because the reader looks values up by
                    ' position.
                    If pc.SelProperty.IsObjectId Then
                        resBuf = New ResultBuffer(New TypedValue(1, pc.Rule),
                                                  New TypedValue(1, pc.SelProperty.Name),
                                                  New TypedValue(340, pc.OptValueAsObjectIdModel.ObjectId),
                                                  New TypedValue(290, pc.SelProperty.IsDynamicBlockProperty),
                                                  New TypedValue(290, pc.SelProperty.IsAttribute),
                                                  New TypedValue(290, pc.SelProperty.IsObjectId),
                                                  New TypedValue(290, pc.SelProperty.IsColor)
                                                  )

                    ElseIf pc.SelProperty.IsColor Then
                        ' Only the colour index is stored, so the reader reconstructs the colour
                        ' as an ACI colour.
                        resBuf = New ResultBuffer(New TypedValue(1, pc.Rule),
                                                  New TypedValue(1, pc.SelProperty.Name),
                                                  New TypedValue(62, pc.OptValueAsColor.ColorIndex),
                                                  New TypedValue(290, pc.SelProperty.IsDynamicBlockProperty),
                                                  New TypedValue(290, pc.SelProperty.IsAttribute),
                                                  New TypedValue(290, pc.SelProperty.IsObjectId),
                                                  New TypedValue(290, pc.SelProperty.IsColor)
                                                  )
                    Else
                        ' Uses OptValue here, while the object-id and colour branches store the
                        ' typed value and the reader derives OptValue from it.
                        resBuf = New ResultBuffer(New TypedValue(1, pc.Rule),
                                                  New TypedValue(1, pc.SelProperty.Name),
                                                  New TypedValue(1, pc.OptValue),
                                                  New TypedValue(290, pc.SelProperty.IsDynamicBlockProperty),
                                                  New TypedValue(290, pc.SelProperty.IsAttribute),
                                                  New TypedValue(290, pc.SelProperty.IsObjectId),
                                                  New TypedValue(290, pc.SelProperty.IsColor)
                                                  )
                    End If

                    xrec.Data = resBuf

                    ' Keys are prefix plus counter; the third condition, for example, is stored
                    ' under the prefix followed by "3".
                    pod.SetAt(PropertyOptConditionXrecName & i, xrec)
                    tr.AddNewlyCreatedDBObject(xrec, True)
                    i += 1
                Next
                ' The commit runs only after every Xrecord has been added; an exception earlier
                ' leaves the transaction uncommitted when the Using block disposes it.
                tr.Commit()
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught and shown to the user; other exception
            ' types propagate to the caller.
            MsgBox(ex.Message)
        End Try

    End Sub

End Module
