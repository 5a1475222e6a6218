Imports System.Windows
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Models

Namespace Views
''' <summary>
''' Edits a location option: per condition its rule and the origin and destination datum blocks,
''' and the Delete flag. The caller saves LocationOpt when the window returns True.
''' </summary>
Public Class EditLocationOpt

    ''' <summary>
    ''' lspecFile is passed both to the RuleBuilder and to GetOptGroups, so it must be set before
    ''' the user opens the rule builder.
    ''' </summary>
    Public lspecFile As String

    Public Shared ReadOnly LocationOptProperty As DependencyProperty = DependencyProperty.Register(
               "LocationOpt", GetType(LocationOpt), GetType(EditLocationOpt))
    Public Property LocationOpt As LocationOpt
        Get
            Return GetValue(LocationOptProperty)
        End Get
        Set(value As LocationOpt)
            SetValue(LocationOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The clicked button's DataContext is the condition of its row; the builder starts from that
    ''' condition's rule string, and only a True result writes GetRuleString back, so cancelling
    ''' keeps the old rule.
    ''' </summary>
    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        Dim cond As LocationOptCond = CType(sender, FrameworkElement).DataContext
        Dim rb As New GarbeRen.Common.Views.RuleBuilder(lspecFile)
        rb.Rule = New OptRule(lspecFile, cond.Rule)
        rb.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        If Core.Application.ShowModalWindow(rb) Then cond.Rule = rb.Rule.GetRuleString
    End Sub

    ''' <summary>
    ''' A Nothing or empty handle means no datum was placed or picked, so the condition keeps its
    ''' old handle; otherwise the label is refreshed to show the new datum.
    ''' </summary>
    Private Sub SetOrigin_Click(sender As Object, e As RoutedEventArgs)
        Dim cond As LocationOptCond = CType(sender, FrameworkElement).DataContext
        Dim handleString As String = AddSelectDatum()
        If Not String.IsNullOrEmpty(handleString) Then
            cond.OriginHandle = handleString
            DwgTools.RefreshLocationOptLabel(LocationOpt)
        End If
    End Sub

    Private Sub SetDestination_Click(sender As Object, e As RoutedEventArgs)
        Dim cond As LocationOptCond = CType(sender, FrameworkElement).DataContext
        Dim handleString As String = AddSelectDatum()
        If Not String.IsNullOrEmpty(handleString) Then
            cond.DestinationHandle = handleString
            DwgTools.RefreshLocationOptLabel(LocationOpt)
        End If
    End Sub

    ''' <summary>
    ''' Lets the user place or pick a datum block, as PolyOptCtrl does; returns its handle or "".
    ''' </summary>
    Private Function AddSelectDatum() As String
        ' StartUserInteraction hands control from this modal window to the drawing while the user
        ' places or picks; disposing the result at the end of the Using block gives control back.
        Dim ed = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Using ed.StartUserInteraction(Me)
            ' The datum block definition and its layer are created on demand, so the first pick in
            ' a drawing that lacks them still works.
            Dim datumBlockId As ObjectId = DwgTools.GetBlockId(GarbeRenDefaults.DatumBlockName)
            If datumBlockId.IsNull Then datumBlockId = DwgTools.CreateBlockId(GarbeRenDefaults.DatumBlockName)
            Dim datumLayerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionDatumLayerName)
            If datumLayerId.IsNull Then
                datumLayerId = DwgTools.CreateLayer(GarbeRenDefaults.OptionDatumLayerName, GarbeRenDefaults.OptionDatumLayerColor.ColorIndex, "", False)
            End If
            ' Returning from inside the Using block still ends the user interaction before the
            ' handle reaches the caller.
            Return UserInput.AddOrSelectBlock(datumBlockId, datumLayerId)
        End Using
    End Function

    ''' <summary>
    ''' A new condition starts with an empty rule and no datum handles, which stay Nothing until the
    ''' user sets them.
    ''' </summary>
    Private Sub AddCondition_Click(sender As Object, e As RoutedEventArgs)
        LocationOpt.Conditions.Add(New LocationOptCond(LocationOpt, ""))
    End Sub

    ''' <summary>
    ''' Removal goes by the list box selection rather than a bound property, and nothing happens
    ''' when no condition is selected.
    ''' </summary>
    Private Sub RemoveCondition_Click(sender As Object, e As RoutedEventArgs)
        If lbConditions.SelectedItem IsNot Nothing Then LocationOpt.Conditions.Remove(lbConditions.SelectedItem)
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

End Class
End Namespace
