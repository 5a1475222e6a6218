' Looks up option selections, option groups and option sets in XML documents, matching on a code,
' name, abbreviation or group name. Each lookup searches the given document first and, when
' IncludeLinks is True, then tries each file from GetOptionLinks in turn, recursing with
' IncludeLinks False so links are followed one level deep only. A returned OptSel carries a newly
' built parent OptGroup whose OptSels collection stays empty, while the group lookups fill that
' collection with every selection and set DefaultSel. Any exception, such as a missing required
' attribute, is caught and turned into Nothing, so "not found" and "malformed" look the same to
' callers. GetOptSet resolves its member codes through the XDocument overload of GetOptSel, so
' sets and groups are read from the same document.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Collections.ObjectModel
Imports GarbeRen.Common.Models
#If DATALAYER_TEST = 0 Then
Imports Qlm2
#Else
Imports GarbeRen.Common.DataLayer.Access
#End If
#Disable Warning IDE1006 ' Naming Styles
Partial Public Module GarbeRenXml


#Region "Read OptSels"
#Region "Read by Code"

    ''' <summary>
    ''' Returns the first OptSel whose Code equals osTmp.Code ignoring case, scanning groups and
    ''' then their selections in document order, e.g. a request for "HDW" matches an element with
    ''' Code "hdw".
    ''' </summary>
    Public Function GetOptSel(xdoc As XDocument, osTmp As OptSel, Optional IncludeLinks As Boolean = True) As OptSel
        Try
            'read from current file
            If xdoc.Root.Elements.Where(Function(xElem) xElem.Name = "OptGroups").Count < 1 Then Return Nothing
            ' Reaching this line means Root has an OptGroups child, so Element("OptGroups") below
            ' is not Nothing; a document without one returns Nothing at once, and its links are
            ' never searched.
            Dim OptsGrps = From xelem In xdoc.Root.Element("OptGroups").Elements("OptGroup")
            If OptsGrps.Count > 0 Then
                For Each og As XElement In OptsGrps
                    ' A group with no OptSels child throws here, and the catch then returns
                    ' Nothing for the whole lookup, so later groups and linked files are not
                    ' searched either.
                    For Each xe As XElement In og.Element("OptSels").Elements
                        ' A null osTmp.Code or an OptSel element without a Code attribute throws,
                        ' which ends the search with Nothing.
                        If xe.Attribute("Code").Value.ToLower = osTmp.Code.ToLower Then
                            'found it-- build OptGrp and Return
                            'A = "Hdw", B = "Hardware", C = "B-B.1", D = "Train", E = True, F = Nothing)
                            Dim optGrp As New OptGroup(og.Attribute("Sort"), og.Attribute("Name"), og.Attribute("Rule").Value, og.Attribute("MultiSel").Value, og.Attribute("RequireSel").Value, Nothing)
                            ' Code is optional on a group; when the attribute is absent,
                            ' optGrp.Code keeps whatever the constructor gave it.
                            Dim xa As XAttribute = og.Attribute("Code")
                            If xa IsNot Nothing Then optGrp.Code = xa.Value
                            ' The found OptSel is not added to this collection, so the parent
                            ' group comes back with no selections; callers that need the siblings
                            ' must use GetOptGroup or GetOptGroupByCode.
                            optGrp.OptSels = New ObservableCollection(Of OptSel)
                            ' Code, Name, Rule, Abbr and IsDefault are required; IsDefault must be
                            ' text CBool accepts, such as "True" or "False", or the lookup returns
                            ' Nothing.
                            Dim _ret As New OptSel(xe.Attribute("Code").Value, xe.Attribute("Name").Value, xe.Attribute("Rule").Value, xe.Attribute("Abbr").Value, CBool(xe.Attribute("IsDefault").Value), optGrp)
                            ' IncludeAllOptSets is optional and keeps the OptSel default when the
                            ' attribute is absent.
                            If xe.Attribute("IncludeAllOptSets") IsNot Nothing Then _ret.IncludeAllOptSets = CBool(xe.Attribute("IncludeAllOptSets"))
                            Return _ret
                        End If
                    Next
                Next
            End If

            ' Links are tried in the order GetOptionLinks returns them, and the first hit wins, so
            ' a code in two linked files resolves to the earlier one.
            If IncludeLinks Then

                'read from linked files
                For Each fle As OptionLink In GetOptionLinks(xdoc)
                    ' Passing False stops a linked file from following its own links, which also
                    ' prevents endless recursion between files that link to each other.
                    Dim OptSel As OptSel = GetOptSel(fle.FilePath, osTmp, False)
                    If OptSel IsNot Nothing Then Return OptSel
                Next
            End If

            Return Nothing
        Catch ex As Exception
            ' Any failure is reported as not found, so a corrupt file looks the same to the caller
            ' as a missing code.
            Return Nothing
        End Try
    End Function

#End Region

#Region "Read By Name"

    ''' <summary>
    ''' Same search as GetOptSel, but it loads the file from path and matches on Name, ignoring
    ''' case.
    ''' </summary>
    Public Function GetOptSelByName(path As String, osTmp As OptSel, Optional IncludeLinks As Boolean = True) As OptSel
        Try
            'open file and check formatting
            If Not ValRootElem(path, "OptGroups", False) Then Return Nothing
            ' The document is loaded only after ValRootElem accepts the path, so an unacceptable
            ' file returns Nothing before any parsing.
            Dim xdoc As XDocument = XDocument.Load(path)

            'read from current file
            Dim OptsGrps = From xelem In xdoc.Root.Element("OptGroups").Elements("OptGroup")
            If OptsGrps.Count > 0 Then

                For Each og As XElement In OptsGrps
                    For Each xe As XElement In og.Element("OptSels").Elements
                        ' Both names are lowered before comparison, so "Hardware" matches
                        ' "hardware"; a null osTmp.Name throws and yields Nothing.
                        If xe.Attribute("Name").Value.ToLower = osTmp.Name.ToLower Then
                            'found it-- build OptGrp and Return
                            'A = "Hdw", B = "Hardware", C = "B-B.1", D = "Train", E = True, F = Nothing)
                            Dim optGrp As New OptGroup(og.Attribute("Sort"), og.Attribute("Name"), og.Attribute("Rule").Value, og.Attribute("MultiSel").Value, og.Attribute("RequireSel").Value, Nothing)
                            Dim xa As XAttribute = og.Attribute("Code")
                            If xa IsNot Nothing Then optGrp.Code = xa.Value
                            optGrp.OptSels = New ObservableCollection(Of OptSel)
                            Dim _ret As New OptSel(xe.Attribute("Code").Value, xe.Attribute("Name").Value, xe.Attribute("Rule").Value, xe.Attribute("Abbr").Value, CBool(xe.Attribute("IsDefault").Value), optGrp)
                            If xe.Attribute("IncludeAllOptSets") IsNot Nothing Then _ret.IncludeAllOptSets = CBool(xe.Attribute("IncludeAllOptSets"))
                            Return _ret
                        End If
                    Next
                Next
            End If

            If IncludeLinks Then
                'read from linked files
                For Each fle As OptionLink In GetOptionLinks(path)
                    ' Each linked file is searched by name with links off, so only this file's
                    ' direct links are consulted.
                    Dim OptSel As OptSel = GetOptSelByName(fle.FilePath, osTmp, False)
                    If OptSel IsNot Nothing Then Return OptSel
                Next
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Read by Abbr"

    ''' <summary>
    ''' Same search again, but keyed on Abbr.
    ''' </summary>
    Public Function GetOptSelByAbbr(path As String, osTmp As OptSel, Optional IncludeLinks As Boolean = True) As OptSel
        Try
            'open file and check formatting
            If Not ValRootElem(path, "OptGroups", False) Then Return Nothing
            Dim xdoc As XDocument = XDocument.Load(path)

            'read from current file
            Dim OptsGrps = From xelem In xdoc.Root.Element("OptGroups").Elements("OptGroup")
            If OptsGrps.Count > 0 Then

                For Each og As XElement In OptsGrps
                    For Each xe As XElement In og.Element("OptSels").Elements
                        ' Unlike the Code and Name lookups, this comparison is case-sensitive, so
                        ' "HW" does not match "hw".
                        If xe.Attribute("Abbr").Value = osTmp.Abbr Then
                            'found it-- build OptGrp and Return
                            'A = "Hdw", B = "Hardware", C = "B-B.1", D = "Train", E = True, F = Nothing)
                            Dim optGrp As New OptGroup(og.Attribute("Sort"), og.Attribute("Name"), og.Attribute("Rule").Value, og.Attribute("MultiSel").Value, og.Attribute("RequireSel").Value, Nothing)
                            Dim xa As XAttribute = og.Attribute("Code")
                            If xa IsNot Nothing Then optGrp.Code = xa.Value
                            optGrp.OptSels = New ObservableCollection(Of OptSel)
                            Dim _ret As New OptSel(xe.Attribute("Code").Value, xe.Attribute("Name").Value, xe.Attribute("Rule").Value, xe.Attribute("Abbr").Value, CBool(xe.Attribute("IsDefault").Value), optGrp)
                            If xe.Attribute("IncludeAllOptSets") IsNot Nothing Then _ret.IncludeAllOptSets = CBool(xe.Attribute("IncludeAllOptSets"))
                            Return _ret
                        End If
                    Next
                Next
            End If

            If IncludeLinks Then
                'read from linked files
                For Each fle As OptionLink In GetOptionLinks(path)
                    Dim OptSel As OptSel = GetOptSelByAbbr(fle.FilePath, osTmp, False)
                    If OptSel IsNot Nothing Then Return OptSel
                Next
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
#End Region

