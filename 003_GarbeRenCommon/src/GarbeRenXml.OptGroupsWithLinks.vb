' Reads option groups (OptGroups) and their selectable options (OptSels) from option XML and
' merges in groups and options from linked option files. GetOptGroups builds the grouped view: it
' keeps per-group defaults, marks options found in a caller's selection list, and folds linked
' groups into local ones by code, prefixing a link's Rule with " OR ". GetOptSels flattens the
' main file and each linked file into one list of options sorted by code, and
' GetDefaultOptSetOptSels narrows that to options flagged IncludeAllOptSets. All three rely on
' ValRootElem to check the root, GetOptionLinks to find linked files and SortOrder to order
' groups, and each catches its own exceptions instead of throwing.
Imports System.Collections.ObjectModel
Imports System.Data.SQLite
Imports System.IO
Imports GarbeRen.Common.Models
Imports System.Windows

Partial Public Module GarbeRenXml

#Region "Options - OptGroups and OptSels"

    ''' <summary>
    ''' SelList marks options as selected, and IncludeLinks False returns only the document's own
    ''' groups. The result is a new collection re-sorted by Sort even after an exception, so callers
    ''' get partial data rather than an error.
    ''' </summary>
    Public Function GetOptGroups(xdoc As XDocument, Optional SelList As List(Of OptSel) = Nothing, Optional IncludeLinks As Boolean = True) As ObservableCollection(Of OptGroup)
        Dim retList As New ObservableCollection(Of OptGroup)
        Try

            ' When the root check fails, no local groups are read, but the link step below still
            ' runs, so the result can hold only linked groups.
            If ValRootElem(xdoc, "OptGroups") Then
                ' Sort is compared as a number, so "2" orders before "10". A missing Sort, Name, Rule,
                ' MultiSel, RequireSel or OptSels throws, and the catch below returns only the
                ' groups built so far.
                For Each xog As XElement In xdoc.Root.Element("OptGroups").Elements.OrderBy(Function(xelem) xelem.Attribute("Sort").Value, SortOrder)
                    'Get the OptGroup
                    Dim og As New OptGroup(xog.Attribute("Sort").Value, xog.Attribute("Name").Value, xog.Attribute("Rule").Value,
                                           CBool(xog.Attribute("MultiSel").Value), CBool(xog.Attribute("RequireSel").Value), Nothing)
                    ' Code is optional. Later comparisons use VB string equality, where Nothing
                    ' equals an empty string, so groups without a code match each other.
                    Dim xOGCode As XAttribute = xog.Attribute("Code")
                    If xOGCode IsNot Nothing Then
                        og.Code = xOGCode.Value
                    End If

                    'Add OptSels to the OptGroup
                    Dim ogOptSels As New ObservableCollection(Of OptSel)
                    ' Options are ordered by their Code string within each group. A missing
                    ' OptSels element or option attribute throws and ends the whole read.
                    For Each xOptSel As XElement In xog.Element("OptSels").Elements.OrderBy(Function(xelem) xelem.Attribute("Code").Value)
                        Dim os As New OptSel(xOptSel.Attribute("Code").Value, xOptSel.Attribute("Name").Value, xOptSel.Attribute("Rule").Value,
                                             xOptSel.Attribute("Abbr").Value, CBool(xOptSel.Attribute("IsDefault").Value), og)
                        If xOptSel.Attribute("IncludeAllOptSets") IsNot Nothing Then
                            os.IncludeAllOptSets = CBool(xOptSel.Attribute("IncludeAllOptSets"))
                        End If
                        ' Only required-selection groups get a DefaultSel. When several options
                        ' are IsDefault, the last one in code order wins, because each match
                        ' overwrites the previous one.
                        If og.RequireSel And os.IsDefault Then
                            og.DefaultSel = os
                        End If
                        If SelList IsNot Nothing Then
                            ' A selection matches only when both group code and option code agree.
                            ' For example, SelList holding option "A" of group "G1" marks A in G1
                            ' but not A in G2.
                            Dim selListOptSels = From os1 As OptSel In SelList Where os1.OptGroup.Code = og.Code AndAlso os1.Code = os.Code
                            If selListOptSels.Count > 0 Then
                                os.IsSelected = True
                            End If
                        End If
                        ogOptSels.Add(os)
                    Next
                    og.OptSels = ogOptSels
                    retList.Add(og)
                Next
            End If

            ' Linked groups are merged after all local groups, so the code lookups below see every
            ' local group first.
            If IncludeLinks Then
                'Add any any OptSels from assigned linked files
                For Each ol As OptionLink In GarbeRenXml.GetOptionLinks(xdoc)
                    'Add the OptGroups and OptSels for each link
                    For Each xog As OptGroup In ol.OptGroups
                        Dim linkAddOG As OptGroup
                        Dim ogAlreadyListed As Boolean = False
                        'Add the OptGroup if it doesn't exist yet
                        'If the existing OptGroup is not linked, keep using it. If it is linked, remove it and add a new one.
                        Dim ogExisting As IEnumerable(Of OptGroup) = From og As OptGroup In retList Where og.Code = xog.Code AndAlso Not og.IsLinked
                        Dim ogLinkedExisting As IEnumerable(Of OptGroup) = From og As OptGroup In retList Where og.Code = xog.Code AndAlso og.IsLinked
                        ' A linked group already in the list takes precedence over an unlinked one
                        ' with the same code. In both cases ogAlreadyListed = True means the group
                        ' is already in retList and must not be added again.
                        If ogLinkedExisting.Count > 0 Then
                            'The OptGroup exists already as a linked group, use it in place of the new one that will be added.
                            linkAddOG = ogLinkedExisting.ElementAtOrDefault(0)
                            ogAlreadyListed = True
                        ElseIf ogExisting.Count > 0 Then
                            'The OptGroup exists already (Not linked) Just use the existing OptGroup
                            linkAddOG = ogExisting.ElementAtOrDefault(0)
                            ogAlreadyListed = True
                        Else
                            ' A fresh group copies the linked group's fields, including its
                            ' DefaultSel, but its options are not passed; they are attached one by
                            ' one below after the duplicate check.
                            linkAddOG = New OptGroup(xog.Sort, xog.Name, xog.Rule, xog.MultiSel, xog.RequireSel, xog.DefaultSel) With {.Code = xog.Code}
                            'If the link has a Rule, Prepend it to the Link OptGroup Rule
                            If Not String.IsNullOrEmpty(ol.Rule) Then
                                If String.IsNullOrEmpty(linkAddOG.Rule) Then
                                    linkAddOG.Rule = ol.Rule
                                Else
                                    ' Example: link Rule "X" and group Rule "Y" give "X OR Y"; an
                                    ' empty group Rule gives just "X".
                                    linkAddOG.Rule = ol.Rule & " OR " & linkAddOG.Rule
                                End If
                            End If
                            'Mark the OptGroup as Linked
                            linkAddOG.IsLinked = True
                        End If
                        'Add the OptSels (if they aren't already there)
                        For Each xos As OptSel In xog.OptSels
                            ' The check scans only groups already in retList. A new linked group
                            ' is not there yet, so two options with the same code inside it are
                            ' both kept.
                            Dim osAlreadyListed As Boolean = False
                            'Only add the OptSel if it doesn't exist in the OptGroup
                            For Each og As OptGroup In retList
                                ' An option is skipped when any listed group's Code equals the
                                ' option's Code ignoring case, or when any listed group already
                                ' holds an option with exactly the same Code.
                                If Not String.IsNullOrEmpty(og.Code) AndAlso og.Code.ToLower = xos.Code.ToLower Then
                                    osAlreadyListed = True
                                    Exit For
                                ElseIf og.OptSels.Where(Function(os) os.Code = xos.Code).Count > 0 Then
                                    osAlreadyListed = True
                                    Exit For
                                End If
                            Next
                            If Not osAlreadyListed Then
                                'Add the OptSel to the OptGroup
                                xos.OptGroup = linkAddOG
                                ' An option joining an unlinked local group loses its IsDefault
                                ' flag, so linked options never count as defaults there.
                                If Not linkAddOG.IsLinked Then
                                    If xos.IsDefault Then
                                        xos.IsDefault = False
                                    End If
                                End If

                                'If the link has a Rule, prepend it to the Linked OptSel Rule
                                If Not String.IsNullOrEmpty(ol.Rule) AndAlso Not xos.OptGroup.IsLinked Then
                                    ' Reached only for options placed in an unlinked local group,
                                    ' which does not carry the link Rule itself. A linked group
                                    ' reused from an earlier link keeps that earlier link's Rule,
                                    ' and the current link's Rule is added nowhere.
                                    If String.IsNullOrEmpty(xos.Rule) Then
                                        xos.Rule = ol.Rule
                                    Else
                                        xos.Rule = ol.Rule & " OR " & xos.Rule
                                    End If
                                End If

                                linkAddOG.OptSels.Add(xos)
                                'Flag it as selected for displaying in the Options List (if it is in the Selected List).
                                If SelList IsNot Nothing Then
                                    ' The match uses the merged group's code, so a linked option
                                    ' is marked when SelList names it under the group it was
                                    ' merged into.
                                    Dim selListOptSels = From os1 As OptSel In SelList Where os1.OptGroup.Code = xos.OptGroup.Code AndAlso os1.Code = xos.Code
                                    If selListOptSels.Count > 0 Then
                                        xos.IsSelected = True
                                    End If
                                End If
                            End If
                        Next
                        ' A new linked group whose options were all duplicates stays empty and is
                        ' dropped. A reused group is already in retList and is never added twice.
                        If Not ogAlreadyListed Then
                            If linkAddOG.OptSels.Count > 0 Then
                                retList.Add(linkAddOG)
                            End If
                        End If
                    Next
                Next
            End If

        Catch ex As Exception
            'Return list
        End Try
        ' OrderBy is stable, so groups with equal Sort keep insertion order, with local groups
        ' before linked ones.
        Return New ObservableCollection(Of OptGroup)(retList.OrderBy(Function(og) og.Sort, SortOrder).ToList)
    End Function

    ''' <summary>
    ''' Each option points to a freshly built OptGroup. Unlike GetOptGroups, it sets no DefaultSel,
    ''' IsSelected, IsLinked or link Rule. It returns Nothing rather than an empty collection when
    ''' the main file fails the root check, has no groups, or any step throws.
    ''' </summary>
    Public Function GetOptSels(path As String, Optional IncludeLinks As Boolean = True) As ObservableCollection(Of OptSel)
        Dim retList As New List(Of OptSel)
        Try
            If Not ValRootElem(path, "OptGroups", False) Then
                Return Nothing
            Else
                Dim xdoc As XDocument = XDocument.Load(path)
                Dim xog As IOrderedEnumerable(Of XElement) = xdoc.Root.Element("OptGroups").Elements.OrderBy(Function(xelem) xelem.Attribute("Sort").Value, SortOrder)
                ' Count runs the sorted query, so an empty OptGroups element returns Nothing
                ' before any links are read.
                If xog.Count < 1 Then Return Nothing
                For Each xelem As XElement In xog
                    'Get the OptGroup
                    Dim og As New OptGroup(xelem.Attribute("Sort").Value, xelem.Attribute("Name").Value, xelem.Attribute("Rule").Value,
                                           CBool(xelem.Attribute("MultiSel").Value), CBool(xelem.Attribute("RequireSel").Value), Nothing)
                    Dim xOGCode As XAttribute = xelem.Attribute("Code")
                    If xOGCode IsNot Nothing Then
                        og.Code = xOGCode.Value
                    End If
                    ' Options keep document order here; the only sort is the final one by Code.
                    For Each xOptSel As XElement In xelem.Element("OptSels").Elements
                        Dim newOS As New OptSel(xOptSel.Attribute("Code").Value, xOptSel.Attribute("Name").Value, xOptSel.Attribute("Rule").Value,
                                             xOptSel.Attribute("Abbr").Value, CBool(xOptSel.Attribute("IsDefault").Value), og)
                        If xOptSel.Attribute("IncludeAllOptSets") IsNot Nothing Then
                            newOS.IncludeAllOptSets = CBool(xOptSel.Attribute("IncludeAllOptSets"))
                        End If
                        retList.Add(newOS)
                    Next
                Next
            End If

            If IncludeLinks Then
                'Add any any OptSels from assigned linked files
                For Each ol As OptionLink In GarbeRenXml.GetOptionLinks(path)
                    ' One invalid linked file makes the whole call return Nothing and discards the
                    ' options already gathered, while a valid but empty linked file is just
                    ' skipped.
                    If Not ValRootElem(ol.FilePath, "OptGroups", False) Then
                        Return Nothing
                    Else
                        Dim xdocLink As XDocument = XDocument.Load(ol.FilePath)
                        Dim xogLink As IOrderedEnumerable(Of XElement) = xdocLink.Root.Element("OptGroups").Elements.OrderBy(Function(xelem) xelem.Attribute("Sort").Value, SortOrder)
                        If xogLink.Count < 1 Then Continue For

                        'Add the OptGroups and OptSels for each link
                        For Each xelem As XElement In xogLink
                            Dim lnkOG As New OptGroup(xelem.Attribute("Sort").Value, xelem.Attribute("Name").Value, xelem.Attribute("Rule").Value,
                                           CBool(xelem.Attribute("MultiSel").Value), CBool(xelem.Attribute("RequireSel").Value), Nothing)
                            Dim xOGCode As XAttribute = xelem.Attribute("Code")
                            If xOGCode IsNot Nothing Then
                                lnkOG.Code = xOGCode.Value
                            End If
                            For Each xOptSel As XElement In xelem.Element("OptSels").Elements
                                'Only add the OptSel if it doesn't exist in the OptGroup
                                Dim existingOS As IEnumerable(Of OptSel) = From os As OptSel In retList Where os.Code = xOptSel.Attribute("Code").Value
                                ' Duplicates are judged by exact option code across all groups and
                                ' all earlier files. The first file to define a code wins: the
                                ' main file first, then links in GetOptionLinks order.
                                If existingOS.Count > 0 Then Continue For
                                Dim newOS As New OptSel(xOptSel.Attribute("Code").Value, xOptSel.Attribute("Name").Value, xOptSel.Attribute("Rule").Value,
                                                         xOptSel.Attribute("Abbr").Value, CBool(xOptSel.Attribute("IsDefault").Value), lnkOG)
                                If xOptSel.Attribute("IncludeAllOptSets") IsNot Nothing Then
                                    newOS.IncludeAllOptSets = CBool(xOptSel.Attribute("IncludeAllOptSets"))
                                End If
                                retList.Add(newOS)
                            Next
                        Next
                    End If
                Next
            End If

            'Sort the Main List (links have been added)
            Dim mainSorted As New ObservableCollection(Of OptSel)
            ' Sorting by Code alone interleaves options from different groups, and equal codes
            ' keep their file order.
            For Each sortedOS As OptSel In retList.OrderBy(Function(os) os.Code)
                mainSorted.Add(sortedOS)
            Next
            Return mainSorted

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only options whose IncludeAllOptSets attribute is present and true. It returns an
    ''' empty list, not Nothing, when the file fails the root check or has no groups. An exception
    ''' before the final copy also leaves the list empty, because retList is filled only at the end.
    ''' </summary>
    Public Function GetDefaultOptSetOptSels(path As String, Optional IncludeLinks As Boolean = True) As List(Of OptSel)
        Dim retList As New List(Of OptSel)
        Dim defaultOptSels As New List(Of OptSel)
        Try
            If Not ValRootElem(path, "OptGroups", False) Then
                Return retList
            Else
                Dim xdoc As XDocument = XDocument.Load(path)
                Dim xog As IOrderedEnumerable(Of XElement) = xdoc.Root.Element("OptGroups").Elements.OrderBy(Function(xelem) xelem.Attribute("Sort").Value, SortOrder)
                If xog.Count < 1 Then Return retList
                For Each xelem As XElement In xog
                    'Get the OptGroup
                    Dim og As New OptGroup(xelem.Attribute("Sort").Value, xelem.Attribute("Name").Value, xelem.Attribute("Rule").Value,
                                           CBool(xelem.Attribute("MultiSel").Value), CBool(xelem.Attribute("RequireSel").Value), Nothing)
                    Dim xOGCode As XAttribute = xelem.Attribute("Code")
                    If xOGCode IsNot Nothing Then
                        og.Code = xOGCode.Value
                    End If
                    For Each xOptSel As XElement In xelem.Element("OptSels").Elements
                        If xOptSel.Attribute("IncludeAllOptSets") IsNot Nothing Then
                            If CBool(xOptSel.Attribute("IncludeAllOptSets").Value) Then
                                ' The other attributes are read only for flagged options, so a
                                ' malformed option without the flag does not cause a failure.
                                Dim newOS As New OptSel(xOptSel.Attribute("Code").Value, xOptSel.Attribute("Name").Value, xOptSel.Attribute("Rule").Value,
                                                         xOptSel.Attribute("Abbr").Value, CBool(xOptSel.Attribute("IsDefault").Value), og)
                                If xOptSel.Attribute("IncludeAllOptSets") IsNot Nothing Then
                                    newOS.IncludeAllOptSets = CBool(xOptSel.Attribute("IncludeAllOptSets"))
                                End If
                                defaultOptSels.Add(newOS)
                            End If
                        End If
                    Next
                Next
            End If

            ' Each linked file is read by a recursive call with IncludeLinks False, so links
            ' inside linked files are not followed. A failing linked file adds nothing, because
            ' that call returns its empty list. There is no duplicate check, so a code flagged in
            ' both the main file and a linked file appears twice.
            If IncludeLinks Then
                'Add any any OptSels from assigned linked files
                For Each ol As OptionLink In GarbeRenXml.GetOptionLinks(path)
                    'Add the OptSels for each link that have IncludeAllOptSets = True
                    For Each lnkOptSel As OptSel In GarbeRenXml.GetDefaultOptSetOptSels(ol.FilePath, False)
                        defaultOptSels.Add(lnkOptSel)
                    Next
                Next
            End If

            'Sort the Main List 
            For Each sortedOS As OptSel In defaultOptSels.OrderBy(Function(os) os.Code)
                ' Sorted by Code only, so equal codes keep their order with main-file options
                ' first.
                retList.Add(sortedOS)
            Next

        Catch ex As Exception
        End Try
        Return retList
    End Function
#End Region

End Module
