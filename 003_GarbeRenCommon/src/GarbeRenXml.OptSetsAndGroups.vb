' Reads option sets and option groups from an XML document and turns them into OptSet, OptSel and
' OptGroup objects. The OptSet readers find OptSet elements in one of three ways: by code, by an
' exact collection of selection codes, or by containing one selection code. They then resolve each
' listed code through GetOptSel, so callers get full selections rather than bare codes.
' GetOptGroups builds groups from the OptGroups element and marks selections found in a caller's
' list. It then merges groups supplied by GetOptionLinks, either into an existing group or as new
' linked groups. Each reader checks the root with ValRootElem first and catches exceptions instead
' of throwing them.
Imports System.Collections.ObjectModel
Imports System.Data.SQLite
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports GarbeRen.Common.Models

Partial Public Module GarbeRenXml

#Region "< OptSets >"

#Region "< OptSets >"

        ''' <summary>
        ''' Only the first OptSet element whose Code equals ost.Code is used. Its selections are
        ''' resolved through the XDocument overload of GetOptSel, so nothing is reloaded from disk.
        ''' </summary>
        Public Function GetOptSet(xdoc As XDocument, ost As OptSet, Optional IncludeOptSels As Boolean = True) As OptSet
            Try
                If Not ValRootElem(xdoc, "OptSets") Then Return Nothing
                Dim xelems = xdoc.Root.Element("OptSets").Elements("OptSet").Where(Function(xelem) xelem.Attribute("Code") = ost.Code)
                If xelems.Count > 0 Then
                    Dim result = New OptSet(xelems(0).Attribute("Code"), xelems(0).Attribute("Name"))
                    If xelems(0).Attribute("Description") IsNot Nothing Then result.Description = xelems(0).Attribute("Description")
                    If IncludeOptSels Then
                        result.OptSels = New ObservableCollection(Of OptSel)
                        ' An OptSet element with no OptSels child makes Element return Nothing
                        ' here. The catch then returns Nothing for the whole set.
                        For Each xosc As XElement In xelems(0).Element("OptSels").Elements
                            ' Each child's text is taken as a selection code and looked up with an
                            ' empty name. Codes that GetOptSel cannot resolve are left out without
                            ' any error.
                            Dim osc = GetOptSel(xdoc, New OptSel(xosc.Value, ""), True)
                            If osc IsNot Nothing Then result.OptSels.Add(osc)
                        Next
                    End If
                    Return result
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>Returns the first OptSet matching the list of OptSels if exists</summary>
        ''' <param name="path">File path</param>
        ''' <param name="OptSels">List of OptSels to look for and match OptSet OptSels before returning</param>
        ''' <returns>OptSet</returns>
        Public Function GetOptSetBySels(path As String, OptSels As List(Of OptSel)) As OptSet
            Try
                If Not ValRootElem(path, "OptSets", False) Then Return Nothing
                Dim xdoc = XDocument.Load(path)
                Dim xelems = From xelem In xdoc.Root.Element("OptSets").Elements("OptSet") Select xelem
                For Each xelem As XElement In xelems
                    Dim missingCode As Boolean = False
                    ' The count check and the per-code search together make a set qualify only
                    ' when it lists as many codes as requested and holds every requested code, in
                    ' any order. For example, a request of {A,B} matches a set {B,A}, skips
                    ' {A,B,C} on count, and skips {A,A} because B is missing.
                    If xelem.Element("OptSels").Elements.Count <> OptSels.Count Then Continue For
                    For Each sel In OptSels
                        Dim os = xelem.Element("OptSels").Elements.Where(Function(v) v.Value = sel.Code)
                        ' missingCode is set to True when a code is missing, so a set is returned
                        ' only when every requested code is present.
                        If os.Count < 1 Then
                            missingCode = True
                            Exit For
                        End If
                    Next
                    If Not missingCode Then
                        ' Document order decides the result. The first qualifying OptSet is
                        ' returned, and later ones are never examined.
                        Dim result = New OptSet(xelem.Attribute("Code"), xelem.Attribute("Name"))
                        If xelem.Attribute("Description") IsNot Nothing Then result.Description = xelem.Attribute("Description")
                        result.OptSels = New ObservableCollection(Of OptSel)
                        ' The selections are resolved from the caller's list rather than from the
                        ' XML children, so the returned order follows the request.
                        For Each os In OptSels
                            os = GetOptSel(path, New OptSel(os.Code, ""), True)
                            If os Is Nothing Then Continue For
                            result.OptSels.Add(os)
                        Next
                        Return result
                    End If
                Next
            Catch ex As Exception
                Return Nothing
            End Try
            ' This line is reached when no OptSet qualifies.
            Return Nothing
        End Function

        ''' <summary>Returns a list of optsets containing the lot option, empty list if no optsets contain option</summary>
        ''' <param name="path">File path to RoData</param>
        ''' <param name="os">OptSel object to search for</param>
        ''' <returns>List(Of OptSet)</returns>
        Public Function GetOptSetsContaining(path As String, os As OptSel) As List(Of OptSet)
            Dim result As New List(Of OptSet)
            Try
                ' A failed root check returns Nothing here rather than an empty list, so callers
                ' must handle both outcomes.
                If Not ValRootElem(path, "OptSets", False) Then Return Nothing
                Dim xdoc = XDocument.Load(path)
                Dim xelems = From xelem In xdoc.Root.Element("OptSets").Elements("OptSet") Select xelem
                For Each xelem As XElement In xelems
                    ' The match is an exact, case-sensitive comparison of each child's text with
                    ' os.Code.
                    Dim matchingSels = From xOptSel In xelem.Element("OptSels").Elements
                                       Where xOptSel.Value = os.Code
                    If matchingSels.Count > 0 Then
                        'optset contains option
                        Dim optset = New OptSet(xelem.Attribute("Code"), xelem.Attribute("Name"))
                        If xelem.Attribute("Description") IsNot Nothing Then optset.Description = xelem.Attribute("Description")
                        optset.OptSels = New ObservableCollection(Of OptSel)
                        ' A matching set is returned with all of its resolved selections, not only
                        ' the one that was searched for.
                        For Each xosc As XElement In xelem.Element("OptSels").Elements
                            Dim osc = GetOptSel(path, New OptSel(xosc.Value, ""), True)
                            If osc IsNot Nothing Then optset.OptSels.Add(osc)
                        Next
                        result.Add(optset)
                    End If
                Next
            Catch ex As Exception
                ' On error the exception message is shown and the sets gathered before the failure
                ' are still returned.
                MsgBox(ex.Message)
            End Try
            Return result
        End Function

#End Region

#Region "< OptGroups >"

#Region "< OptGroups >"

        ''' <summary>This returns a list of optgroups from csoptions.xml optgroups</summary>
        ''' <param name="path">the file path</param>
        ''' <returns>LotGroups</returns>
        Public Function GetOptGroups(
                path As String, Optional SelList As List(Of OptSel) = Nothing, Optional xdoc As XDocument = Nothing, Optional IncludeLinks As Boolean = True) As ObservableCollection(Of OptGroup)
            ' Groups from the XML and groups from option links all collect in this one collection.
            ' The link merge below searches it to decide where each linked selection goes.
            Dim result = New ObservableCollection(Of OptGroup)
            Try
                ' When the OptGroups root check fails, the XML groups are skipped, but option
                ' links are still merged if IncludeLinks is set.
                If ValRootElem(path, "OptGroups", False) Then
                    ' A caller-supplied XDocument avoids reloading the file. The path is still
                    ' used for ValRootElem and GetOptionLinks.
                    If xdoc Is Nothing Then xdoc = XDocument.Load(path)
                    ' Groups are ordered by the Sort attribute as a number (SortOrder). The
                    ' return statement sorts again by OptGroup.Sort once linked groups
                    ' have been added.
                    For Each xelem In xdoc.Root.Element("OptGroups").Elements.OrderBy(Function(xosls) xosls.Attribute("Sort").Value, SortOrder)
                        ' Sort, Name, Rule, MultiSel and RequireSel are read through .Value, so an
                        ' element missing one of them throws. Building then stops in the catch,
                        ' and the groups made so far are returned sorted.
                        Dim optgroup As New OptGroup(xelem.Attribute("Sort").Value, xelem.Attribute("Name").Value, xelem.Attribute("Rule").Value, xelem.Attribute("MultiSel").Value, xelem.Attribute("RequireSel").Value, Nothing)
                        If xelem.Attribute("Code") IsNot Nothing Then optgroup.Code = xelem.Attribute("Code").Value
                        Dim sels = New ObservableCollection(Of OptSel)
                        ' Within a group, selections are ordered by their Code string.
                        For Each osc As XElement In (From xosl In xelem.Element("OptSels").Elements Order By xosl.Attribute("Code").Value)
                            Dim optsel As New OptSel(osc.Attribute("Code").Value, osc.Attribute("Name").Value, osc.Attribute("Rule").Value, osc.Attribute("Abbr").Value, osc.Attribute("IsDefault").Value, optgroup)
                            If osc.Attribute("IncludeAllOptSets") IsNot Nothing Then optsel.IncludeAllOptSets = osc.Attribute("IncludeAllOptSets")
                            ' A default is recorded only for groups that require a selection. If
                            ' several selections are flagged as default, the last one in code
                            ' order wins.
                            If optgroup.RequireSel And optsel.IsDefault Then optgroup.DefaultSel = optsel
                            If SelList IsNot Nothing Then
                                ' A selection counts as chosen only when the caller's list has the
                                ' same selection code under the same group code. Entries in
                                ' SelList therefore need an OptGroup.
                                Dim optsels = SelList.Where(Function(s) s.Code = optsel.Code AndAlso s.OptGroup.Code = optsel.OptGroup.Code)
                                If optsels.Count > 0 Then optsel.IsSelected = True
                            End If
                            sels.Add(optsel)
                        Next
                        optgroup.OptSels = sels
                        result.Add(optgroup)
                    Next
                End If
                If IncludeLinks Then
                    For Each ol As OptionLink In GetOptionLinks(path)
                        For Each og In ol.OptGroups
                            '1. Check if optgroup with same sort exists and
                            '2. check optgroup with linked code exists (if existing skip sels)
                            'use existing group or add up the rule
                            Dim isLinking As Boolean = False
                            ' A group with the same Sort takes precedence over one with the same
                            ' code, compared case-insensitively. If neither exists, a new group
                            ' flagged IsLinked is created.
                            Dim eogs = result.Where(Function(eog) Not String.IsNullOrEmpty(eog.Code) AndAlso eog.Code.ToLower = og.Code.ToLower)
                            Dim esogs = result.Where(Function(eog) eog.Sort = og.Sort)
                            Dim ogf As OptGroup
                            If esogs.Count > 0 Then
                                ogf = esogs(0)
                                isLinking = True
                            Else
                                If eogs.Count > 0 Then
                                    ogf = eogs(0)
                                    isLinking = True
                                Else
                                    ogf = New OptGroup(og.Sort, og.Name, og.Rule, og.MultiSel, og.RequireSel, og.DefaultSel)
                                    ogf.Code = og.Code
                                    ' The link rule is ORed in front of the group's own rule. For
                                    ' example, a link rule "X" and a group rule "Y" give "X OR Y",
                                    ' and an empty group rule gives just "X".
                                    If Not String.IsNullOrEmpty(ol.Rule) Then If String.IsNullOrEmpty(ogf.Rule) Then ogf.Rule = ol.Rule Else ogf.Rule = ol.Rule & " OR " & ogf.Rule
                                    ogf.IsLinked = True
                                End If
                            End If
                            'add optgroup and remaining sels
                            For Each osl In og.OptSels
                                ' A linked selection is skipped when any group already in the
                                ' result has a Code equal to the selection's code, ignoring case.
                                ' It is also skipped when any group already holds a selection with
                                ' that exact code.
                                Dim alreadyPresent As Boolean = False
                                For Each eog In result
                                    If Not String.IsNullOrEmpty(eog.Code) AndAlso eog.Code.ToLower = osl.Code.ToLower Then
                                        alreadyPresent = True
                                        Exit For
                                    End If
                                    Dim sameCodeSels = eog.OptSels.Where(Function(s) s.Code = osl.Code)
                                    If sameCodeSels.Count > 0 Then
                                        alreadyPresent = True
                                        Exit For
                                    End If
                                Next
                                If Not alreadyPresent Then
                                    'add sel to optgroup
                                    osl.OptGroup = ogf
                                    ' Only groups created from a link are flagged IsLinked. A
                                    ' selection folded into an existing group loses its default
                                    ' flag, so that group's own default stays in charge.
                                    If Not ogf.IsLinked AndAlso osl.IsDefault Then osl.IsDefault = False
                                    ' New linked groups already carry the link rule at group
                                    ' level. So the rule is ORed into the selection only when its
                                    ' target group is not flagged IsLinked.
                                    If Not String.IsNullOrEmpty(ol.Rule) AndAlso Not osl.OptGroup.IsLinked Then
                                        If String.IsNullOrEmpty(osl.Rule) Then osl.Rule = ol.Rule Else osl.Rule = ol.Rule & " OR " & osl.Rule
                                    End If
                                    ogf.OptSels.Add(osl)
                                    If SelList IsNot Nothing Then
                                        ' This match uses osl.OptGroup, which now points to the
                                        ' merged group. Selection state therefore follows the
                                        ' group the selection ended up in.
                                        Dim optsels = SelList.Where(Function(s) s.Code = osl.Code AndAlso s.OptGroup.Code = osl.OptGroup.Code)
                                        If optsels.Count > 0 Then osl.IsSelected = True
                                    End If
                                End If
                            Next
                            ' Existing groups are already in the result. A new group is added only
                            ' when at least one linked selection made it through the duplicate
                            ' check.
                            If Not isLinking AndAlso ogf.OptSels.Count > 0 Then result.Add(ogf)
                        Next
                    Next
                End If
            Catch ex As Exception
            End Try

            ' Linked groups were appended after the XML groups, so the final sort by Sort
            ' interleaves them. It also orders a partial result left behind by an exception.
            Return New ObservableCollection(Of OptGroup)(result.OrderBy(Function(og) og.Sort, SortOrder).ToList)
        End Function

#End Region

#Region "< OptSels >"


#End Region

#End Region

#End Region

End Module
