' Reads and writes sections of an XML data file rooted at a "GarbeRen" element: option sets, solve
' routines, and the skeleton of new files. Each routine first checks its section with ValRootElem,
' then loads the document (or takes one already loaded) and works on that section's child
' elements. Writers save the whole document back through SaveXdoc. Solve routines are stored as
' attributes and found again by their GUID attribute. CreateNewFile writes the empty sections that
' these routines look up.
Option Strict On

Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Xml.Linq
Imports GarbeRen.Common.Models

Partial Public Module GarbeRenXml

#Region " Functions "

#Region " Option Sets "

    ''' <summary>
    ''' Sets come out sorted by their Code attribute, and each set's selections are sorted by
    ''' element text. An exception, such as a set missing Code or Name or lacking an OptSels child,
    ''' ends the loop quietly, and the sets built so far are returned.
    ''' </summary>
    Public Function GetOptSets(ByVal path As String) As ObservableCollection(Of OptSet)
        Dim opts As New ObservableCollection(Of OptSet)
        Try
            If Not ValRootElem(path, "OptSets", False) Then Return opts
            Dim xdoc As XDocument = XDocument.Load(path)
            For Each xElem As XElement In xdoc.Root.Element("OptSets").Elements("OptSet").OrderBy(Function(xe) xe.Attribute("Code").Value)
                Dim newSet As New OptSet(xElem.Attribute("Code").Value, xElem.Attribute("Name").Value)
                Dim xatt_desc As XAttribute = xElem.Attribute("Description")
                If xatt_desc IsNot Nothing Then newSet.Description = xatt_desc.Value
                Dim selList As New ObservableCollection(Of OptSel)
                ' Each child's text is a code. A placeholder OptSel with that code and an empty
                ' second value is the lookup key that GetOptSel resolves against the same
                ' document. Codes that resolve to Nothing are dropped from the set.
                For Each xOptSel As XElement In xElem.Element("OptSels").Elements.OrderBy(Function(xs) xs.Value)
                    'grab copy of opt by code and add to option set.
                    Dim sel As OptSel = GetOptSel(xdoc, New OptSel(xOptSel.Value, ""), True)
                    If sel IsNot Nothing Then selList.Add(sel)
                Next
                newSet.OptSels = selList
                opts.Add(newSet)
            Next
            Return opts
        Catch ex As Exception
            Return opts
        End Try
    End Function

    ''' <summary>
    ''' Same logic as the path overload, for a document the caller has already loaded, so the file
    ''' is not read a second time.
    ''' </summary>
    Public Function GetOptSets(ByVal xdoc As XDocument) As ObservableCollection(Of OptSet)
        Dim opts As New ObservableCollection(Of OptSet)
        Try
            If Not ValRootElem(xdoc, "OptSets") Then Return opts
            For Each xElem As XElement In xdoc.Root.Element("OptSets").Elements("OptSet").OrderBy(Function(xe) xe.Attribute("Code").Value)
                Dim newSet As New OptSet(xElem.Attribute("Code").Value, xElem.Attribute("Name").Value)
                Dim xatt_desc As XAttribute = xElem.Attribute("Description")
                If xatt_desc IsNot Nothing Then newSet.Description = xatt_desc.Value
                Dim selList As New ObservableCollection(Of OptSel)
                For Each xOptSel As XElement In xElem.Element("OptSels").Elements.OrderBy(Function(xs) xs.Value)
                    'grab copy of opt by code and add to option set.
                    Dim sel As OptSel = GetOptSel(xdoc, New OptSel(xOptSel.Value, ""), True)
                    If sel IsNot Nothing Then selList.Add(sel)
                Next
                newSet.OptSels = selList
                opts.Add(newSet)
            Next
            Return opts
        Catch ex As Exception
            Return opts
        End Try
    End Function

#End Region

#Region " Solve Routines "

    ''' <summary>
    ''' The GUID is written as given. Because EditSolveRoutine and DeleteSolveRoutine act only on
    ''' the first element whose GUID matches, adding a routine whose GUID already exists leaves the
    ''' later copy unreachable by them.
    ''' </summary>
    Public Sub AddSolveRoutine(ByVal path As String, ByVal sr As AcadSolveRoutine)
        Try
            If Not ValRootElem(path, "SolveRoutines", True) Then Exit Sub
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim newsr As XElement = New XElement("SolveRoutine")
            ' Trigger and Action are stored as their integer enum values, for example a trigger of
            ' value 2 becomes "2". GetSolveRoutines casts them back, so renumbering either enum
            ' changes the meaning of saved files.
            newsr.Add(New XAttribute("Trigger", CInt(sr.Trigger)))
            newsr.Add(New XAttribute("Action", CInt(sr.Action)))
            newsr.Add(New XAttribute("ActionString", sr.ActionString))
            newsr.Add(New XAttribute("ExecutePostMirror", sr.ExecutePostMirror))
            newsr.Add(New XAttribute("Rule", sr.Rule))
            newsr.Add(New XAttribute("IsEnabled", sr.IsEnabled))
            newsr.Add(New XAttribute("GUID", sr.GUID))
            xdoc.Root.Element("SolveRoutines").Add(newsr)
            SaveXdoc(xdoc, path, True)
        Catch ex As Exception
            ' Adding, editing and deleting all report failures to the user.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Any missing attribute other than ExecutePostMirror, or any unparsable value, aborts the
    ''' whole load with a message.
    ''' </summary>
    Public Function GetSolveRoutines(ByVal path As String) As List(Of AcadSolveRoutine)
        Dim solveroutines As New List(Of AcadSolveRoutine)
        Try
            If Not ValRootElem(path, "SolveRoutines", False) Then Return solveroutines
            Dim xdoc As XDocument = XDocument.Load(path)
            Dim xElems As IEnumerable(Of XElement) = xdoc.Root.Element("SolveRoutines").Elements()
            If xElems.Count < 1 Then Return solveroutines
            For Each xelem As XElement In xElems
                ' ExecutePostMirror is passed as False here and replaced below only when the
                ' attribute exists, so files written before that attribute existed read as False.
                Dim asr As New AcadSolveRoutine(CType(CInt(xelem.Attribute("Trigger").Value), AcadSolveRoutine.SolveRoutineTrigger),
                                               CType(CInt(xelem.Attribute("Action").Value), AcadSolveRoutine.SolveRoutineAction),
                                               xelem.Attribute("ActionString").Value, False,
                                               xelem.Attribute("Rule").Value, CBool(xelem.Attribute("IsEnabled").Value),
                                               xelem.Attribute("GUID").Value)
                If xelem.Attribute("ExecutePostMirror") IsNot Nothing Then asr.ExecutePostMirror = CBool(xelem.Attribute("ExecutePostMirror").Value)
                solveroutines.Add(asr)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
            ' A fresh empty list is returned, discarding routines parsed before the failure,
            ' unlike GetOptSets which keeps partial results.
            Return New List(Of AcadSolveRoutine)
        End Try
        Return solveroutines
    End Function

    ''' <summary>
    ''' Edits the Solve Routine.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="sr"></param>
    ''' <param name="id">GUID associated with Solve Routine</param>
    Public Sub EditSolveRoutine(ByVal path As String, ByVal sr As AcadSolveRoutine, ByVal id As String)
        ' Every field of sr except its GUID overwrites the matched element, so the stored GUID
        ' stays id even when sr.GUID differs.
        Try
            If Not ValRootElem(path, "SolveRoutines", False) Then Exit Sub
            Dim xdoc As XDocument = XDocument.Load(path)
            ' Any routine element without a GUID attribute throws here, and the edit is
            ' abandoned with a message. If several routines share the GUID, only the first in
            ' document order is edited.
            Dim xElems = From xe In xdoc.Root.Element("SolveRoutines").Elements() Where xe.Attribute("GUID").Value = id
            ' When no routine matches, nothing is saved and no message is shown.
            If xElems.Count < 1 Then Exit Sub
            Dim xElem As XElement = xElems(0)
            ' Written as integer text, the same form AddSolveRoutine produces, so GetSolveRoutines
            ' can parse either.
            xElem.Attribute("Trigger").SetValue(CStr(CInt(sr.Trigger)))
            xElem.Attribute("Action").SetValue(CStr(CInt(sr.Action)))
            xElem.Attribute("ActionString").SetValue(sr.ActionString)
            ' Files that lack ExecutePostMirror get the attribute added here. Trigger, Action,
            ' ActionString, Rule and IsEnabled must already exist. Otherwise the exception is
            ' shown and nothing is saved.
            If xElem.Attribute("ExecutePostMirror") Is Nothing Then xElem.Add(New XAttribute("ExecutePostMirror", sr.ExecutePostMirror)) Else xElem.Attribute("ExecutePostMirror").SetValue(sr.ExecutePostMirror)
            xElem.Attribute("Rule").SetValue(sr.Rule)
            ' SetValue stores a Boolean as "true" or "false", which CBool reads back in
            ' GetSolveRoutines.
            xElem.Attribute("IsEnabled").SetValue(sr.IsEnabled)
            SaveXdoc(xdoc, path, True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only sr.GUID is used for the match; the other fields of sr are ignored.
    ''' </summary>
    Public Sub DeleteSolveRoutine(ByVal path As String, ByVal sr As AcadSolveRoutine)
        Try
            If Not ValRootElem(path, "SolveRoutines", False) Then Exit Sub
            Dim xdoc As XDocument = XDocument.Load(path)
            ' Any element without a GUID throws and the delete is skipped with a message. With
            ' duplicate GUIDs only the first match is removed.
            Dim xElems = From xelem In xdoc.Root.Element("SolveRoutines").Elements() Where xelem.Attribute("GUID").Value = sr.GUID
            ' With no match the file is left unsaved and untouched.
            If xElems.Count < 1 Then Exit Sub
            xElems(0).Remove()
            SaveXdoc(xdoc, path, True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Creates new file if none exists. (Always creates root element.)
    ''' </summary>
    ''' <param name="path"></param>
    Public Sub CreateNewFileIfDontExist(ByVal path As String)
        ' An existing file is kept as it is, even if it lacks sections; only a missing file gets
        ' the default skeleton.
        If File.Exists(path) = False Then CreateNewFile(path)
    End Sub

    ''' <summary>
    ''' Overrwites data file.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    Public Function CreateNewFile(ByVal path As String) As Boolean
        ' Stays False unless the save completes without throwing.
        Dim success As Boolean
        Try
            'default settings:
            Dim xdoc As New XDocument(
                New XDeclaration("1.0", Nothing, Nothing),
                New XElement("GarbeRen")
                )

            ' The names and the default values are parallel arrays. Index 0 yields
            ' Name="IsRotatedPlan" Value="False". The loop bound of 2 is fixed to three entries,
            ' so a new setting needs both arrays and the bound changed together.
            Dim sets = {"IsRotatedPlan", "CenterLabelMaxObjectExtents", "GroupLabelsMaxObjectDistance"}
            Dim defaults = {"False", CStr(GarbeRenDefaults.CenterLabelMaxObjectExtents), CStr(GarbeRenDefaults.GroupLabelsMaxObjectDistance)}
            Dim xelems As New XElement("Settings")
            For a As Integer = 0 To 2
                Dim xselem As New XElement("Setting")
                xselem.Add(New XAttribute("Name", sets(a)))
                xselem.Add(New XAttribute("Value", defaults(a)))
                xelems.Add(xselem)
            Next
            xdoc.Root.Add(xelems)
            ' Empty sections are created so that the routines reading and writing them find their
            ' section in a new file.
            xdoc.Root.Add(New XElement("SolveRoutines"))
            xdoc.Root.Add(New XElement("OptGroups"))
            xdoc.Root.Add(New XElement("OptSets"))
            xdoc.Root.Add(New XElement("UserSelections"))
            SaveXdoc(xdoc, path, False)
            success = True
        Catch ex As Exception
            ' The error is shown in a WPF message box, and False tells the caller that nothing was
            ' written.
            MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
            success = False
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Creates a new option link file.
    ''' </summary>
    ''' <param name="path"></param>
    Public Function CreateNewOptionLinkFile(ByVal path As String) As OptionLink
        ' The OptionLink is built before the save and is returned even when saving fails. In that
        ' case only the message signals the failure.
        Dim new_optionlink As New OptionLink(path, "")
        Try
            'default settings:
            Dim xdoc As New XDocument(
                New XDeclaration("1.0", Nothing, Nothing),
                New XElement("GarbeRen")
                )
            ' An option link file holds only the OptGroups section, with no Settings,
            ' SolveRoutines, OptSets or UserSelections.
            xdoc.Root.Add(New XElement("OptGroups"))
            SaveXdoc(xdoc, path, False)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return new_optionlink
    End Function

#End Region

End Module