#Region "Read OptGroups"
#Region "Read by OptGroup"

    ''' <summary>
    ''' Returns a full group, including all its selections, for the first OptGroup whose Name
    ''' exactly matches og.Name (case-sensitive); only og.Name is used from the argument.
    ''' </summary>
    Public Function GetOptGroup(path As String, og As OptGroup, Optional IncludeLinks As Boolean = True) As OptGroup
        Try
            'open file and check formatting
            If Not ValRootElem(path, "OptGroups", False) Then Return Nothing
            Dim xdoc As XDocument = XDocument.Load(path)

            'read from current file
            Dim xOptGroups = xdoc.Root.Element("OptGroups").Elements("OptGroup").Where(Function(x) x.Attribute("Name").Value = og.Name)
            ' When several groups share a name, only the first is used.
            If xOptGroups.Count > 0 Then              'found it-- build OptGrp and Return
                'A = "Hdw", B = "Hardware", C = "B-B.1", D = "Train", E = True, F = Nothing)
                Dim optGrp As New OptGroup(xOptGroups(0).Attribute("Sort"), xOptGroups(0).Attribute("Name"), xOptGroups(0).Attribute("Rule").Value, xOptGroups(0).Attribute("MultiSel").Value, xOptGroups(0).Attribute("RequireSel").Value, Nothing)
                Dim xa As XAttribute = xOptGroups(0).Attribute("Code")
                If xa IsNot Nothing Then optGrp.Code = xa.Value
                optGrp.OptSels = New ObservableCollection(Of OptSel)
                ' Every child of OptSels becomes an OptSel, whatever its element name, and each
                ' one points back to the group being built.
                For Each xelem As XElement In xOptGroups(0).Element("OptSels").Elements
                    Dim optsel As New OptSel(xelem.Attribute("Code").Value, xelem.Attribute("Name").Value, xelem.Attribute("Rule").Value, xelem.Attribute("Abbr").Value, CBool(xelem.Attribute("IsDefault").Value), optGrp)
                    optGrp.OptSels.Add(optsel)
                    ' DefaultSel is set only for groups that require a selection; if several
                    ' selections are marked IsDefault, each overwrites the last, so with defaults
                    ' at positions 1 and 3 the third one wins.
                    If optGrp.RequireSel And optsel.IsDefault Then optGrp.DefaultSel = optsel
                Next
                Return optGrp
            End If

            If IncludeLinks Then

                'read from lnked files
                For Each fle As OptionLink In GetOptionLinks(path)
                    ' Linked files are searched by group name with links off, and the first file
                    ' that returns a group wins.
                    Dim optGrp As OptGroup = GetOptGroup(fle.FilePath, og, False)
                    If optGrp IsNot Nothing Then Return optGrp
                Next
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Read By Code"

    ''' <summary>
    ''' Matches the group's Code attribute ignoring case and returns it with all its selections;
    ''' every child of OptGroups is examined, not only elements named OptGroup.
    ''' </summary>
    Public Function GetOptGroupByCode(path As String, _code As String, Optional IncludeLinks As Boolean = True) As OptGroup
        Try
            'open file and check formatting
            If Not ValRootElem(path, "OptGroups", False) Then Return Nothing
            Dim xdoc As XDocument = XDocument.Load(path)

            'read from current file
            For Each xel In xdoc.Root.Element("OptGroups").Elements()
                Dim xa As XAttribute = xel.Attribute("Code")
                ' Children without a Code attribute are skipped rather than treated as errors.
                If xa Is Nothing OrElse xa.Value.ToLower <> _code.ToLower Then Continue For
                'found it-- build OptGrp and Return
                'A = "Hdw", B = "Hardware", C = "B-B.1", D = "Train", E = True, F = Nothing)
                Dim optGrp As New OptGroup(xel.Attribute("Sort"), xel.Attribute("Name"), xel.Attribute("Rule").Value, xel.Attribute("MultiSel").Value, xel.Attribute("RequireSel").Value, Nothing)
                ' The code is copied from the file, so a request for "hdw" returns a group whose
                ' Code is "Hdw" if that is how the file spells it.
                optGrp.Code = xa.Value
                optGrp.OptSels = New ObservableCollection(Of OptSel)
                For Each xelem As XElement In xel.Element("OptSels").Elements
                    Dim optsel As New OptSel(xelem.Attribute("Code").Value, xelem.Attribute("Name").Value, xelem.Attribute("Rule").Value, xelem.Attribute("Abbr").Value, CBool(xelem.Attribute("IsDefault").Value), optGrp)
                    optGrp.OptSels.Add(optsel)
                    ' As in GetOptGroup, the last IsDefault selection wins, and only when
                    ' RequireSel is true.
                    If optGrp.RequireSel And optsel.IsDefault Then optGrp.DefaultSel = optsel
                Next
                Return optGrp
            Next

            If IncludeLinks Then

                'read from lnked files
                For Each fle As OptionLink In GetOptionLinks(path)
                    Dim optGrp As OptGroup = GetOptGroupByCode(fle.FilePath, _code, False)
                    If optGrp IsNot Nothing Then Return optGrp
                Next
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on a document already in memory, which is checked with the two-argument
    ''' ValRootElem overload instead of being loaded from disk.
    ''' </summary>
    Public Function GetOptGroupByCode(xdoc As XDocument, _code As String, Optional IncludeLinks As Boolean = True) As OptGroup
        Try
            'check formatting
            If Not ValRootElem(xdoc, "OptGroups") Then Return Nothing

            'read from current file
            For Each xel In xdoc.Root.Element("OptGroups").Elements()
                Dim xa As XAttribute = xel.Attribute("Code")
                If xa Is Nothing OrElse xa.Value.ToLower <> _code.ToLower Then Continue For
                'found it-- build OptGrp and Return
                'A = "Hdw", B = "Hardware", C = "B-B.1", D = "Train", E = True, F = Nothing)
                Dim optGrp As New OptGroup(xel.Attribute("Sort"), xel.Attribute("Name"), xel.Attribute("Rule").Value, xel.Attribute("MultiSel").Value, xel.Attribute("RequireSel").Value, Nothing)
                optGrp.Code = xa.Value
                optGrp.OptSels = New ObservableCollection(Of OptSel)
                For Each xelem As XElement In xel.Element("OptSels").Elements
                    Dim optsel As New OptSel(xelem.Attribute("Code").Value, xelem.Attribute("Name").Value, xelem.Attribute("Rule").Value, xelem.Attribute("Abbr").Value, CBool(xelem.Attribute("IsDefault").Value), optGrp)
                    optGrp.OptSels.Add(optsel)
                    If optGrp.RequireSel And optsel.IsDefault Then optGrp.DefaultSel = optsel
                Next
                Return optGrp
            Next

            If IncludeLinks Then

                'read from lnked files
                For Each fle As OptionLink In GetOptionLinks(xdoc)
                    ' Linked files are opened by path through the path overload, and their own
                    ' links are not followed.
                    Dim optGrp As OptGroup = GetOptGroupByCode(fle.FilePath, _code, False)
                    If optGrp IsNot Nothing Then Return optGrp
                Next
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region
#End Region

