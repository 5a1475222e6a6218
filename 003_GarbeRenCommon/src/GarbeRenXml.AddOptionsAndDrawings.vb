' Reads and writes option data in XML files through LINQ to XML, covering per-user export view
' choices, option sets, option groups with their selections, and drawings with the option
' selections and sets attached to each. Every method reloads the file from the path, edits or
' reads the in-memory document, and for writes saves it back with SaveXdoc, so nothing is cached
' between calls. Each method first calls ValRootElem with the section name it needs and stops if
' that returns False. The option and user methods also call CreateNewFileIfDontExist first, but
' the drawing methods do not. Failures are swallowed and turned into False, Nothing or an empty
' list.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml.Linq
Imports GarbeRen.Common.Models

Partial Public Module GarbeRenXml
#Region "Special"
    ''' <summary>
    ''' Replaces the current Windows user's stored export view list with the given one, so saving
    ''' ["A","B"] leaves two ExportView elements with those values, and GetUserOptSetExportViewSels
    ''' then returns ["A","B"] in that order.
    ''' </summary>
    Public Sub SaveUserOptSetExportViewSels(path As String, ExportViews As List(Of String))
        Try
            Dim userName As String = Environment.UserName
            CreateNewFileIfDontExist(path)
            If ValRootElem(path, "UserSelections", True) = False Then Exit Sub
            Dim xDoc As XDocument = XDocument.Load(path)
            Dim xUsersElem As XElement = xDoc.Root.Element("UserSelections")
            ' A User element without a Name attribute makes this lookup throw, and the empty Catch
            ' then leaves the file unsaved.
            Dim xUserList As IEnumerable(Of XElement) = xUsersElem.Elements("User").Where(Function(x) x.Attribute("Name").Value = userName)
            '#Get user xElement
            Dim xUser As XElement = Nothing
            ' Only the first User with a matching name is used; if none exists, one is created
            ' with the Name attribute and appended.
            If xUserList.Count > 0 Then xUser = xUserList(0) Else xUser = New XElement("User") : xUser.Add(New XAttribute("Name", userName)) : xUsersElem.Add(xUser)
            Dim xExports As XElement = xUser.Element("OptSetExportViewSels")
            If xExports Is Nothing Then xExports = New XElement("OptSetExportViewSels") : xUser.Add(xExports)
            ' Clearing the container first makes the save a full replace rather than an append; an
            ' empty list leaves an empty OptSetExportViewSels element.
            xExports.RemoveAll()
            For Each ev As String In ExportViews
                xExports.Add(New XElement("ExportView", ev))
            Next
            ' Unlike the other writers in this module, this call passes False as the third
            ' argument.
            SaveXdoc(xDoc, path, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Assigning the result up front means every exit, including a failed check or a caught
    ''' exception, returns an empty list rather than Nothing.
    ''' </summary>
    Public Function GetUserOptSetExportViewSels(path As String) As List(Of String)
        GetUserOptSetExportViewSels = New List(Of String)
        Try
            Dim userName As String = Environment.UserName
            If ValRootElem(path, "UserSelections", False) = False Then Exit Function
            Dim xDoc As XDocument = XDocument.Load(path)
            Dim xUsersElem As XElement = xDoc.Root.Element("UserSelections")
            Dim xUserList As IEnumerable(Of XElement) = xUsersElem.Elements("User").Where(Function(x) x.Attribute("Name").Value = userName)
            If xUserList.Count > 0 Then
                Dim xUser As XElement = xUserList(0)
                Dim xExports As XElement = xUser.Element("OptSetExportViewSels")
                If xExports IsNot Nothing Then
                    ' All child elements are read, not only ExportView ones, in document order,
                    ' which matches the order the save method wrote.
                    For Each xExportView As XElement In xExports.Elements
                        GetUserOptSetExportViewSels.Add(xExportView.Value)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Function


#End Region
#Region "OptSet"
    ''' <summary>
    ''' Appends a new OptSet element without checking for an existing Code, so calling it twice with
    ''' the same set gives two entries. Only the Code of each selection is stored.
    ''' </summary>
    Public Function AddOptSet(path As String, ost As OptSet) As Boolean
        Try
            CreateNewFileIfDontExist(path)
            If ValRootElem(path, "OptSets", True) = False Then Return False
            Dim xDoc As XDocument = XDocument.Load(path)

            Dim xOs As New XElement("OptSet")
            xOs.Add(New XAttribute("Code", ost.Code))
            xOs.Add(New XAttribute("Name", ost.Name))
            ' XAttribute throws on a Nothing value, so a set with no Description ends in the Catch
            ' and returns False without saving.
            xOs.Add(New XAttribute("Description", ost.Description))
            Dim xSels As New XElement("OptSels")
            For Each sel In ost.OptSels
                xSels.Add(New XElement("OptSel", sel.Code))
            Next
            xOs.Add(xSels)

            xDoc.Root.Element("OptSets").Add(xOs)
            SaveXdoc(xDoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds every set into the loaded document and saves once after the loop, so an exception on
    ''' any set means none are written; an empty list still saves and returns True.
    ''' </summary>
    Public Function AddOptSets(path As String, ostList As List(Of OptSet)) As Boolean
        Try
            CreateNewFileIfDontExist(path)
            If ValRootElem(path, "OptSets", True) = False Then Return False
            Dim xDoc As XDocument = XDocument.Load(path)
            For Each ost As OptSet In ostList
                Dim xOs As New XElement("OptSet")
                xOs.Add(New XAttribute("Code", ost.Code))
                xOs.Add(New XAttribute("Name", ost.Name))
                xOs.Add(New XAttribute("Description", ost.Description))
                Dim xSels As New XElement("OptSels")
                For Each sel In ost.OptSels
                    xSels.Add(New XElement("OptSel", sel.Code))
                Next
                xOs.Add(xSels)
                xDoc.Root.Element("OptSets").Add(xOs)
            Next


            SaveXdoc(xDoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region
#Region "OptGroup"
    ''' <summary>
    ''' Appends a new group without checking for duplicates. The empty OptSels child is the
    ''' container AddOptSel later finds and fills.
    ''' </summary>
    Public Function AddOptGroup(path As String, og As OptGroup) As Boolean
        Try
            CreateNewFileIfDontExist(path)
            If ValRootElem(path, "OptGroups", True) = False Then Return False
            Dim xDoc As XDocument = XDocument.Load(path)
            Dim xOg As New XElement("OptGroup")
            xOg.Add(New XAttribute("Sort", og.Sort))
            xOg.Add(New XAttribute("Name", og.Name))
            xOg.Add(New XAttribute("Code", og.Code))
            xOg.Add(New XAttribute("Rule", og.Rule))
            xOg.Add(New XAttribute("MultiSel", og.MultiSel))
            ' RequireSel is written as False whatever the group holds; Boolean attributes are
            ' stored in XML form as "true" or "false".
            xOg.Add(New XAttribute("RequireSel", False))
            xOg.Add(New XElement("OptSels"))
            xDoc.Root.Element("OptGroups").Add(xOg)
            SaveXdoc(xDoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function AddOptSel(path As String, os As OptSel) As Boolean
        Try
            CreateNewFileIfDontExist(path)
            If ValRootElem(path, "OptGroups", True) = False Then Return False
            Dim xDoc As XDocument = XDocument.Load(path)
            ' The group is matched by the Name of the selection's OptGroup among all children of
            ' OptGroups, so a missing OptGroup or a child without a Name attribute throws and the
            ' method returns False.
            Dim xOgList As IEnumerable(Of XElement) = xDoc.Root.Element("OptGroups").Elements.Where(Function(x) x.Attribute("Name").Value = os.OptGroup.Name)
            If xOgList.Count < 1 Then Return False
            Dim xSel As New XElement("OptSel")
            xSel.Add(New XAttribute("Code", os.Code))
            xSel.Add(New XAttribute("Name", os.Name))
            xSel.Add(New XAttribute("Rule", os.Rule))
            xSel.Add(New XAttribute("Abbr", os.Abbr))
            xSel.Add(New XAttribute("IncludeAllOptSets", os.IncludeAllOptSets))
            xSel.Add(New XAttribute("IsDefault", False))
            ' Only the first group with that name receives the selection; a group with no OptSels
            ' child makes Element return Nothing and this line throws, giving False.
            xOgList(0).Element("OptSels").Add(xSel)
            SaveXdoc(xDoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region
#Region "Drawings"
    ''' <summary>
    ''' Registers a drawing under its path, with DisplayName starting as the same path. Existing
    ''' entries are not checked, and the lookups below use the first match. A failed check exits
    ''' with the Boolean default False.
    ''' </summary>
    Public Function AddDwg(path As String, dwgPath As String) As Boolean
        Try
            If ValRootElem(path, "Drawings", True) = False Then Exit Function
            Dim xDoc As XDocument = XDocument.Load(path)

            Dim xDwg As New XElement("Drawing")
            xDwg.Add(New XAttribute("Path", dwgPath))
            xDwg.Add(New XAttribute("DisplayName", dwgPath))
            ' Both containers are created empty so that GetDwgOptSels and GetDwgOptSets find them
            ' on a new drawing.
            xDwg.Add(New XElement("OptSels"))
            xDwg.Add(New XElement("OptSets"))

            xDoc.Root.Element("Drawings").Add(xDwg)
            SaveXdoc(xDoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the check fails, the drawing is not found or anything throws; otherwise
    ''' it returns the set it wrote.
    ''' </summary>
    Public Function AddDwgOptSet(path As String, dwgPath As String, OptSels As List(Of OptSel)) As OptSet
        Try
            If ValRootElem(path, "Drawings", True) = False Then Exit Function
            Dim xDoc As XDocument = XDocument.Load(path)
            ' The drawing is matched by the Path attribute AddDwg writes, and only the first match
            ' is used.
            Dim xDwgList As List(Of XElement) = xDoc.Root.Element("Drawings").Elements("Drawing").Where(Function(xDwgXelem) xDwgXelem.Attribute("Path").Value = dwgPath).ToList()
            If xDwgList.Count < 1 Then Exit Function
            Dim xDwg As XElement = xDwgList(0)
            ' The drawing's OptSets container is reused if present and created if not, so drawings
            ' added before it existed can still take sets.
            Dim xElems As List(Of XElement) = xDwg.Elements.Where(Function(xDwgXelem) xDwgXelem.Name = "OptSets").ToList()
            Dim xOsts As XElement = Nothing

            If xElems.Count > 0 Then xOsts = xElems(0) Else xOsts = New XElement("OptSets") : xDwg.Add(xOsts)

            ' A fresh GUID string is used as the Code, so each call adds a distinct set even when
            ' its selections match an earlier one. Only the Code and selection codes are stored,
            ' not the Name or Description that AddOptSet writes.
            Dim optSetCode As String = Guid.NewGuid.ToString()
            Dim xOptSet As New XElement("OptSet")
            xOptSet.Add(New XAttribute("Code", optSetCode))
            Dim xOptSels As New XElement("OptSels")
            For Each sel In OptSels
                Dim xOptSel As New XElement("OptSel")
                xOptSel.Value = sel.Code
                xOptSels.Add(xOptSel)
            Next
            xOptSet.Add(xOptSels)
            xOsts.Add(xOptSet)
            SaveXdoc(xDoc, path, True)

            ' The returned set is built from the arguments rather than reread from the file; its
            ' collection is new but holds the same OptSel objects that were passed in.
            Dim ost As New OptSet()
            ost.Code = optSetCode
            ost.OptSels = New ObservableCollection(Of OptSel)

            For Each os In OptSels
                ost.OptSels.Add(os)
            Next
            Return ost
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reports whether any Drawing element has the given Path; a failed check exits with False.
    ''' </summary>
    Public Function GetDwg(path As String, dwgPath As String) As Boolean
        Try
            If ValRootElem(path, "Drawings", False) = False Then Exit Function
            Dim xDoc As XDocument = XDocument.Load(path)
            Dim xDwgList As IEnumerable(Of XElement) = xDoc.Root.Element("Drawings").Elements("Drawing").Where(Function(xDwgXelem) xDwgXelem.Attribute("Path").Value = dwgPath)
            If xDwgList.Count > 0 Then Return True Else Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing when the check fails or the drawing is absent, but an empty collection when
    ''' the drawing exists with no sets.
    ''' </summary>
    Public Function GetDwgOptSets(path As String, dwgPath As String) As ObservableCollection(Of OptSet)
        Try
            If ValRootElem(path, "Drawings", False) = False Then Exit Function
            Dim xDoc As XDocument = XDocument.Load(path)
            Dim xDwgList As IEnumerable(Of XElement) = xDoc.Root.Element("Drawings").Elements("Drawing").Where(Function(xDwgXelem) xDwgXelem.Attribute("Path").Value = dwgPath)
            If xDwgList.Count > 0 Then
                Dim dwgOptSets As New ObservableCollection(Of OptSet)
                ' A drawing without an OptSets child makes Element return Nothing, and the
                ' resulting exception is caught and returns Nothing.
                For Each xOptSet As XElement In xDwgList(0).Element("OptSets").Elements
                    Dim os As New OptSet()
                    os.Code = xOptSet.Attribute("Code").Value
                    os.OptSels = New ObservableCollection(Of OptSel)
                    For Each xOptSel As XElement In xOptSet.Element("OptSels").Elements
                        ' Only the selection code is stored per drawing, so each OptSel is rebuilt
                        ' from that code with an empty string as its second argument.
                        os.OptSels.Add(New OptSel(xOptSel.Value, ""))
                    Next
                    dwgOptSets.Add(os)
                Next
                Return dwgOptSets
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function GetDwgOptSels(path As String, dwgPath As String) As ObservableCollection(Of OptSel)
        Try
            If ValRootElem(path, "Drawings", False) = False Then Exit Function
            Dim xDoc As XDocument = XDocument.Load(path)
            Dim xDwgList As IEnumerable(Of XElement) = xDoc.Root.Element("Drawings").Elements("Drawing").Where(Function(xDwgXelem) xDwgXelem.Attribute("Path").Value = dwgPath)
            If xDwgList.Count > 0 Then
                Dim dwgOptSels As New ObservableCollection(Of OptSel)
                Dim xDwg As XElement = xDwgList(0)
                ' The inner Try turns a drawing that lacks an OptSels child into a Nothing result
                ' instead of a crash.
                Try
                    Dim xOptSels As XElement = xDwg.Element("OptSels")
                    For Each xOptSel As XElement In xOptSels.Elements
                        dwgOptSels.Add(New OptSel(xOptSel.Value, ""))
                    Next
                    Return (dwgOptSels)
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces the drawing's selection list with the given one. When the drawing is missing or
    ''' anything throws, Return Nothing in a Boolean function yields False.
    ''' </summary>
    Public Function SaveDwgOptSels(path As String, dwgPath As String, OptSels As List(Of OptSel)) As Boolean
        Try
            If ValRootElem(path, "Drawings", False) = False Then Exit Function
            Dim xDoc As XDocument = XDocument.Load(path)
            Dim xDwgList As IEnumerable(Of XElement) = xDoc.Root.Element("Drawings").Elements("Drawing").Where(Function(xDwgXelem) xDwgXelem.Attribute("Path").Value = dwgPath)

            If xDwgList.Count > 0 Then
                Dim xDwg As XElement = xDwgList(0)
                Dim xDwoptSels As XElement
                Try
                    xDwoptSels = xDwg.Element("OptSels")
                    ' If OptSels is missing, Element returns Nothing and this call throws, so the
                    ' Catch below adds a new container; otherwise all existing OptSel elements are
                    ' removed before the new ones are added.
                    xDwoptSels.Descendants.Remove()
                Catch ex As Exception
                    xDwoptSels = New XElement("OptSels")
                    xDwg.Add(xDwoptSels)
                End Try
                For Each sel In OptSels
                    xDwoptSels.Add(New XElement("OptSel", sel.Code))
                Next
                SaveXdoc(xDoc, path, True)
                Return True
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces all of the drawing's sets with the given ones. Each set's existing Code is written
    ''' back, so codes created by AddDwgOptSet survive a read with GetDwgOptSets followed by this
    ''' save.
    ''' </summary>
    Public Function SaveDwgOptSets(path As String, dwgPath As String, OptSets As List(Of OptSet)) As Boolean
        Try
            If ValRootElem(path, "Drawings", False) = False Then Exit Function
            Dim xDoc As XDocument = XDocument.Load(path)
            Dim xDwgList As IEnumerable(Of XElement) = xDoc.Root.Element("Drawings").Elements("Drawing").Where(Function(xDwgXelem) xDwgXelem.Attribute("Path").Value = dwgPath)

            If xDwgList.Count > 0 Then
                Dim xDwg As XElement = xDwgList(0)
                Dim xDwoptSets As XElement
                Try
                    xDwoptSets = xDwg.Element("OptSets")
                    ' As in SaveDwgOptSels, a missing container throws here and is recreated in
                    ' the Catch, and removing descendants also clears the nested OptSels and
                    ' OptSel elements.
                    xDwoptSets.Descendants.Remove()
                Catch ex As Exception
                    xDwoptSets = New XElement("OptSets")
                    xDwg.Add(xDwoptSets)
                End Try
                For Each ost In OptSets
                    Dim xOptSet As New XElement("OptSet")
                    xOptSet.Add(New XAttribute("Code", ost.Code))

                    Dim xOptSels As New XElement("OptSels")
                    For Each sel In ost.OptSels
                        Dim xOptSel As New XElement("OptSel")
                        xOptSel.Value = sel.Code
                        xOptSels.Add(xOptSel)
                    Next
                    xOptSet.Add(xOptSels)

                    xDwoptSets.Add(xOptSet)
                Next

                SaveXdoc(xDoc, path, True)
                Return True
            Else
                ' Returning Nothing from this Boolean function gives False, the same result as a
                ' caught exception.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
End Module
