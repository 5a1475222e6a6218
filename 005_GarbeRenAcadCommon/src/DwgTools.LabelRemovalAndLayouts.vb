' Erases tagged label entities, adds a "DONT MIRROR" MText label linked to a polyline and removes
' it again, lists paper-space layouts, and toggles highlighting on entities. AddDontMirrorLabel
' and DelPolyOptTitle share one data layout: the label's extension dictionary holds a
' subdictionary keyed PolyOptionTitleDictName, which holds an Xrecord under the same key whose
' first value is the polyline's ObjectId. DelPolyOptTitle finds a label by matching that stored id
' against the polyline it is given. Each method opens its own transaction, on the working database
' except GetDwgLayouts, which uses the database passed in.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Imports modAcadLayer = Autodesk.AutoCAD.DatabaseServices.LayerTableRecord
Imports GarbeRen.Common.Models
Imports GarbeRen.Common


Partial Public Module DwgTools

    ''' <summary>
    ''' Erases every entity in btr, or in model space when btr is Nothing, whose extension
    ''' dictionary has an entry named dictName holding a non-null id.
    ''' </summary>
    Public Sub DeleteOptionLabels(ByVal dictName As String, Optional ByVal btr As BlockTableRecord = Nothing)
        ' When a long transaction is active on the current document, only objects in its work set
        ' are considered; with none, ltId is null and every tagged object qualifies.
        Dim ltId As ObjectId = Application.LongTransactionManager.CurrentLongTransactionFor(Application.DocumentManager.MdiActiveDocument)
        ' Called with False before any entity is opened for write; nothing here sets the layer
        ' state back afterwards.
        LockOptionLabelLayers(False)
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim lt As LongTransaction = Nothing
            If Not ltId.IsNull Then lt = tr.GetObject(ltId, OpenMode.ForRead)
            If btr Is Nothing Then btr = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
            'ONLY OBJECTS THAT CARRY AN EXTENSION DICTIONARY
            Dim allObjects = (From id As ObjectId In btr Where Not tr.GetObject(id, OpenMode.ForRead).ExtensionDictionary.IsNull).ToList()
            For Each objId As ObjectId In allObjects
                If lt Is Nothing OrElse lt.WorkSetHas(objId, False) Then
                    ' The two False arguments skip erased objects and refuse to force-open
                    ' entities on locked layers.
                    Dim ent As Entity = tr.GetObject(objId, OpenMode.ForRead, False, False)
                    Dim entDict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
                    If entDict.Contains(dictName) Then
                        If Not entDict.GetAt(dictName).IsNull Then
                            Try
                                ' Upgrades the same managed object to write so the following Erase
                                ' is allowed; a runtime failure is swallowed so one entity cannot
                                ' stop the loop or the commit.
                                tr.GetObject(objId, OpenMode.ForWrite, False, False)
                                ent.Erase()
                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                            End Try
                        End If
                    End If
                End If
            Next
            tr.Commit()
        End Using
    End Sub

