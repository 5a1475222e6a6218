' Reads and writes per-polyline option data kept in a named sub-dictionary of each polyline's
' extension dictionary. It also finds model-space polylines carrying a separate marker entry, and
' tests whether two entities lie close together. SavePolyOpt writes a layout that GetPolyOpt reads
' back: one common Xrecord holding the stretch flag, plus condition Xrecords numbered from 1, each
' with a rule string and optionally two object pointers. Each function opens its own transaction
' on the working database, and only SavePolyOpt and GetDontMirrorPolylines commit theirs.
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices

Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Imports Arch = Autodesk.Aec.Arch

Imports GarbeRen.Common
Imports GarbeRen.Common.Models

Partial Public Module DwgTools


    Public Function GetPolyOpt(pl As Polyline) As Models.PolyOpt

        ' The result always carries the polyline and its area, even when nothing is stored or
        ' reading stops part way. Conditions is only assigned when the option dictionary exists,
        ' and Stretch only when every condition record was read.
        Dim rtnVal As New Models.PolyOpt
        rtnVal.Polyline = pl
        rtnVal.Area = pl.Area

        Try
            ' This transaction is only read from and never committed; disposing it ends it without
            ' changes.
            Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Dim id As ObjectId = pl.ExtensionDictionary
                If Not id.IsNull Then
                    Dim extDict As DBDictionary = tr.GetObject(pl.ExtensionDictionary, OpenMode.ForRead)
                    If extDict.Contains(GarbeRenDefaults.PolyOptDictName) Then
                        Dim cd As ObservableCollection(Of Models.PolyOptCond) = New ObservableCollection(Of Models.PolyOptCond)
                        rtnVal.Conditions = cd
                        Dim plsoId As ObjectId = extDict.GetAt(GarbeRenDefaults.PolyOptDictName)
                        Dim pd As DBDictionary = tr.GetObject(plsoId, OpenMode.ForRead)
                        ' The sub-dictionary holds the common Xrecord plus one Xrecord per
                        ' condition, so Count - 1 conditions are read, using the suffixes 1 upward
                        ' that SavePolyOpt writes. For example, three conditions give Count 4, and
                        ' pp runs 1 to 3.
                        For pp = 1 To pd.Count - 1
                            Dim oc As New Models.PolyOptCond(rtnVal, "")
                            Dim condXrecId = pd.GetAt(GarbeRenDefaults.PolyOptConditionXrecName & pp)
                            Dim xrc As Xrecord = tr.GetObject(condXrecId, OpenMode.ForRead)
                            oc.Rule = xrc.Data.AsArray.ElementAt(0).Value
                            cd.Add(oc)
                            ' Only records written with both pointers have three values. Rule-only
                            ' records skip the lookup, leaving the handles as the PolyOptCond
                            ' constructor set them.
                            If xrc.Data.AsArray.Count >= 3 Then
                                ' Each pointer is resolved in its own Try, so a failed origin
                                ' lookup still lets the destination be read; the failing handle is
                                ' simply left unset.
                                Try
                                    Dim dh = xrc.Data.AsArray.ElementAt(1).Value
                                    Dim origId As ObjectId
                                    If dh Is Nothing Then origId = Nothing Else origId = dh
                                    Dim orig = tr.GetObject(origId, OpenMode.ForRead)
                                    oc.OriginHandle = orig.Handle.ToString
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception

                                End Try
                                Try
                                    Dim dh = xrc.Data.AsArray.ElementAt(2).Value
                                    Dim destId As ObjectId
                                    If dh Is Nothing Then destId = Nothing Else destId = dh
                                    Dim dest = tr.GetObject(destId, OpenMode.ForRead)
                                    oc.DestinationHandle = dest.Handle.ToString
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception

                                End Try
                            End If
                        Next
                        Dim commonXrecId = pd.GetAt(GarbeRenDefaults.PolyOptCommonXrecName)
                        Dim commonXrec As Xrecord = tr.GetObject(commonXrecId, OpenMode.ForRead)
                        ' Element 0 of the common Xrecord is the DXF 290 boolean written by
                        ' SavePolyOpt.
                        rtnVal.Stretch = commonXrec.Data.AsArray.ElementAt(0).Value
                    End If
                End If
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception

        End Try

        ' Any AutoCAD runtime error above is swallowed, so callers get whatever was read before it
        ' happened.
        Return rtnVal

    End Function

    ''' <summary>
    ''' Rebuilds the stored options from scratch on every call. Any old entry is passed to
    ''' EraseEntry and a new sub-dictionary is written, so conditions removed from po do not linger.
    ''' Returns True after commit. On an AutoCAD runtime error it shows the message and returns
    ''' False, and the uncommitted transaction discards the changes.
    ''' </summary>
    Public Function SavePolyOpt(pl As Polyline, po As Models.PolyOpt) As Boolean

        Try
            Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

                If pl.ExtensionDictionary.IsNull Then
                    ' CreateExtensionDictionary needs the polyline open for write, hence the
                    ' GetObject call just before it.
                    tr.GetObject(pl.ObjectId, OpenMode.ForWrite)
                    pl.CreateExtensionDictionary()
                End If

                Dim extDict As DBDictionary = tr.GetObject(pl.ExtensionDictionary, OpenMode.ForWrite)

                If extDict.Contains(GarbeRenDefaults.PolyOptDictName) Then
                    EraseEntry(extDict, GarbeRenDefaults.PolyOptDictName, tr)
                End If

                Dim cpd As New DBDictionary
                ' The Xrecords are treated as hard-owned by this dictionary, which keeps them
                ' together with it when objects are cloned.
                cpd.TreatElementsAsHard = True
                extDict.SetAt(GarbeRenDefaults.PolyOptDictName, cpd)
                tr.AddNewlyCreatedDBObject(cpd, True)
                tr.GetObject(cpd.ObjectId, OpenMode.ForWrite)

                Dim xr As New Xrecord
                Dim rbC As New ResultBuffer(New TypedValue() {
                                        New TypedValue(290, po.Stretch)
                                        })
                xr.Data = rbC
                cpd.SetAt(GarbeRenDefaults.PolyOptCommonXrecName, xr)
                tr.AddNewlyCreatedDBObject(xr, True)

                ' Numbering starts at 1 to match GetPolyOpt, which derives the condition count
                ' from the dictionary size.
                Dim cnt As Integer = 1
                For Each cond In po.Conditions
                    Dim rb As ResultBuffer
                    Dim xrec As New Xrecord
                    ' Pointers (DXF 330) are stored only when both handles resolve to valid ids.
                    ' Otherwise the record holds just the rule, and GetPolyOpt then restores
                    ' neither handle.
                    If GetObjectIdByHandle(cond.OriginHandle).IsValid And GetObjectIdByHandle(cond.DestinationHandle).IsValid Then
                        rb = New ResultBuffer(New TypedValue() {
                                              New TypedValue(1, cond.Rule),
                                              New TypedValue(330, GetObjectIdByHandle(cond.OriginHandle)),
                                              New TypedValue(330, GetObjectIdByHandle(cond.DestinationHandle))
                                              })
                    Else
                        rb = New ResultBuffer(New TypedValue() {
                                              New TypedValue(1, cond.Rule)
                                              })
                    End If
                    xrec.Data = rb
                    cpd.SetAt(GarbeRenDefaults.PolyOptConditionXrecName & cnt, xrec)
                    tr.AddNewlyCreatedDBObject(xrec, True)
                    cnt += 1
                Next

                tr.Commit()

            End Using

            Return True
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Collects model-space polylines of the working database whose extension dictionary contains
    ''' the DontMirrorDictName entry. When the active document has a long transaction, only objects
    ''' in its work set are considered.
    ''' </summary>
    Public Function GetDontMirrorPolylines() As List(Of Polyline)

        Dim doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ltID As ObjectId = Autodesk.AutoCAD.ApplicationServices.Core.Application.LongTransactionManager.CurrentLongTransactionFor(doc)
        Dim rtnVal As New List(Of Polyline)

        Using tr = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

            Dim longTx As LongTransaction = Nothing

            If Not ltID.IsNull Then
                longTx = tr.GetObject(ltID, OpenMode.ForRead)
            End If

            Dim btr As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead)
            Using btrEnum = btr.GetEnumerator
                Do While btrEnum.MoveNext
                    Dim oId As ObjectId = btrEnum.Current
                    If longTx IsNot Nothing AndAlso Not longTx.WorkSetHas(oId, False) Then Continue Do
                    ' IsDerivedFrom also admits classes derived from Polyline. The class is
                    ' checked from the ObjectId, so other entities are never opened.
                    If oId.ObjectClass.IsDerivedFrom(RXObject.GetClass(GetType(Polyline))) Then

                        Dim pl As Polyline = tr.GetObject(oId, OpenMode.ForRead)

                        If Not pl.ExtensionDictionary.IsNull Then
                            Dim extDict As DBDictionary = tr.GetObject(pl.ExtensionDictionary, OpenMode.ForRead)
                            If extDict.Contains(GarbeRenDefaults.DontMirrorDictName) Then
                                rtnVal.Add(pl)
                            End If
                        End If

                    End If

                Loop
            End Using

            tr.Commit()

        End Using

        Return rtnVal

    End Function

    ''' <summary>
    ''' Measures the distance between the centres of the two entities' bounding boxes and divides it
    ''' by 12. It then compares the result strictly against the project's
    ''' GroupLabelsMaxObjectDistance. For example, centres 120 apart give 10, which passes when the
    ''' maximum is 12 but fails when it is exactly 10.
    ''' </summary>
    Public Function GroupInPlaceOptionLabels(ps As GarbeRen.Common.Models.ProjectSettings, ent1 As Entity, ent2 As Entity) As Boolean

        Dim ext1 As Extents3d = ent1.GeometricExtents
        Dim ext2 As Extents3d = ent2.GeometricExtents

        Dim width1 As Double = ext1.MaxPoint.X - ext1.MinPoint.X
        Dim height1 As Double = ext1.MaxPoint.Y - ext1.MinPoint.Y
        ' The centre is the box minimum plus half the width and height. Z is fixed at 0, so
        ' differences in elevation add no distance.
        Dim cp1 As New Point3d(ext1.MinPoint.X + (width1 / 2), ext1.MinPoint.Y + (height1 / 2), 0)

        Dim width2 As Double = ext2.MaxPoint.X - ext2.MinPoint.X
        Dim height2 As Double = ext2.MaxPoint.Y - ext2.MinPoint.Y
        Dim cp2 As New Point3d(ext2.MinPoint.X + (width2 / 2), ext2.MinPoint.Y + (height2 / 2), 0)

        Dim dist As Double = cp1.DistanceTo(cp2)

        If (dist / 12) < ps.GroupLabelsMaxObjectDistance Then
            Return True
        Else
            Return False
        End If

    End Function

End Module
