' Code-behind for a WPF user control that edits one polyline option condition bound through its
' DataContext. Command properties let the view place or pick a datum block in the AutoCAD drawing
' and store its handle as the condition's origin or destination. They also clear those handles, or
' edit the condition's rule string in a modal rule builder window. Each handle change is followed
' by a refresh of the owning polyline option's label in the drawing, so the drawing stays in step
' with the condition.
Imports System.Windows.Controls
Imports System.Windows
Imports GarbeRen.Common
Imports GarbeRen.Common.Models

Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Views
Partial Public Class PolyOptCtrl
    Inherits UserControl

    Private Sub tbRule_LostFocus(sender As Object, e As RoutedEventArgs)
        Try
            Dim poc As PolyOptCond = CType(DataContext, PolyOptCond)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Asks the user for a datum block. An empty handle means the pick failed or was abandoned, and
    ''' then the condition and the label are left as they were.
    ''' </summary>
    Private Sub SetOrigin(poc As PolyOptCond)
        Dim handleString As String = AddSelectDatum()
        If Not String.IsNullOrEmpty(handleString) Then
            poc.OriginHandle = handleString

            Acad.Common.DwgTools.RefreshPolyOptLabel(poc.PolyOpt, True)
        End If
    End Sub
    Private Sub SetDestination(poc As PolyOptCond)
        Dim handleString As String = AddSelectDatum()
        If Not String.IsNullOrEmpty(handleString) Then
            poc.DestinationHandle = handleString

            Acad.Common.DwgTools.RefreshPolyOptLabel(poc.PolyOpt, True)
        End If
    End Sub
    ''' <summary>
    ''' Hides the hosting window while the user works in the drawing and makes sure the datum block
    ''' definition and the option datum layer exist, creating either when its lookup returns a null
    ''' id. It returns the handle string that UserInput.AddOrSelectBlock yields. Any exception ends
    ''' in an empty string, which both callers read as no selection.
    ''' </summary>
    Private Function AddSelectDatum() As String
        Try
            Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
            Dim ed As Editor = doc.Editor
            Using ed.StartUserInteraction(Window.GetWindow(Me))
                Dim datumBlockId As ObjectId = DwgTools.GetBlockId(GarbeRenDefaults.DatumBlockName)
                If datumBlockId.IsNull Then datumBlockId = DwgTools.CreateBlockId(GarbeRenDefaults.DatumBlockName)
                Dim datumLayerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionDatumLayerName)
                If datumLayerId.IsNull Then
                    datumLayerId = DwgTools.CreateLayer(GarbeRenDefaults.OptionDatumLayerName, GarbeRenDefaults.OptionDatumLayerColor.ColorIndex, "", False)
                End If
                Return UserInput.AddOrSelectBlock(datumBlockId, datumLayerId)
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Each read of this property builds a new RelayCommand, and the same pattern holds for every
    ''' command property below.
    ''' </summary>
    Public ReadOnly Property RuleBuilderCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property
    Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub RuleBuilderCommand_Execute(poc As PolyOptCond)
        ' The lspec file path comes from the EditPolyOpt window that hosts this control.
        Dim lspecPath As String = TryCast(Window.GetWindow(Me), EditPolyOpt).lspecFile

        Dim rbWin As New GarbeRen.Common.Views.RuleBuilder(lspecPath)
        ' The builder starts from the condition's current rule and is given the option groups read
        ' from the GarbeRen XML.
        rbWin.Rule = New OptRule(lspecPath, poc.Rule)
        Dim optGroups As Collections.ObjectModel.ObservableCollection(Of OptGroup) = GarbeRen.Common.GarbeRenXml.GetOptGroups(GarbeRenDefaults.GetGarbeRenXML(), Nothing, Nothing, True)
        rbWin.OptGroups = optGroups

        Dim result As Boolean? = Core.Application.ShowModalWindow(rbWin)
        ' A Nothing result from the modal window counts as false here, so the rule is overwritten
        ' only when the builder returns True.
        If result Then
            poc.Rule = rbWin.Rule.GetRuleString
        End If
    End Sub

    Public ReadOnly Property SetOriginCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf SetOriginCommand_Execute, AddressOf SetOriginCommand_CanExecute)
        End Get
    End Property
    Private Function SetOriginCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub SetOriginCommand_Execute(obj As Object)
        SetOrigin(CType(obj, PolyOptCond))
    End Sub


    Public ReadOnly Property SetDestinationCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf SetDestinationCommand_Execute, AddressOf SetDestinationCommand_CanExecute)
        End Get
    End Property
    Private Function SetDestinationCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub SetDestinationCommand_Execute(obj As Object)
        SetDestination(CType(obj, PolyOptCond))
    End Sub

    Public ReadOnly Property ResetOriginCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf ResetOriginCommand_Execute, AddressOf ResetOriginCommand_CanExecute)
        End Get
    End Property
    Private Function ResetOriginCommand_CanExecute(obj As Object) As Boolean
        Try
            ' Enabled only while the bound condition has an origin handle. A DataContext that is
            ' not a PolyOptCond, or is Nothing, lands in the catch and disables the command.
            If String.IsNullOrEmpty(CType(DataContext, PolyOptCond).OriginHandle) Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    Private Sub ResetOriginCommand_Execute(poc As PolyOptCond)
        ' Clearing the handle makes ResetOriginCommand_CanExecute return False from then on, until
        ' a new origin is set.
        poc.OriginHandle = Nothing
        DwgTools.RefreshPolyOptLabel(poc.PolyOpt, True)
    End Sub

    Public ReadOnly Property ResetDestinationCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf ResetDestinationCommand_Execute, AddressOf ResetDestinationCommand_CanExecute)
        End Get
    End Property
    Private Function ResetDestinationCommand_CanExecute(obj As Object) As Boolean
        Try
            ' Same test as for the origin, applied to DestinationHandle.
            If String.IsNullOrEmpty(CType(DataContext, PolyOptCond).DestinationHandle) Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Sub ResetDestinationCommand_Execute(poc As PolyOptCond)
        poc.DestinationHandle = Nothing
        DwgTools.RefreshPolyOptLabel(poc.PolyOpt, True)
    End Sub
End Class
End Namespace
