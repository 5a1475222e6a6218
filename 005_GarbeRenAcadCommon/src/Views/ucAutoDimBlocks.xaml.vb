' Runs a WPF panel inside AutoCAD that places dimensioning marker blocks for walls and openings,
' or swaps existing ones. Eight Boolean dependency properties hold the chosen sides. The click
' handlers keep front/back and left/right exclusive for walls and keep a single opening side, and
' RefreshAll puts front back on when a group becomes empty. Four ICommand properties wrap the
' insert and modify routines. Each routine loops on the active document, locking it and opening a
' transaction on every pass, and maps the side flags to one of the block definitions supplied by
' AutoDimBlocks.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.ViewModels
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace Views
Partial Public Class ucAutoDimBlocks


#Region "Properties"
    Public lspecFile As String

    ''' <summary>
    ''' Registered without metadata, so it starts False. The wall insert and modify routines set it
    ''' True while their loop runs and set it back to False once the loop exits.
    ''' </summary>
    Public Shared ReadOnly WallBlockActiveProperty As DependencyProperty = DependencyProperty.Register("WallBlockActive", GetType(Boolean), GetType(ucAutoDimBlocks))

    Public Property WallBlockActive() As Boolean
        Get
            Return GetValue(WallBlockActiveProperty)
        End Get
        Set(value As Boolean)
            SetValue(WallBlockActiveProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same flag for the opening routines, also False until one of those routines runs.
    ''' </summary>
    Public Shared ReadOnly OpeningBlockActiveProperty As DependencyProperty = DependencyProperty.Register("OpeningBlockActive", GetType(Boolean), GetType(ucAutoDimBlocks))

    Public Property OpeningBlockActive() As Boolean
        Get
            Return GetValue(OpeningBlockActiveProperty)
        End Get
        Set(value As Boolean)
            SetValue(OpeningBlockActiveProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' First of the four wall side flags. The click handlers clear back when front is set and clear
    ''' left when right is set, so one flag from each pair can combine, giving the eight wall block
    ''' variants.
    ''' </summary>
    Public Shared ReadOnly WallFrontProperty As DependencyProperty = DependencyProperty.Register("WallFront", GetType(Boolean), GetType(ucAutoDimBlocks))
    Public Property WallFront() As Boolean
        Get
            Return GetValue(WallFrontProperty)
        End Get
        Set(value As Boolean)
            SetValue(WallFrontProperty, value)
        End Set
    End Property

    Public Shared ReadOnly WallBackProperty As DependencyProperty = DependencyProperty.Register("WallBack", GetType(Boolean), GetType(ucAutoDimBlocks))
    Public Property WallBack() As Boolean
        Get
            Return GetValue(WallBackProperty)
        End Get
        Set(value As Boolean)
            SetValue(WallBackProperty, value)
        End Set
    End Property

    Public Shared ReadOnly WallLeftProperty As DependencyProperty = DependencyProperty.Register("WallLeft", GetType(Boolean), GetType(ucAutoDimBlocks))
    Public Property WallLeft() As Boolean
        Get
            Return GetValue(WallLeftProperty)
        End Get
        Set(value As Boolean)
            SetValue(WallLeftProperty, value)
        End Set
    End Property

    Public Shared ReadOnly WallRightProperty As DependencyProperty = DependencyProperty.Register("WallRight", GetType(Boolean), GetType(ucAutoDimBlocks))
    Public Property WallRight() As Boolean
        Get
            Return GetValue(WallRightProperty)
        End Get
        Set(value As Boolean)
            SetValue(WallRightProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' First of the four opening side flags. The opening click handlers keep these to a single
    ''' choice, matching the four opening block variants.
    ''' </summary>
    Public Shared ReadOnly OpeningFrontProperty As DependencyProperty = DependencyProperty.Register("OpeningFront", GetType(Boolean), GetType(ucAutoDimBlocks))
    Public Property OpeningFront() As Boolean
        Get
            Return GetValue(OpeningFrontProperty)
        End Get
        Set(value As Boolean)
            SetValue(OpeningFrontProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OpeningBackProperty As DependencyProperty = DependencyProperty.Register("OpeningBack", GetType(Boolean), GetType(ucAutoDimBlocks))
    Public Property OpeningBack() As Boolean
        Get
            Return GetValue(OpeningBackProperty)
        End Get
        Set(value As Boolean)
            SetValue(OpeningBackProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OpeningLeftProperty As DependencyProperty = DependencyProperty.Register("OpeningLeft", GetType(Boolean), GetType(ucAutoDimBlocks))
    Public Property OpeningLeft() As Boolean
        Get
            Return GetValue(OpeningLeftProperty)
        End Get
        Set(value As Boolean)
            SetValue(OpeningLeftProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OpeningRightProperty As DependencyProperty = DependencyProperty.Register("OpeningRight", GetType(Boolean), GetType(ucAutoDimBlocks))
    Public Property OpeningRight() As Boolean
        Get
            Return GetValue(OpeningRightProperty)
        End Get
        Set(value As Boolean)
            SetValue(OpeningRightProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Makes sure each group has at least one flag set, falling back to front. Example: after
    ''' construction all eight flags are False, so this sets WallFront and OpeningFront to True. It
    ''' also means that unticking the only set flag of a group turns front back on.
    ''' </summary>
    Public Sub RefreshAll()
        If (WallFront OrElse WallBack OrElse WallLeft OrElse WallRight) = False Then
            WallFront = True
        End If
        If (OpeningFront OrElse OpeningBack OrElse OpeningLeft OrElse OpeningRight) = False Then
            OpeningFront = True
        End If
    End Sub

    ''' <summary>
    ''' Reads WallFront as it stands when the click is handled. If it is set, back is cleared; the
    ''' left/right pair is left alone, so front with left stays possible.
    ''' </summary>
    Private Sub WallFront_Click(sender As Object, e As RoutedEventArgs)
        If WallFront = True Then
            WallBack = False
        End If
        RefreshAll()

    End Sub
    ''' <summary>
    ''' Mirror of the front handler: a set back clears front, and the left/right pair is untouched.
    ''' </summary>
    Private Sub WallBack_Click(sender As Object, e As RoutedEventArgs)
        If WallBack = True Then
            WallFront = False
        End If
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Same pattern for the left/right pair. Example: with front and left set, ticking right clears
    ''' left, so inserts then use Wall_FR.
    ''' </summary>
    Private Sub WallLeft_Click(sender As Object, e As RoutedEventArgs)
        If WallLeft = True Then
            WallRight = False
        End If
        RefreshAll()

    End Sub
    Private Sub WallRight_Click(sender As Object, e As RoutedEventArgs)
        If WallRight = True Then
            WallLeft = False
        End If
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Opening sides exclude one another: a set front clears the other three, so unlike walls no
    ''' corner combination can form.
    ''' </summary>
    Private Sub OpeningFront_Click(sender As Object, e As RoutedEventArgs)
        If OpeningFront = True Then
            OpeningBack = False
            OpeningLeft = False
            OpeningRight = False
        End If
        RefreshAll()
    End Sub

    Private Sub OpeningBack_Click(sender As Object, e As RoutedEventArgs)
        If OpeningBack = True Then
            OpeningFront = False
            OpeningLeft = False
            OpeningRight = False
        End If
        RefreshAll()
    End Sub

    Private Sub OpeningLeft_Click(sender As Object, e As RoutedEventArgs)
        If OpeningLeft = True Then
            OpeningFront = False
            OpeningBack = False
            OpeningRight = False
        End If
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Same single-choice rule, keeping right and clearing the other three.
    ''' </summary>
    Private Sub OpeningRight_Click(sender As Object, e As RoutedEventArgs)
        If OpeningRight = True Then
            OpeningFront = False
            OpeningBack = False
            OpeningLeft = False
        End If
        RefreshAll()

    End Sub

#End Region
#Region "Insert Wall Command"
    ''' <summary>
    ''' A new RelayCommand is built on every read of this property, with its enablement taken from
    ''' InsertWallCommand_CanExecute.
    ''' </summary>
    Public ReadOnly Property InsertWallCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf InsertWallCommand_Execute, AddressOf InsertWallCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Returns False only when all four wall flags are False, a state that RefreshAll undoes after
    ''' every click handler.
    ''' </summary>
    Private Function InsertWallCommand_CanExecute(obj As Object) As Boolean
        If WallFront = True OrElse WallBack = True OrElse WallLeft = True OrElse WallRight = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Places wall blocks one after another until the user cancels the jig. Each accepted pick
    ''' creates one BlockReference in the current space, on the AutoDim layer, using the definition
    ''' that matches the current wall flags.
    ''' </summary>
    Private Sub InsertWallCommand_Execute()
        WallBlockActive = True
        Dim Doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim DB As Database = Doc.Database
        Dim ed As Editor = Doc.Editor
        'get block defs in dwg
        Dim AdimBlks As AutoDimBlocks = New AutoDimBlocks(Doc)
        ' Settings are read once, before the loop. If no valid id comes back for the AutoDim layer
        ' name, layer "0" is used for new references instead.
        Dim AdimSetts As AutoDimSettings = DwgTools.GetAutoDimSettings(Doc, True)
        Dim lidAuto As ObjectId = DwgTools.GetLayerId(DB, AdimSetts.AutoDimLayer.Name)
        If Not lidAuto.IsValid Then
            lidAuto = DwgTools.GetLayerId(DB, "0")
        End If
        Dim JigRes As PromptResult
        Dim ptPick As Point3d
        ' Each pass places one block: lock, transaction, jig. The loop ends only through Exit Do,
        ' either when the jig result is not OK or when no wall flag matches. A caught exception is
        ' printed to the command line and the loop starts another pass.
        Do
            ' The document is locked because the drawing is written from a panel's command handler
            ' rather than from a registered AutoCAD command.
            Using DocLock As DocumentLock = Doc.LockDocument
                Try
                    Using trans As Transaction = DB.TransactionManager.StartTransaction()
                        Dim JigWallBlock As AutoDimWallBlockJig = New AutoDimWallBlockJig
                        JigWallBlock._AdimBlks = AdimBlks
                        ' The jig receives the block set and ptPick. The value in ptPick after
                        ' DragMe returns becomes the insertion point below.
                        JigRes = JigWallBlock.DragMe(ptPick)
                        If JigRes.Status = PromptStatus.OK Then
                            Dim btr As BlockTableRecord = trans.GetObject(DB.CurrentSpaceId, OpenMode.ForWrite)
                            Dim br As BlockReference
                            ' Flags are read through psAutoDimBlocks.ucAutoDimBlocks, not through
                            ' Me. Corner pairs are tested before single sides because a
                            ' single-side test would also match a pair. Example: with front and
                            ' left both set, Wall_FL is picked; if WallFront alone were tested
                            ' first, Wall_F would be picked instead.
                            If psAutoDimBlocks.ucAutoDimBlocks.WallFront = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
                                br = New BlockReference(ptPick, AdimBlks.Wall_FL)
                            ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight Then
                                br = New BlockReference(ptPick, AdimBlks.Wall_FR)
                            ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft Then
                                br = New BlockReference(ptPick, AdimBlks.Wall_BL)
                            ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight Then
                                br = New BlockReference(ptPick, AdimBlks.Wall_BR)
                            ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront = True Then
                                br = New BlockReference(ptPick, AdimBlks.Wall_F)
                            ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True Then
                                br = New BlockReference(ptPick, AdimBlks.Wall_B)
                            ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
                                br = New BlockReference(ptPick, AdimBlks.Wall_L)
                            ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
                                br = New BlockReference(ptPick, AdimBlks.Wall_R)
                            Else
                                ' Leaving the Using blocks here disposes the transaction without
                                ' Commit, which aborts it, and releases the document lock.
                                Exit Do

                            End If
                            ' The layer is set before AppendEntity, and AddNewlyCreatedDBObject
                            ' registers the new reference with the transaction so that Commit
                            ' writes it to the drawing.
                            br.LayerId = lidAuto
                            btr.AppendEntity(br)
                            trans.AddNewlyCreatedDBObject(br, True)

                            trans.Commit()
                        Else
                            ' The jig was cancelled or not accepted, so the uncommitted
                            ' transaction is dropped and the loop ends.
                            Exit Do
                        End If
                    End Using

                Catch ex As Exception
                    ed.WriteMessage(ex.ToString)
                End Try
            End Using
        Loop
        WallBlockActive = False


    End Sub
#End Region

#Region "Modify Wall Command"
    ''' <summary>
    ''' Rebuilt on every read, like the insert command, with the same enablement rule.
    ''' </summary>
    Public ReadOnly Property ModifyWallCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ModifyWallCommand_Execute, AddressOf ModifyWallCommand_CanExecute)
        End Get
    End Property
    Private Function ModifyWallCommand_CanExecute(obj As Object) As Boolean
        If WallFront = True OrElse WallBack = True OrElse WallLeft = True OrElse WallRight = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Repeatedly asks for an existing AutoDim block reference and points it at the definition that
    ''' matches the current wall flags. Only BlockTableRecord is changed, so position, layer and
    ''' other properties stay as they were. No Try/Catch wraps this loop.
    ''' </summary>
    Private Sub ModifyWallCommand_Execute()
        WallBlockActive = True
        Dim Doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim DB As Database = Doc.Database
        Dim ed As Editor = Doc.Editor
        'get block defs in dwg
        Dim AdimBlks As AutoDimBlocks = New AutoDimBlocks(Doc)

        Do
            Using DocLock As DocumentLock = Doc.LockDocument
                Using trans As Transaction = DB.TransactionManager.StartTransaction()

                    ' Selection runs inside the open lock and transaction. A Nothing ObjectId ends
                    ' the loop, and the unused transaction is aborted when it is disposed.
                    Dim Sel As ObjectId = UserInput.SelectAutoDimBlockRef
                    If Sel = Nothing Then Exit Do

                    Dim br As BlockReference = trans.GetObject(Sel, OpenMode.ForWrite)

                    ' Same precedence as in the insert routine: pairs are tested before single
                    ' sides.
                    If psAutoDimBlocks.ucAutoDimBlocks.WallFront = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
                        br.BlockTableRecord = AdimBlks.Wall_FL
                    ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight Then
                        br.BlockTableRecord = AdimBlks.Wall_FR
                    ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft Then
                        br.BlockTableRecord = AdimBlks.Wall_BL
                    ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight Then
                        br.BlockTableRecord = AdimBlks.Wall_BR
                    ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront = True Then
                        br.BlockTableRecord = AdimBlks.Wall_F
                    ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True Then
                        br.BlockTableRecord = AdimBlks.Wall_B
                    ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
                        br.BlockTableRecord = AdimBlks.Wall_L
                    ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
                        br.BlockTableRecord = AdimBlks.Wall_R
                    Else
                        Exit Do
                    End If
                    ' Regen redraws the display so the swapped block geometry shows right away.
                    trans.Commit()
                    ed.Regen()
                End Using
            End Using
        Loop
        WallBlockActive = False


    End Sub
#End Region
#Region "Insert Opening Command"
    Public ReadOnly Property InsertOpeningCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf InsertOpeningCommand_Execute, AddressOf InsertOpeningCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Returns False only when no opening flag is set, which RefreshAll prevents after each click.
    ''' </summary>
    Private Function InsertOpeningCommand_CanExecute(obj As Object) As Boolean
        If OpeningFront = True OrElse OpeningBack = True OrElse OpeningLeft = True OrElse OpeningRight = True Then

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same loop as the wall insert, but it uses the opening jig and a single-side choice among the
    ''' four opening blocks.
    ''' </summary>
    Private Sub InsertOpeningCommand_Execute()
        OpeningBlockActive = True
        Dim Doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim DB As Database = Doc.Database
        Dim ed As Editor = Doc.Editor
        'get block defs in dwg
        Dim AdimBlks As AutoDimBlocks = New AutoDimBlocks(Doc)
        Dim AdimSetts As AutoDimSettings = DwgTools.GetAutoDimSettings(Doc, True)
        ' The layer is chosen the same way as for walls, falling back to "0" when the AutoDim
        ' layer id is not valid.
        Dim lidAuto As ObjectId = DwgTools.GetLayerId(DB, AdimSetts.AutoDimLayer.Name)
        If Not lidAuto.IsValid Then
            lidAuto = DwgTools.GetLayerId(DB, "0")
        End If
        Dim JigRes As PromptResult
        Dim ptPick As Point3d
        Do
            Using DocLock As DocumentLock = Doc.LockDocument
                Try
                    Using trans As Transaction = DB.TransactionManager.StartTransaction()
                        Dim JigOpenBlock As AutoDimOpeningBlockJig = New AutoDimOpeningBlockJig
                        JigOpenBlock._AdimBlks = AdimBlks
                        ' The point in ptPick after the jig returns is used as the opening block's
                        ' insertion point.
                        JigRes = JigOpenBlock.DragMe(ptPick)
                        If JigRes.Status = PromptStatus.OK Then
                            Dim btr As BlockTableRecord = trans.GetObject(DB.CurrentSpaceId, OpenMode.ForWrite)
                            Dim br As BlockReference
                            ' The click handlers leave one opening flag set, so the order front,
                            ' back, left, right decides the block only if several flags are set by
                            ' other means.
                            If psAutoDimBlocks.ucAutoDimBlocks.OpeningFront = True Then
                                br = New BlockReference(ptPick, AdimBlks.Opening_F)
                            ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningBack = True Then
                                br = New BlockReference(ptPick, AdimBlks.Opening_B)
                            ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningLeft = True Then
                                br = New BlockReference(ptPick, AdimBlks.Opening_L)
                            ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningRight = True Then
                                br = New BlockReference(ptPick, AdimBlks.Opening_R)
                            Else
                                Exit Do

                            End If
                            br.LayerId = lidAuto
                            btr.AppendEntity(br)
                            trans.AddNewlyCreatedDBObject(br, True)

                            trans.Commit()
                        Else
                            ' A cancelled jig ends placement and aborts the uncommitted
                            ' transaction.
                            Exit Do
                        End If
                    End Using

                Catch ex As Exception
                    ed.WriteMessage(ex.ToString)
                End Try
            End Using
        Loop
        OpeningBlockActive = False


    End Sub
#End Region

#Region "Modify openings Command"
    Public ReadOnly Property ModifyOpeningCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ModifyOpeningCommand_Execute, AddressOf ModifyOpeningCommand_CanExecute)
        End Get
    End Property
    Private Function ModifyOpeningCommand_CanExecute(obj As Object) As Boolean
        If OpeningFront = True OrElse OpeningBack = True OrElse OpeningLeft = True OrElse OpeningRight = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Swaps selected references to the opening block that matches the single opening flag, one
    ''' selection per pass, until selection returns Nothing.
    ''' </summary>
    Private Sub ModifyOpeningCommand_Execute()
        OpeningBlockActive = True
        Dim Doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim DB As Database = Doc.Database
        Dim ed As Editor = Doc.Editor
        'get block defs in dwg
        Dim AdimBlks As AutoDimBlocks = New AutoDimBlocks(Doc)

        Do
            Using DocLock As DocumentLock = Doc.LockDocument
                Using trans As Transaction = DB.TransactionManager.StartTransaction()

                    Dim Sel As ObjectId = UserInput.SelectAutoDimBlockRef
                    ' A Nothing ObjectId ends the loop.
                    If Sel = Nothing Then Exit Do

                    Dim br As BlockReference = trans.GetObject(Sel, OpenMode.ForWrite)

                    If psAutoDimBlocks.ucAutoDimBlocks.OpeningFront = True Then
                        br.BlockTableRecord = AdimBlks.Opening_F
                    ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningBack = True Then
                        br.BlockTableRecord = AdimBlks.Opening_B
                    ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningLeft = True Then
                        br.BlockTableRecord = AdimBlks.Opening_L
                    ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningRight = True Then
                        br.BlockTableRecord = AdimBlks.Opening_R
                    Else
                        Exit Do
                    End If
                    ' Each swap is committed on its own pass, so swaps already made stay in place
                    ' when a later selection is cancelled.
                    trans.Commit()
                    ed.Regen()
                End Using
            End Using
        Loop
        OpeningBlockActive = False


    End Sub
#End Region


    Sub New()

        ' This call is required by the designer.

        InitializeComponent()
        ' Compares the running AutoCAD version. For major 24 and above, or major 23 with minor 1
        ' or higher, a fixed background brush replaces the default one.
        Dim AcadVer As Version = acApp.Version
        'override for new ribbon color
        If AcadVer.Major >= 24 OrElse (AcadVer.Major >= 23 AndAlso AcadVer.Minor >= 1) Then
            Dim bc As BrushConverter = New BrushConverter()
            Me.Background = bc.ConvertFrom("#3B4453")
        End If

        ' Add any initialization after the InitializeComponent() call.
        RefreshAll()
        ' RefreshAll has already set the front defaults. Making the control its own DataContext
        ' lets the XAML bind directly to its dependency properties and command properties.
        Me.DataContext = Me
    End Sub

End Class

End Namespace