#Region "Dwg Tools - delete polyline dontmirror label"

    ''' <summary>
    ''' Adds a "DONT MIRROR" MText label to model space just below the polyline and tags it with a
    ''' soft pointer back to that polyline.
    ''' </summary>
    Public Sub AddDontMirrorLabel(ByVal pl As Polyline)

        'CREATE LAYER FOR LABEL IF IT DOESN'T EXIST
        Dim optlayid As ObjectId = GarbeRen.Acad.Common.DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionTitleLayerName)
        ' An invalid id means the label layer is missing, so it is created before the text is
        ' placed on it.
        If optlayid.IsValid = False Then
            optlayid = GarbeRen.Acad.Common.DwgTools.CreateLayer(GarbeRenDefaults.OptionTitleLayerName,
                                                 GarbeRenDefaults.OptionTitleLayerColor.ColorIndex,
                                                 "", False)
        End If

        'CREATE MTEXT 
        Using optTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim optModelSpace As BlockTableRecord = CType(optTrans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite), BlockTableRecord)
            Dim optlabel As New MText
            optlabel.LayerId = optlayid

            ' Height is 5% of the polyline's width, e.g. a width of 100 gives 5, while a width of
            ' 400 gives 20 and is capped to 12 on the next line.
            optlabel.TextHeight = (pl.GeometricExtents.MaxPoint.X - pl.GeometricExtents.MinPoint.X) * 0.05
            If optlabel.TextHeight > 12 Then optlabel.TextHeight = 12

            ' Offset one text height right of and below the lower-left extent; e.g. min corner
            ' (10,20) with height 5 places the top-left attachment at (15,15), so the text hangs
            ' under the polyline.
            optlabel.Location = New Point3d(pl.GeometricExtents.MinPoint.X + optlabel.TextHeight, pl.GeometricExtents.MinPoint.Y - optlabel.TextHeight, 0.0)
            optlabel.Contents = "DONT MIRROR"
            optlabel.Annotative = AnnotativeStates.True
            optlabel.Attachment = AttachmentPoint.TopLeft

            'ADD mtext TO MODELSPACE
            optModelSpace.AppendEntity(optlabel)
            ' The MText must be database-resident before CreateExtensionDictionary is called.
            optTrans.AddNewlyCreatedDBObject(optlabel, True)

            'ADD EXTENSION DICTONARY
            optlabel.CreateExtensionDictionary()
            Dim entDict As DBDictionary = CType(optTrans.GetObject(optlabel.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
            'CREATE SUBDICTIONARY AND ADD TO entDict
            Dim titleDict As New DBDictionary
            ' Hard ownership means the Xrecord is owned by this dictionary and goes with it.
            titleDict.TreatElementsAsHard = True
            entDict.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, titleDict)
            optTrans.AddNewlyCreatedDBObject(titleDict, True)

            optTrans.GetObject(titleDict.ObjectId, OpenMode.ForWrite)
            ' Now add an xrecord to the first dictionary.
            Dim optXRecord As New Xrecord
            ' Add the data to the Result Buffer
            Dim optRB As New ResultBuffer( _
                      New TypedValue(DxfCode.SoftPointerId, pl.ObjectId))
            ' Set the Rbuf for our xrecord
            optXRecord.Data = optRB
            ' Add the Xrecord to the dictionary
            titleDict.SetAt(GarbeRenDefaults.PolyOptionTitleDictName, optXRecord)
            optTrans.AddNewlyCreatedDBObject(optXRecord, True)

            'COMMIT CHANGES TO DB
            optTrans.Commit()
        End Using

    End Sub

    'DO NOT CHANGE THIS METHOD TO SEARCH 1 BLOCK AT A TIME.  THIS IS BETTER SUITED
    '     SO IT ONLY HAS TO SEARCH THE DRAWING ONCE.
    Public Sub DelPolyOptTitle(ByVal pl As Polyline)
        ' Scans model space once and erases only the first label whose stored pointer equals pl's
        ' ObjectId, then stops.
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            'MODELSPACE VARIABLES
            Dim modelSpace As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
            'CYCLE THROUGH ALL OBJECTS IN MODELSPACE THAT CARRY AN EXTENSION DICTIONARY
            Dim allObjects = (From id As ObjectId In modelSpace Where Not tr.GetObject(id, OpenMode.ForRead).ExtensionDictionary.IsNull).ToList()
            For Each objId As ObjectId In allObjects
                Dim obj As DBObject = tr.GetObject(objId, OpenMode.ForRead)
                Dim objDict As DBDictionary
                objDict = tr.GetObject(obj.ExtensionDictionary, OpenMode.ForRead)
                If objDict.Contains(GarbeRenDefaults.PolyOptionTitleDictName) Then
                    Dim rOptDictID As ObjectId = objDict.GetAt(GarbeRenDefaults.PolyOptionTitleDictName)
                    Dim rOptDict As DBDictionary = tr.GetObject(rOptDictID, OpenMode.ForRead)
                    Dim rOptEntity As ObjectId = rOptDict.GetAt(GarbeRenDefaults.PolyOptionTitleDictName)
                    Dim rOptEntityX As Xrecord = tr.GetObject(rOptEntity, OpenMode.ForRead)
                    ' Reads the first typed value of the Xrecord as the ObjectId written by
                    ' AddDontMirrorLabel.
                    Dim rvalue As ObjectId = rOptEntityX.Data.AsArray().ElementAt(0).Value
                    If rvalue.Equals(pl.ObjectId) Then
                        tr.GetObject(objId, OpenMode.ForWrite)
                        obj.Erase()
                        Exit For
                    End If
                End If
            Next
            tr.Commit()
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Returns one LayoutModel per paper-space layout, in layout-dictionary order, each tied to fm.
    ''' </summary>
    Public Function GetDwgLayouts(ByVal db As Database, fm As FileModel) As List(Of LayoutModel)
        Dim ret As New List(Of LayoutModel)
        Using acTrans As Transaction = db.TransactionManager.StartTransaction()
            ' Open the Layout dictionary
            Dim lays As DBDictionary = acTrans.GetObject(db.LayoutDictionaryId, OpenMode.ForRead)
            ' Step through and list each named layout
            For Each lay As DBDictionaryEntry In lays
                Dim acLayout As Layout = acTrans.GetObject(lay.Value, OpenMode.ForRead)
                ' The Model layout has ModelType set and is left out.
                If Not acLayout.ModelType Then
                    ret.Add(New LayoutModel(fm, acLayout.LayoutName))
                End If
            Next
        End Using
        ' The transaction is never committed; it only reads, so ending it through disposal changes
        ' nothing.
        Return ret
    End Function

    Public Sub HighlightEnts(ByVal ents As List(Of Entity), Optional ByVal Highlight As Boolean = True)
        ' Highlighting only changes display, so the transaction is left uncommitted and the
        ' entities are used as passed in.
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            For Each ent As Entity In ents
                If Highlight Then
                    ent.Highlight()
                Else
                    ent.Unhighlight()
                End If
            Next
        End Using
    End Sub
End Module
