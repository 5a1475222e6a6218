' Runs interactive AutoCAD prompts that either draw new geometry or pick existing objects in the
' active document, and hands the result back to the caller. Each function runs its own prompt
' sequence on the active document's Editor. It opens short transactions on the working database to
' read picked objects or to append new ones to the current space, then returns an object, a handle
' string, an ObjectId or a list. The creation paths draw axis-aligned rectangles as closed
' polylines or insert block references on a layer the caller supplies. The selection paths prompt
' again until a pick passes a type, closure or block-name test, or until the user cancels, and the
' exclusion rules rely on names held in GarbeRenDefaults. The functions share no state, so they
' can be called in any order.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Internal
Public Module UserInput

#Region "Gets"
    ''' <summary>
    ''' Prompts again and again until the user picks a polyline that is closed and encloses area, or
    ''' cancels; on cancel it returns Nothing.
    ''' </summary>
    Public Function SelectClosedPolyline() As Polyline
        Dim doc As Document
        doc = Core.Application.DocumentManager.MdiActiveDocument
        ' Gives the drawing window focus before the prompt is issued.
        doc.Window.Focus()
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim acPoly As Polyline = Nothing
        'select polyline to delete and display
        Do
            Dim prEntOpts As New PromptEntityOptions(ControlChars.Lf &
                                                    "Select closed polyline:")
            prEntOpts.SetRejectMessage(ControlChars.Lf &
                                      "You must select a polyline.")
            ' True asks for an exact type match, so only Polyline itself is accepted; any other
            ' entity shows the reject message and GetEntity asks again without returning.
            prEntOpts.AddAllowedClass(GetType(Polyline), True)
            Dim prEntRes As PromptEntityResult = ed.GetEntity(prEntOpts)
            If prEntRes.Status = PromptStatus.OK Then
                Dim tmpPl As Polyline
                Using tr As Transaction = _
                        HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

                    ' The polyline is opened read-only and nothing is changed, so the transaction
                    ' is not committed.
                    tmpPl = CType(tr.GetObject(prEntRes.ObjectId, OpenMode.ForRead), Polyline)
                End Using
                ' Closed is a Boolean, and True converted to a number is -1, so it passes the 0 <>
                ' test. Area must also be nonzero, so a polyline flagged closed whose vertices
                ' enclose no area (for example, all on one line) gets the same "not closed"
                ' message, and the loop prompts again.
                If 0 <> tmpPl.Closed AndAlso 0 <> tmpPl.Area Then
                    acPoly = tmpPl
                    Exit Do
                Else
                    MsgBox("Selected polyline is not closed.")
                End If
            Else
                ' Cancel or any other non-OK status ends the loop with acPoly still Nothing.
                Exit Do
            End If
        Loop

        ' Runs after the loop whatever the outcome, cancel included.
        Utils.PostCommandPrompt()

        Return acPoly

    End Function

    ''' <summary>
    ''' Offers two paths from one prompt: pick two corners to draw a new rectangle on LayerId, or
    ''' enter the Edit keyword to pick an existing closed polyline. The result is never Nothing.
    ''' After a cancel, two identical corners, a failed pick or an unclosed selection, it is the new
    ''' vertex-less Polyline built at the start and never added to the database, so a caller tells
    ''' outcomes apart by its vertex count or its null ObjectId.
    ''' </summary>
    Public Function AddOrSelectClosedPolyline(LayerId As ObjectId) As Polyline
        Dim doc As Document
        doc = Core.Application.DocumentManager.MdiActiveDocument
        doc.Window.Focus()
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim acPoly As New Polyline

        Dim PtRes As PromptPointResult
        Dim PtOpts As New PromptPointOptions(ControlChars.Lf &
                                             "Specify first corner point or:")
        ' Adding the keyword lets GetPoint return PromptStatus.Keyword with StringResult set
        ' instead of a point.
        PtOpts.Keywords.Add("Edit")
        'Get first input point.
        PtRes = ed.GetPoint(PtOpts)

        If PtRes.Status = PromptStatus.OK Then
            Dim SecondPtRes As PromptPointResult
            'set options for secondinput point.
            Dim SecondPtOpts As New PromptCornerOptions(ControlChars.Lf & "Specify second corner point:", PtRes.Value)

            'call get point.
            SecondPtRes = ed.GetCorner(SecondPtOpts)
            ' Identical corners are rejected, so no zero-size rectangle is drawn. Example: a first
            ' corner of (0,0) and a second of (10,5) give ThirdPt (10,0) and FourthPt (0,5), so
            ' the vertices run (0,0), (10,0), (10,5), (0,5) around the rectangle. The Z of both
            ' picks is dropped.
            If SecondPtRes.Status = PromptStatus.OK And PtRes.Value <> SecondPtRes.Value Then
                Dim FirstPt As New Point2d(PtRes.Value.X, PtRes.Value.Y)
                Dim SecondPt As New Point2d(SecondPtRes.Value.X, SecondPtRes.Value.Y)

                Dim ThirdPt As New Point2d(SecondPt.X, FirstPt.Y)
                Dim FourthPt As New Point2d(FirstPt.X, SecondPt.Y)

                ' A bulge and start and end widths of zero make every segment a straight line with
                ' no width.
                acPoly.AddVertexAt(0, FirstPt, 0, 0, 0)
                acPoly.AddVertexAt(1, ThirdPt, 0, 0, 0)
                acPoly.AddVertexAt(2, SecondPt, 0, 0, 0)
                acPoly.AddVertexAt(3, FourthPt, 0, 0, 0)
                ' Closed supplies the fourth segment back to the first vertex, so the first point
                ' is not repeated as a fifth vertex.
                acPoly.Closed = True

                ' The layer is set before appending, so the entity enters the database already on
                ' the caller's layer.
                acPoly.LayerId = LayerId
                Using acTrans As Transaction = _
                         HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    ' Obtain the database's currect space for edit
                    Dim BTR As BlockTableRecord
                    ' CurrentSpaceId is model space or the active layout's paper space, whichever
                    ' is current; it has to be opened ForWrite before anything can be appended to
                    ' it.
                    BTR = acTrans.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, OpenMode.ForWrite)

                    ' Append a polyline
                    BTR.AppendEntity(acPoly)

                    ' Registers the new entity with the transaction so that Commit keeps it;
                    ' without Commit, the append would be rolled back when the Using block
                    ' disposes the transaction.
                    acTrans.AddNewlyCreatedDBObject(acPoly, True)
                    acTrans.Commit()
                End Using
                ' Regenerates the drawing so that the new rectangle is displayed.
                ed.Regen()
            End If
        ElseIf PtRes.Status = PromptStatus.Keyword Then

            ' Edit is the only keyword registered on the point prompt.
            If PtRes.StringResult = "Edit" Then
                Dim prEntOpts As New PromptEntityOptions(ControlChars.Lf &
                                                    "Select polyline:")
                prEntOpts.SetRejectMessage(ControlChars.Lf &
                                          "You must select a polyline.")
                prEntOpts.AddAllowedClass(GetType(Polyline), True)
                Dim prEntRes As PromptEntityResult = ed.GetEntity(prEntOpts)
                If prEntRes.Status = PromptStatus.OK Then
                    Dim tmpPl As Polyline

                    Using tr As Transaction = _
                        HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

                        tmpPl = CType(tr.GetObject(prEntRes.ObjectId, OpenMode.ForRead), Polyline)
                    End Using
                    ' Uses the same closed-and-nonzero-area test as SelectClosedPolyline, but here
                    ' a failed test shows the message once and falls through without prompting
                    ' again.
                    If 0 <> tmpPl.Closed AndAlso 0 <> tmpPl.Area Then
                        acPoly = tmpPl
                    Else
                        MsgBox("Selected polyline is not closed.")
                    End If
                Else
                    'Do nothing
                End If
            End If
        End If

        Return acPoly
    End Function

    ''' <summary>
    ''' Inserts a new reference to the block definition BlockId on LayerId at a picked point, or,
    ''' with the Select keyword, lets the user pick an existing reference of the same block. Returns
    ''' the reference's handle as a string, or an empty string on cancel, when no matching reference
    ''' is picked, or when BlockId can't be read.
    ''' </summary>
    Public Function AddOrSelectBlock(BlockId As ObjectId, LayerId As ObjectId) As String
        'AddOrSelectBlock
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        doc.Window.Focus()
        Dim ed As Editor = doc.Editor

        'set current block name from block table record
        Dim CurrentBlockName As String = "" 'This is second
        Dim res As String = "" 'This will be returned

        ' The definition name is read first because the Select path needs it for both its prompt
        ' text and its match test.
        Try
            Using tr As Transaction = _
            HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                Dim AppBlock As BlockTableRecord
                AppBlock = CType(tr.GetObject(BlockId, OpenMode.ForRead), BlockTableRecord)
                CurrentBlockName = AppBlock.Name
            End Using
        Catch GetBlockTableErr As Exception
            ' Any error while opening BlockId, such as an id that is not a BlockTableRecord, shows
            ' its message and returns the empty string before any prompt appears.
            MsgBox(GetBlockTableErr.Message)
            Return res
        End Try
        'get point
        Dim PtRes As PromptPointResult
        Dim PtOpts As New PromptPointOptions(ControlChars.Lf & "Specify insertion point or:")
        PtOpts.Keywords.Add("Select")
        'Get first input point.
        PtRes = ed.GetPoint(PtOpts)
        If PtRes.Status = PromptStatus.OK Then
            ' BlockReference takes the full 3D pick, so the insertion keeps the point's Z; scale
            ' and rotation stay at their defaults.
            Dim acBlkRef As New BlockReference(PtRes.Value, BlockId)
            acBlkRef.LayerId = LayerId
            'Insert to Model Space
            Using tr As Transaction = _
                 HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

                Dim BTR As BlockTableRecord
                BTR = CType(tr.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, _
                                             OpenMode.ForWrite), BlockTableRecord)

                ' Append a block ref
                BTR.AppendEntity(acBlkRef)

                tr.AddNewlyCreatedDBObject(acBlkRef, True)

                ' Commits the insertion; the handle read afterwards was assigned when the
                ' reference was appended, and Handle.ToString gives its hexadecimal form.
                tr.Commit()

                ed.Regen()

                'Return Value
                res = acBlkRef.Handle.ToString

            End Using
        ElseIf PtRes.Status = PromptStatus.Keyword Then

            ' Select is the only keyword registered on the insertion-point prompt.
            If PtRes.StringResult = "Select" Then
                Dim prEntInsOpts As New PromptEntityOptions(ControlChars.Lf &
                                                    "Select '" & CurrentBlockName & "' block:")
                Dim BlkNotPickedError As String = ControlChars.Lf &
                                      "Only '" & CurrentBlockName & "' block's can be selected."

                prEntInsOpts.SetRejectMessage(BlkNotPickedError)
                prEntInsOpts.AddAllowedClass(GetType(BlockReference), True)
                ' References on locked layers can't be picked on this path.
                prEntInsOpts.AllowObjectOnLockedLayer = False

                ' Loops until the user picks a reference whose Name equals CurrentBlockName under
                ' String.Equals, which is case-sensitive, or cancels the prompt; a reference of
                ' any other block writes the error and asks again.
                While True
                    Dim prEntRes As PromptEntityResult = _
                                    ed.GetEntity(prEntInsOpts)
                    If prEntRes.Status = PromptStatus.OK Then
                        Dim blkr As BlockReference
                        Using tr As Transaction = _
                            HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                            blkr = CType(tr.GetObject(prEntRes.ObjectId, OpenMode.ForRead), BlockReference)

                            If blkr.Name.Equals(CurrentBlockName) Then
                                'Return Value
                                res = blkr.Handle.ToString
                                Exit While
                            Else
                                ed.WriteMessage(BlkNotPickedError)
                            End If
                        End Using
                    Else
                        Exit While
                    End If
                End While
            End If
        End If

        Return res
    End Function


    ''' <summary>
    ''' Draws the same two-corner rectangle as AddOrSelectClosedPolyline, but with no Edit keyword
    ''' and no Regen. After a cancel or identical corners, it returns the new, empty Polyline that
    ''' was never added to the database.
    ''' </summary>
    Public Function AddClosedPolyline(LayerId As ObjectId) As Polyline
        Dim doc As Document
        doc = Core.Application.DocumentManager.MdiActiveDocument
        doc.Window.Focus()
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim acPoly As New Polyline

        Dim PtRes As PromptPointResult
        Dim PtOpts As New PromptPointOptions(ControlChars.Lf &
                                             "Specify first corner point or:")
        'Get first input point.
        PtRes = ed.GetPoint(PtOpts)

        If PtRes.Status = PromptStatus.OK Then
            Dim SecondPtRes As PromptPointResult
            'set options for secondinput point.
            Dim SecondPtOpts As New PromptCornerOptions(ControlChars.Lf & "Specify second corner point:", PtRes.Value)

            'call get point.
            SecondPtRes = ed.GetCorner(SecondPtOpts)
            ' For corners (2,3) and (7,1), ThirdPt is (7,3) and FourthPt is (2,1), so the vertices
            ' become (2,3), (7,3), (7,1), (2,1).
            If SecondPtRes.Status = PromptStatus.OK And PtRes.Value <> SecondPtRes.Value Then
                Dim FirstPt As New Point2d(PtRes.Value.X, PtRes.Value.Y)
                Dim SecondPt As New Point2d(SecondPtRes.Value.X, SecondPtRes.Value.Y)

                Dim ThirdPt As New Point2d(SecondPt.X, FirstPt.Y)
                Dim FourthPt As New Point2d(FirstPt.X, SecondPt.Y)

                acPoly.AddVertexAt(0, FirstPt, 0, 0, 0)
                acPoly.AddVertexAt(1, ThirdPt, 0, 0, 0)
                acPoly.AddVertexAt(2, SecondPt, 0, 0, 0)
                acPoly.AddVertexAt(3, FourthPt, 0, 0, 0)
                acPoly.Closed = True

                acPoly.LayerId = LayerId
                Using acTrans As Transaction = _
                         HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    ' Obtain the database's currect space for edit
                    Dim BTR As BlockTableRecord
                    BTR = acTrans.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, OpenMode.ForWrite)

                    ' Append a polyline
                    BTR.AppendEntity(acPoly)

                    acTrans.AddNewlyCreatedDBObject(acPoly, True)
                    acTrans.Commit()
                End Using
            End If
        End If

        Return acPoly
    End Function

    ''' <summary>
    ''' Inserts a reference to BlockId on LayerId at one picked point in the current space and
    ''' returns its handle string, or an empty string if the point prompt does not return OK. Unlike
    ''' AddOrSelectBlock, it offers no Select keyword, doesn't focus the window and doesn't
    ''' regenerate.
    ''' </summary>
    Public Function AddBlockRef(BlockId As ObjectId, LayerId As ObjectId) As String

        Dim ed As Editor = _
            Core.Application.DocumentManager.MdiActiveDocument.Editor

        Dim res As String = ""

        Dim PtRes As PromptPointResult
        Dim PtOpts As _
            New PromptPointOptions(ControlChars.Lf & _
                                   "Specify insertion point:")

        'get the point result
        PtRes = ed.GetPoint(PtOpts)

        If PtRes.Status = PromptStatus.OK Then
            Dim acBlkRef As New BlockReference(PtRes.Value, BlockId)
            acBlkRef.LayerId = LayerId
            'Insert to Model Space
            Using tr As Transaction = _
                 HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

                Dim BTR As BlockTableRecord
                BTR = CType(tr.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, _
                                             OpenMode.ForWrite), BlockTableRecord)

                ' Append a block ref
                BTR.AppendEntity(acBlkRef)
                tr.AddNewlyCreatedDBObject(acBlkRef, True)
                tr.Commit()

                'Return Value
                res = acBlkRef.Handle.ToString

            End Using
        End If

        Return res
    End Function
    ''' <summary>
    ''' Prompts until the user picks a block reference whose Name equals BlockName, and returns that
    ''' reference's handle string; cancelling returns an empty string.
    ''' </summary>
    Public Function SelectBlockRef(BlockName As String) As String
        Dim ed As Editor = _
            Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim res As String = "" 'This will be returned

        Dim prEntInsOpts As New PromptEntityOptions(ControlChars.Lf &
                                                    "Select '" & BlockName & "' block:")
        Dim BlkNotPickedError As String = ControlChars.Lf &
                                          "Only '" & BlockName & "' block's can be selected."
        prEntInsOpts.SetRejectMessage(BlkNotPickedError)
        ' Only the exact BlockReference type can be picked; other entities are rejected inside
        ' GetEntity, which then asks again.
        prEntInsOpts.AddAllowedClass(GetType(BlockReference), True)
        While True
            Dim prEntInsRes As PromptEntityResult = _
                           ed.GetEntity(prEntInsOpts)
            If prEntInsRes.Status = PromptStatus.OK Then
                Dim blkr As BlockReference
                Using tr As Transaction = _
                    HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    blkr = CType(tr.GetObject(prEntInsRes.ObjectId, OpenMode.ForRead), BlockReference)

                    ' The compare is String.Equals, which is case-sensitive, so a name that
                    ' differs from BlockName only in letter case still prints the error and loops.
                    If blkr.Name.Equals(BlockName) Then
                        'Return Value
                        res = blkr.Handle.ToString
                        Exit While
                    Else
                        ed.WriteMessage(BlkNotPickedError)
                    End If
                End Using
            Else
                Exit While
            End If
        End While

        Return res
    End Function


    ''' <summary>
    ''' Prompts until the user picks a block reference whose definition name is one of the accepted
    ''' auto-dimension names, and returns that reference's ObjectId.
    ''' </summary>
    Public Function SelectAutoDimBlockRef() As ObjectId
        Dim ed As Editor = _
            Core.Application.DocumentManager.MdiActiveDocument.Editor
        ' A New ObjectId has IsNull set to True, and that null id is what callers get back on
        ' cancel.
        Dim blk As New ObjectId 'return variable

        Dim prEntInsOpts As New PromptEntityOptions(ControlChars.Lf &
                                                    "Select Auto Dim block:")
        Dim BlkNotPickedError As String = ControlChars.Lf &
                                          "Only Auto Dim block's can be selected."
        prEntInsOpts.SetRejectMessage(BlkNotPickedError)
        prEntInsOpts.AddAllowedClass(GetType(BlockReference), True)
        While True
            Dim prEntInsRes As PromptEntityResult = _
                           ed.GetEntity(prEntInsOpts)
            If prEntInsRes.Status = PromptStatus.OK Then
                Dim blkr As BlockReference
                Dim btr As BlockTableRecord
                Using tr As Transaction = _
                    HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    blkr = CType(tr.GetObject(prEntInsRes.ObjectId, OpenMode.ForRead), BlockReference)
                    ' For a dynamic block, the reference's own BlockTableRecord can be an
                    ' anonymous definition, so the name is taken from DynamicBlockTableRecord, the
                    ' named definition; plain blocks use BlockTableRecord directly.
                    If blkr.IsDynamicBlock Then
                        btr = CType(tr.GetObject(blkr.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    Else
                        btr = CType(tr.GetObject(blkr.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)

                    End If
                    ' Accepted names are the twelve wall and opening names from GarbeRenDefaults plus
                    ' the two generic wall and opening block names.
                    If btr.Name <> GarbeRenDefaults.AutoDim_Wall_F AndAlso
                        btr.Name <> GarbeRenDefaults.AutoDim_Wall_B AndAlso
                         btr.Name <> GarbeRenDefaults.AutoDim_Wall_L AndAlso
                         btr.Name <> GarbeRenDefaults.AutoDim_Wall_R AndAlso
                         btr.Name <> GarbeRenDefaults.AutoDim_Wall_FL AndAlso
                         btr.Name <> GarbeRenDefaults.AutoDim_Wall_FR AndAlso
                         btr.Name <> GarbeRenDefaults.AutoDim_Wall_BL AndAlso
                         btr.Name <> GarbeRenDefaults.AutoDim_Wall_BR AndAlso
                         btr.Name <> GarbeRenDefaults.AutoDim_Opg_F AndAlso
                         btr.Name <> GarbeRenDefaults.AutoDim_Opg_B AndAlso
                         btr.Name <> GarbeRenDefaults.AutoDim_Opg_L AndAlso
                         btr.Name <> GarbeRenDefaults.AutoDim_Opg_R AndAlso
                         btr.Name <> "lspc-AutoDim-Wall" AndAlso
                        btr.Name <> "lspc-AutoDim-Opening" Then

                        ' Any other definition name prints the error, and the loop prompts again.
                        ed.WriteMessage(BlkNotPickedError)
                    Else
                        'Return Value
                        blk = blkr.ObjectId
                        Exit While
                    End If
                End Using
            Else

                Exit While
            End If
        End While

        Return blk

    End Function

    ''' <summary>
    ''' Returns the picked entity, or Nothing on cancel. With ExcludeGarbeRenObjects, picks are
    ''' ignored and the prompt repeats when they carry one of the add-in's label or option entries
    ''' in their extension dictionary or are datum blocks.
    ''' </summary>
    Public Function SelectEntity(Optional msg As String = "Select object:", Optional ExcludeGarbeRenObjects As Boolean = True) As Entity
        Dim ed As Editor = _
           Core.Application.DocumentManager.MdiActiveDocument.Editor

        ' Each pass builds fresh options and asks for one pick. A rejected pick uses Continue
        ' While to start the next pass, while an accepted entity or any non-OK status leaves the
        ' loop through Return.
        While True
            Dim ent As Entity = Nothing
            Dim prEntInsOpts As New PromptEntityOptions(ControlChars.Lf &
                                                    msg)

            ' Entities on locked layers can't be picked.
            prEntInsOpts.AllowObjectOnLockedLayer = False

            Dim prEntInsRes As PromptEntityResult = _
                             ed.GetEntity(prEntInsOpts)
            If prEntInsRes.Status = PromptStatus.OK Then

                Using tr As Transaction = _
                    HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    ent = CType(tr.GetObject(prEntInsRes.ObjectId, OpenMode.ForRead), Entity)

                    'If exclude true then exclude if object found on extension 
                    If ExcludeGarbeRenObjects = True Then
                        'select objects which do not have extension dictionary or 
                        'extension dictionary do not have ObjectOption.Content or
                        'extension dictionary do not have PolyItemOptions.Content and 
                        'extension dictionary do not have PolyItemOptions.Title
                        If Not ent.ExtensionDictionary.IsNull Then
                            Dim ExtDic As DBDictionary = _
                                tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)

                            ' These are nested Contains checks: finding any one of the four names
                            ' reaches a Continue While and drops the pick. Control reaches the
                            ' datum test below only when none of the four names is present, or
                            ' when there is no extension dictionary at all.
                            If Not ExtDic.Contains(GarbeRenDefaults.ObjectOptionLabelDictName) Then
                                If Not ExtDic.Contains(GarbeRenDefaults.PolyOptionLabelDictName) Then
                                    If Not ExtDic.Contains(GarbeRenDefaults.PolyOptionTitleDictName) Then
                                        If Not ExtDic.Contains(GarbeRenDefaults.PolyOptDictName) Then
                                        Else
                                            Continue While
                                        End If
                                    Else
                                        Continue While
                                    End If
                                Else
                                    Continue While
                                End If
                            Else
                                Continue While
                            End If
                        End If
                        ' Any exception in the datum check is swallowed, and the entity is
                        ' returned as if it had passed.
                        Try
                            If TypeOf ent Is BlockReference Then
                                ' Reopens the same object as a BlockReference to read its Name; a
                                ' reference to the datum block makes the loop ask again.
                                Dim blockRef As BlockReference = CType(tr.GetObject(ent.Id, OpenMode.ForRead), BlockReference)
                                If blockRef IsNot Nothing Then
                                    If blockRef.Name = GarbeRenDefaults.DatumBlockName Then
                                        Continue While
                                    End If
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                    End If
                    ' Returns from inside the Using block, so the transaction is disposed on the
                    ' way out without a commit; only reads took place.
                    Return ent
                End Using
            Else
                Return Nothing
            End If


        End While

    End Function

    ''' <summary>
    ''' Collects entities from a single selection prompt, filtered by SelFilter. With
    ''' ExcludeGarbeRenObjects, it also drops objects that carry any of the four add-in dictionary
    ''' entries or that are datum blocks. Returns an empty list when the prompt is cancelled or when
    ''' nothing passes.
    ''' </summary>
    Public Function SelectEntities(Optional ExcludeGarbeRenObjects As Boolean = True, Optional SelFilter As SelectionFilter = Nothing) As List(Of Entity)
        Dim ed As Editor = _
           Core.Application.DocumentManager.MdiActiveDocument.Editor

        Dim lstEnt As New List(Of Entity)
        'select a selection set
        Dim selSet As SelectionSet
        Dim selRes As PromptSelectionResult
        Dim selOpts As New PromptSelectionOptions
        ' Objects on locked layers can't be added to the set.
        selOpts.RejectObjectsOnLockedLayers = True

        ' SelFilter is passed straight to the editor, so objects it filters out never reach the
        ' loop below.
        selRes = ed.GetSelection(selOpts, SelFilter)

        If selRes.Status <> PromptStatus.OK Then
            'do nothing
        Else
            selSet = selRes.Value

            'gather values
            Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                ' Each selected id is opened read-only. Excluded objects skip to the next id
                ' through Continue For; the rest are fetched again from the same transaction and
                ' added as entities.
                For Each ssidWithObjs As SelectedObject In selSet
                    Dim obj As DBObject = trans.GetObject(ssidWithObjs.ObjectId, OpenMode.ForRead)

                    'If exclude true then exclude if object found on extension 
                    If ExcludeGarbeRenObjects = True Then
                        'select objects which do not have extension dictionary or 
                        'extension dictionary do not have ObjectOption.Content or
                        'extension dictionary do not have PolyItemOptions.Content and 
                        'extension dictionary do not have PolyItemOptions.Title
                        If Not obj.ExtensionDictionary.IsNull Then
                            Dim ExtDic As DBDictionary = _
                                trans.GetObject(obj.ExtensionDictionary, OpenMode.ForRead)

                            ' Uses the same four-name test as SelectEntity: the presence of any
                            ' one name skips the object.
                            If Not ExtDic.Contains(GarbeRenDefaults.ObjectOptionLabelDictName) Then
                                If Not ExtDic.Contains(GarbeRenDefaults.PolyOptionLabelDictName) Then
                                    If Not ExtDic.Contains(GarbeRenDefaults.PolyOptionTitleDictName) Then
                                        If Not ExtDic.Contains(GarbeRenDefaults.PolyOptDictName) Then
                                        Else
                                            Continue For
                                        End If
                                    Else
                                        Continue For
                                    End If
                                Else
                                    Continue For
                                End If
                            Else
                                Continue For
                            End If
                        End If
                        ' An exception while checking for a datum block is ignored, and the object
                        ' is still added.
                        Try
                            If TypeOf obj Is BlockReference Then
                                Dim blockRef As BlockReference = CType(trans.GetObject(obj.Id, OpenMode.ForRead), BlockReference)
                                If blockRef IsNot Nothing Then
                                    If blockRef.Name = GarbeRenDefaults.DatumBlockName Then
                                        Continue For
                                    End If
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                        lstEnt.Add(trans.GetObject(obj.ObjectId, OpenMode.ForRead))
                    Else
                        ' With exclusion turned off, every selected object goes into the list
                        ' unchecked.
                        lstEnt.Add(trans.GetObject(obj.ObjectId, OpenMode.ForRead))
                    End If
                Next
            End Using
        End If

        Return lstEnt

    End Function

    ''' <summary>
    ''' A single pick returns a one-element list, and the Multiple keyword switches to a general
    ''' selection prompt that returns every picked entity. A cancel at either prompt returns Nothing
    ''' rather than an empty list, so a caller has to test for Nothing before using the result.
    ''' </summary>
    Public Function SelEntityWithMultipleOption() As List(Of Entity)
        Dim ed As Editor = _
           Core.Application.DocumentManager.MdiActiveDocument.Editor

        Dim ent As Entity = Nothing
        Dim lstEnt As New List(Of Entity)

        Dim entRes As PromptEntityResult

        Dim entOpts As New PromptEntityOptions(ControlChars.Lf &
                                             "Select Object or:")
        ' Adding the keyword lets GetEntity return PromptStatus.Keyword instead of a picked
        ' object.
        entOpts.Keywords.Add("Multiple")
        ' Entities on locked layers can't be picked.
        entOpts.AllowObjectOnLockedLayer = False
        'Get first input point.
        entRes = ed.GetEntity(entOpts)

        If entRes.Status = PromptStatus.OK Then

            Using tr As Transaction = _
                HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                ent = CType(tr.GetObject(entRes.ObjectId, OpenMode.ForRead), Entity)
                lstEnt.Add(ent)
            End Using

        ElseIf entRes.Status = PromptStatus.Keyword Then
            If entRes.StringResult = "Multiple" Then
                Dim selSet As SelectionSet
                Dim selRes As PromptSelectionResult
                Dim selOpts As New PromptSelectionOptions
                ' Objects on locked layers are left out of the selection set.
                selOpts.RejectObjectsOnLockedLayers = True
                selRes = ed.GetSelection(selOpts)
                If selRes.Status <> PromptStatus.OK Then
                    ' Cancelling the second prompt returns Nothing, not the empty list.
                    Return Nothing
                End If
                selSet = selRes.Value
                'gather values
                Using trans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    For Each ssidWithObjs As SelectedObject In selSet
                        lstEnt.Add(trans.GetObject(ssidWithObjs.ObjectId, OpenMode.ForRead))
                    Next
                End Using
            End If
        Else
            ' Any status other than OK or Keyword, such as cancel, also returns Nothing.
            Return Nothing
        End If

        Return lstEnt
    End Function
    ''' <summary>
    ''' Keeps only the AEC RoofSlab objects from an unfiltered selection and returns them in an
    ''' ArrayList. Other entity types are skipped silently, and a cancelled prompt returns an empty
    ''' ArrayList.
    ''' </summary>
    Public Function SelectRoofSlabs() As ArrayList

        Dim doc As Document
        doc = Core.Application.DocumentManager.MdiActiveDocument
        doc.Window.Focus()
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim res As New ArrayList

        ' Select Objects 
        Dim selRes As PromptSelectionResult = ed.GetSelection()
        If selRes.Status = PromptStatus.OK Then
            Dim selSet As SelectionSet = selRes.Value
            For Each id As SelectedObject In selSet
                If Not IsDBNull(id) Then
                    ' A separate transaction is opened for each selected object, and each one only
                    ' reads that object to test its type.
                    Using tr As Transaction = _
                     HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                        Dim ent As Entity = tr.GetObject(id.ObjectId, OpenMode.ForRead)

                        ' The type test runs against the entity as read from the database, so any
                        ' other entity type in the selection is skipped.
                        If TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.RoofSlab Then
                            res.Add(ent)
                        End If
                    End Using
                End If
            Next
        End If

        Return res

    End Function
#End Region
End Module