#Region "Read OptSets"
    ''' <summary>
    ''' Finds the OptSet whose Code exactly matches ost.Code (case-sensitive) in the OptSets
    ''' section; linked files are never searched for the set itself.
    ''' </summary>
    Public Function GetOptSet(path As String, ost As OptSet, Optional IncludeOptSels As Boolean = True) As OptSet
        Try
            'open file and check formatting
            If Not ValRootElem(path, "OptSets", False) Then Return Nothing
            Dim xdoc As XDocument = XDocument.Load(path)

            'read from current file
            Dim xOptSets = From xelem In xdoc.Root.Element("OptSets").Elements("OptSet").Where(Function(x) x.Attribute("Code").Value = ost.Code)
            If xOptSets.Count > 0 Then
                'found it-- build OptSet and Return
                Dim _ret As New OptSet(xOptSets(0).Attribute("Code"), xOptSets(0).Attribute("Name"))
                Dim xa As XAttribute = xOptSets(0).Attribute("Description")
                If xa IsNot Nothing Then _ret.Description = xa.Value

                ' When IncludeOptSels is False, the set is returned without resolving any member
                ' codes, and OptSels keeps whatever the constructor set.
                If IncludeOptSels Then
                    _ret.OptSels = New ObservableCollection(Of OptSel)

                    'build OptSel objects from current document
                    For Each xelem As XElement In xOptSets(0).Element("OptSels").Elements
                        ' Each child's text is treated as an OptSel code and resolved against this
                        ' same document's OptGroups and its links; if the document has no
                        ' OptGroups section, every code fails to resolve.
                        Dim _os As OptSel = GetOptSel(xdoc, New OptSel(xelem.Value, ""), True)
                        ' Codes that do not resolve are dropped without notice, so a set listing
                        ' three codes, one of them unknown, comes back with two selections.
                        If _os IsNot Nothing Then _ret.OptSels.Add(_os)
                    Next

                End If

                Return _ret
            Else
                ' No set with that code in this file means Nothing.
                Return Nothing
            End If

        Catch ex As Exception
            ' As in the other lookups, a malformed set element, such as one missing OptSels, is
            ' reported as Nothing.
            Return Nothing
        End Try
    End Function
#End Region

End Module
#Enable Warning IDE1006 ' Naming Styles
