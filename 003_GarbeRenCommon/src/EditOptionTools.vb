Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models

''' <summary>
''' The option editing steps of the option palettes: each shows its dialog and writes the result to
''' the spec (or option link) file through GarbeRenXml.
''' </summary>
Public Module EditOptionTools

#Region "OptGroup"
    ''' <summary>
    ''' Returns the edited group, or og itself when the dialog is cancelled.
    ''' </summary>
    Public Function EditOptGroup(og As OptGroup, lspecFile As String) As OptGroup
        Dim tog As OptGroup = CopyOf(og)
        If Not ShowOptGroupDialog(og, tog, lspecFile) Then Return og
        GarbeRenXml.EditOptGroup(lspecFile, og, tog)
        Return tog
    End Function

    Public Sub AddOptGroup(lspecFile As String)
        Dim tog As New OptGroup
        If ShowOptGroupDialog(New OptGroup, tog, lspecFile) Then GarbeRenXml.AddOptGroup(lspecFile, tog)
    End Sub

    ''' <summary>
    ''' Adds a new group with og's settings under a new name and code (the options are not copied,
    ''' since option codes must stay unique). Returns Nothing when cancelled.
    ''' </summary>
    Public Function CopyOptGroup(og As OptGroup, lspecFile As String) As OptGroup
        Dim tog As OptGroup = CopyOf(og)
        tog.Name = og.Name & " Copy"
        tog.Code = ""
        tog.RequireSel = False
        tog.DefaultSel = Nothing
        If Not ShowOptGroupDialog(New OptGroup, tog, lspecFile) Then Return Nothing
        GarbeRenXml.AddOptGroup(lspecFile, tog)
        Return tog
    End Function

    Public Function DelOptGroup(og As OptGroup, lspecFile As String) As Boolean
        If MessageBox.Show("Delete option group '" & og.Name & "' and its options?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return False
        Return GarbeRenXml.DelOptGroup(lspecFile, og)
    End Function

    Private Function CopyOf(og As OptGroup) As OptGroup
        Dim tog As New OptGroup(og.Sort, og.Name, og.Rule, og.MultiSel, og.RequireSel, og.DefaultSel)
        tog.Code = og.Code
        tog.OptSels = og.OptSels
        Return tog
    End Function

    Private Function ShowOptGroupDialog(og As OptGroup, tog As OptGroup, lspecFile As String) As Boolean
        Dim win As New Views.EditOptGroup
        win.lspecFile = lspecFile
        win.OriginalOptGroup = og
        win.tmpOptGroup = tog
        Return win.ShowDialog() = True
    End Function
#End Region

#Region "OptSel"
    ''' <summary>
    ''' Returns the edited option, or os itself when the dialog is cancelled. Choosing another group
    ''' moves the option there.
    ''' </summary>
    Public Function EditOptSel(os As OptSel, lspecFile As String) As OptSel
        Dim tos As OptSel = CopyOf(os)
        If Not ShowOptSelDialog(os, tos, lspecFile) Then Return os
        GarbeRenXml.EditOptSel(lspecFile, os, tos)
        Return tos
    End Function

    ''' <summary>
    ''' og (may be Nothing) is the group offered first.
    ''' </summary>
    Public Sub AddOptSel(og As OptGroup, lspecFile As String)
        Dim tos As New OptSel("", "", "", "", False, og)
        If ShowOptSelDialog(New OptSel, tos, lspecFile) Then GarbeRenXml.AddOptSel(lspecFile, tos)
    End Sub

    ''' <summary>
    ''' Adds a new option with os's values under a new code. Returns Nothing when cancelled.
    ''' </summary>
    Public Function CopyOptSel(os As OptSel, lspecFile As String) As OptSel
        Dim tos As OptSel = CopyOf(os)
        tos.Code = ""
        tos.IsDefault = False
        If Not ShowOptSelDialog(New OptSel, tos, lspecFile) Then Return Nothing
        GarbeRenXml.AddOptSel(lspecFile, tos)
        Return tos
    End Function

    Public Function DelOptSel(os As OptSel, lspecFile As String) As Boolean
        If MessageBox.Show("Delete option '" & os.Code & "'?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return False
        Return GarbeRenXml.DelOptSel(lspecFile, os)
    End Function

    Private Function CopyOf(os As OptSel) As OptSel
        Dim tos As New OptSel(os.Code, os.Name, os.Rule, os.Abbr, os.IsDefault, os.OptGroup)
        tos.IncludeAllOptSets = os.IncludeAllOptSets
        Return tos
    End Function

    Private Function ShowOptSelDialog(os As OptSel, tos As OptSel, lspecFile As String) As Boolean
        Dim win As New Views.EditOptSel
        win.lspecFile = lspecFile
        ' Only the file's own groups are offered: options cannot be moved into a linked file.
        win.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, False)
        If tos.OptGroup IsNot Nothing Then tos.OptGroup = win.OptGroups.FirstOrDefault(Function(og) og.Name = tos.OptGroup.Name)
        win.OriginalOptSel = os
        win.tmpOptSel = tos
        Return win.ShowDialog() = True
    End Function
#End Region

#Region "Import"
    ''' <summary>
    ''' Adds the groups and options of another spec file that lspecFile lacks: groups matched by
    ''' name against OptGroups, options by code.
    ''' </summary>
    Public Sub ImportOpt(OptGroups As List(Of OptGroup), lspecFile As String)
        Dim srcFile As String = AskSpecFile("Import Options")
        If srcFile Is Nothing Then Exit Sub
        For Each og As OptGroup In GarbeRenXml.GetOptGroups(srcFile, Nothing, Nothing, False)
            If Not OptGroups.Any(Function(g) g.Name = og.Name) Then GarbeRenXml.AddOptGroup(lspecFile, og)
            For Each os As OptSel In og.OptSels
                If GarbeRenXml.GetOptSel(lspecFile, os, False) Is Nothing Then GarbeRenXml.AddOptSel(lspecFile, os)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds the option sets of another spec file whose codes lspecFile lacks.
    ''' </summary>
    Public Sub ImportOptSet(lspecFile As String)
        Dim srcFile As String = AskSpecFile("Import Option Sets")
        If srcFile Is Nothing Then Exit Sub
        Dim newSets As List(Of OptSet) = GarbeRenXml.GetOptSets(srcFile).Where(Function(ost) GarbeRenXml.GetOptSet(lspecFile, ost, False) Is Nothing).ToList
        If newSets.Count > 0 Then GarbeRenXml.AddOptSets(lspecFile, newSets)
    End Sub

    Private Function AskSpecFile(title As String) As String
        Dim ofd As New Microsoft.Win32.OpenFileDialog With {.Title = title, .Filter = "GarbeRen files (*.xml)|*.xml"}
        If ofd.ShowDialog() = True Then Return ofd.FileName
        Return Nothing
    End Function
#End Region

End Module
