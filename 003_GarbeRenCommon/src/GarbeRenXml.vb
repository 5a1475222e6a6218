' Loads and saves spec XML files, checks for named children of the root, and maps the OptionLinks
' and FileOptions sections into model objects. Each option link is stored as a FilePath and Rule
' pair; reading one opens the linked file and builds OptGroup and OptSel objects from its
' OptGroups element. Write methods reload the file from disk, change the tree and save it through
' SaveXdoc, which first copies the file into a backup folder. Most methods catch their own
' exceptions and return False, an empty string, or whatever they had built when the failure
' happened.
Imports System.IO
Imports System.Xml.Linq
Imports GarbeRen.Common.Models

Partial Public Module GarbeRenXml

    Private DefaultCenterLabelMaxObjectSize As Double = 20
    Private DefaultGroupLabelsMaxObjectDistance As Double = 10

    ''' <summary>Orders Sort values as numbers, so "2" comes before "10"; equal numbers go by text.</summary>
    Public ReadOnly SortOrder As IComparer(Of String) = Comparer(Of String).Create(
        Function(x, y) If(Val(x) <> Val(y), Val(x).CompareTo(Val(y)), String.Compare(x, y)))

    ''' <summary>
    ''' Unlike the other readers here, this one does not catch anything, so a missing or malformed
    ''' file throws to the caller.
    ''' </summary>
    Public Function GetXdoc(path As String) As XDocument

        Return XDocument.Load(path)

    End Function

    ''' <summary>
    ''' When backup is True, the file currently on disk is copied into a "backup" folder beside it
    ''' before the new content is written. The copy is named with the file name and a timestamp down
    ''' to milliseconds. The folder is then trimmed to ten files, oldest by creation time first.
    ''' </summary>
    Public Sub SaveXdoc(xdoc As XDocument, path As String, Optional backup As Boolean = True)

        If backup = True Then

            Dim fi As New FileInfo(path)
            Dim di As New IO.DirectoryInfo(fi.DirectoryName & "\backup")
            If di.Exists = False Then di.Create()

            ' A failed copy, for example when the file does not exist yet, is ignored so the save
            ' still happens.
            Try

                Dim bfi As New IO.FileInfo(di.FullName & "\" & IO.Path.GetFileNameWithoutExtension(path) & "-" & DateTime.Now.ToString("M-dd-yyyy--HH-mm-ss-fff") & ".xml")
                File.Copy(path, bfi.FullName)

            Catch ex As Exception

            End Try

            ' Every file in the folder is counted, so backups of different files in the same
            ' directory share the limit of ten.
            Dim fis As List(Of FileInfo) = di.GetFiles.ToList

            ' Example: 13 files gives fiCount 13, and the loop deletes the three oldest, stopping
            ' when the count reaches 10.
            If fis.Count > 10 Then

                Dim ordered = fis.OrderBy(Function(bfile) bfile.CreationTime)
                Dim fiCount As Integer = fis.Count

                For Each backupFile In ordered

                    Try

                        backupFile.Delete()

                    Catch ex As Exception

                    End Try

                    ' The count drops even when a delete fails, so a locked file still counts as
                    ' removed and the folder can stay above ten.
                    fiCount -= 1
                    If fiCount <= 10 Then Exit For

                Next

            End If

        End If

        ' Saving comes after the copy so the backup holds the previous content.
        xdoc.Save(path)

    End Sub

    ''' <summary>
    ''' Returns True when the root has a direct child named ElemName. With Create set, a missing
    ''' child is added empty and the file is saved without a backup. A file that cannot be loaded
    ''' returns False even when Create is True.
    ''' </summary>
    Public Function ValRootElem(path As String, ElemName As String, Create As Boolean) As Boolean

        Try

            Dim xdoc As XDocument = XDocument.Load(path)

            Dim ChildElems = From node In xdoc.Root.Elements Where node.Name = ElemName

            If ChildElems.Count < 1 Then

                If Create = True Then

                    Dim xElem As New XElement(ElemName)
                    xdoc.Root.Add(xElem)
                    SaveXdoc(xdoc, path, False)
                    Return True

                Else

                    Return False

                End If

            Else

                Return True

            End If

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same check on a document already in memory; a document with no root lands in the Catch and
    ''' returns False.
    ''' </summary>
    Public Function ValRootElem(xdoc As XDocument, ElemName As String) As Boolean

        Try

            Dim ChildElems = From node In xdoc.Root.Elements Where node.Name = ElemName

            If ChildElems.Count < 1 Then

                Return False

            Else

                Return True

            End If

        Catch ex As Exception

            Return False

        End Try


    End Function

    ''' <summary>
    ''' A missing file, missing root or missing attribute all end in the Catch and give an empty
    ''' string.
    ''' </summary>
    Public Function GetRootAttribute(path As String, AttName As String) As String

        Try

            Dim xdoc As XDocument = XDocument.Load(path)

            Return xdoc.Root.Attribute(AttName).Value

        Catch ex As Exception

            Return ""

        End Try

    End Function

#Region "Option Links"

    ''' <summary>
    ''' Every child of OptionLinks is read, whatever its name. The linked file's groups are loaded
    ''' first, then Rule is copied from the entry. An entry without FilePath or Rule throws and ends
    ''' the loop, but the links read before it are still returned, sorted by FilePath.
    ''' </summary>
    Public Function GetOptionLinks(path As String) As List(Of OptionLink)

        Dim OptionLinks As New List(Of OptionLink)

        Try

            Dim xdoc As XDocument = XDocument.Load(path)

            If ValRootElem(path, "OptionLinks", False) = True Then

                Dim xElems = From node In xdoc.Root.Element("OptionLinks").Elements

                For Each xElem In xElems

                    Dim ol As OptionLink = GetOptionLink(path, xElem.Attribute("FilePath").Value)
                    ol.Rule = xElem.Attribute("Rule").Value
                    OptionLinks.Add(ol)

                Next

            End If

        Catch ex As Exception

        End Try

        Return OptionLinks.OrderBy(Function(ol) ol.FilePath).ToList

    End Function

    ''' <summary>
    ''' Same result as the path overload, but presence of OptionLinks is checked on the given
    ''' document instead of reloading it.
    ''' </summary>
    Public Function GetOptionLinks(xdoc As XDocument) As List(Of OptionLink)

        Dim OptionLinks As New List(Of OptionLink)

        Try

            Dim xElems = From nodes In xdoc.Root.Elements Where nodes.Name = "OptionLinks"

            If xElems.Count < 1 Then

                Return OptionLinks

            Else

                Dim olXElems = From node In xdoc.Root.Element("OptionLinks").Elements

                For Each olXElem In olXElems

                    Dim ol As OptionLink = GetOptionLink(xdoc, olXElem.Attribute("FilePath").Value)
                    ol.Rule = olXElem.Attribute("Rule").Value
                    OptionLinks.Add(ol)

                Next

            End If

        Catch ex As Exception

        End Try

        Return OptionLinks.OrderBy(Function(ol) ol.FilePath).ToList

    End Function

    ''' <summary>
    ''' Builds a link from the file at path. Groups are ordered numerically by Sort through
    ''' SortOrder, so "2" precedes "10". Selections are ordered by Code as plain text, so "10"
    ''' precedes "2". Group attributes Sort, Name, Rule, MultiSel and RequireSel are required, as
    ''' are selection attributes Code, Name, Rule, Abbr and IsDefault. A missing one stops parsing,
    ''' and the link keeps only the groups completed before it.
    ''' </summary>
    Public Function GetOptionLink(lspecFile As String, path As String) As OptionLink

        Dim ol As New OptionLink()

        ol.FilePath = path

        Try

            Dim xdoc As XDocument = XDocument.Load(path)

            If ValRootElem(path, "OptGroups", False) = True Then

                Dim xOptGroups = xdoc.Root.Element("OptGroups").Elements.OrderBy(Function(node) node.Attribute("Sort").Value, SortOrder)

                For Each xOptGroup In xOptGroups

                    Dim og As New OptGroup(xOptGroup.Attribute("Sort").Value, xOptGroup.Attribute("Name").Value, xOptGroup.Attribute("Rule").Value, xOptGroup.Attribute("MultiSel").Value, xOptGroup.Attribute("RequireSel").Value, Nothing)
                    ' Code on a group is optional; without it the group keeps whatever Code the
                    ' constructor gave it.
                    If xOptGroup.Attribute("Code") IsNot Nothing Then
                        og.Code = xOptGroup.Attribute("Code").Value
                    End If
                    og.IsLinked = True

                    Dim optSels As New System.Collections.ObjectModel.ObservableCollection(Of OptSel)

                    Dim xOptSels = From node In xOptGroup.Element("OptSels").Elements Order By node.Attribute("Code").Value

                    For Each xOptSel In xOptSels

                        Dim os As New OptSel(xOptSel.Attribute("Code").Value, xOptSel.Attribute("Name").Value, xOptSel.Attribute("Rule").Value, xOptSel.Attribute("Abbr").Value, xOptSel.Attribute("IsDefault").Value, og)
                        os.IsLinked = True
                        If xOptSel.Attribute("IncludeAllOptSets") IsNot Nothing Then
                            os.IncludeAllOptSets = xOptSel.Attribute("IncludeAllOptSets")
                        End If
                        ' A default is recorded only for groups that require a selection. If
                        ' several selections are marked default, the last one in Code order wins.
                        If og.RequireSel = True And os.IsDefault = True Then
                            og.DefaultSel = os
                        End If

                        optSels.Add(os)

                    Next

                    ' Replaces the collection, so og.OptSels is set only after all of its
                    ' selections are built.
                    og.OptSels = optSels

                    ol.OptGroups.Add(og)

                Next

            End If

        Catch ex As Exception

        End Try

        Return ol

    End Function

    ''' <summary>
    ''' Builds the same OptionLink as the overload above, reading groups and selections from the
    ''' linked file at path.
    ''' </summary>
    Public Function GetOptionLink(xdoc As XDocument, path As String) As OptionLink

        Dim ol As New OptionLink()

        ol.FilePath = path

        Try

            Dim olXdoc As XDocument = XDocument.Load(path)

            If ValRootElem(path, "OptGroups", False) = True Then

                Dim xOptGroups = olXdoc.Root.Element("OptGroups").Elements.OrderBy(Function(node) node.Attribute("Sort").Value, SortOrder)

                For Each xOptGroup In xOptGroups

                    Dim og As New OptGroup(xOptGroup.Attribute("Sort").Value, xOptGroup.Attribute("Name").Value, xOptGroup.Attribute("Rule").Value, xOptGroup.Attribute("MultiSel").Value, xOptGroup.Attribute("RequireSel").Value, Nothing)
                    If xOptGroup.Attribute("Code") IsNot Nothing Then
                        og.Code = xOptGroup.Attribute("Code").Value
                    End If
                    og.IsLinked = True

                    Dim optSels As New System.Collections.ObjectModel.ObservableCollection(Of OptSel)

                    Dim xOptSels = From node In xOptGroup.Element("OptSels").Elements Order By node.Attribute("Code").Value

                    For Each xOptSel In xOptSels

                        Dim os As New OptSel(xOptSel.Attribute("Code").Value, xOptSel.Attribute("Name").Value, xOptSel.Attribute("Rule").Value, xOptSel.Attribute("Abbr").Value, xOptSel.Attribute("IsDefault").Value, og)
                        os.IsLinked = True
                        If xOptSel.Attribute("IncludeAllOptSets") IsNot Nothing Then
                            os.IncludeAllOptSets = xOptSel.Attribute("IncludeAllOptSets")
                        End If
                        If og.RequireSel = True And os.IsDefault = True Then
                            og.DefaultSel = os
                        End If

                        optSels.Add(os)

                    Next

                    og.OptSels = optSels

                    ol.OptGroups.Add(og)

                Next

            End If

        Catch ex As Exception

        End Try

        Return ol

    End Function

    ''' <summary>
    ''' The root is made sure to have OptionLinks, which is saved without a backup, and then the
    ''' file is reloaded and the new entry appended and saved with a backup. No duplicate check is
    ''' made. Adding the same FilePath twice gives two entries, and Edit and Del then act on both.
    ''' </summary>
    Public Function AddOptionLink(path As String, ol As OptionLink) As Boolean

        Try

            CreateNewFileIfDontExist(path)

            If ValRootElem(path, "OptionLinks", True) = False Then

                Return False

            Else

                Dim xdoc As XDocument = XDocument.Load(path)

                Dim xElem As XElement = xdoc.Root.Element("OptionLinks")

                Dim olXElem As New XElement("OptionLink")
                olXElem.Add(New XAttribute("FilePath", ol.FilePath))
                olXElem.Add(New XAttribute("Rule", ol.Rule))
                xElem.Add(olXElem)

                SaveXdoc(xdoc, path)

                Return True

            End If

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Rewrites every entry whose FilePath equals olOriginal.FilePath. When nothing matches, the
    ''' file is still saved and True is returned. Errors are shown in a message box as well as
    ''' returning False.
    ''' </summary>
    Public Function EditOptionLink(path As String, olOriginal As OptionLink, olNew As OptionLink) As Boolean

        Try

            If ValRootElem(path, "OptionLinks", False) = False Then

                Return False

            Else

                Dim xdoc As XDocument = XDocument.Load(path)

                Dim olXElems As List(Of XElement) = (From node In xdoc.Root.Element("OptionLinks").Elements("OptionLink") Where node.Attribute("FilePath").Value = olOriginal.FilePath Select node).ToList

                For Each olXElem In olXElems

                    olXElem.Attribute("FilePath").Value = olNew.FilePath
                    olXElem.Attribute("Rule").Value = olNew.Rule

                Next

                SaveXdoc(xdoc, path)

                Return True

            End If

        Catch ex As Exception

            MsgBox(ex.Message)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Removes every entry matching ol.FilePath. ToList gathers the matches first, because removing
    ''' elements while lazily walking Elements would end the walk after the first removal.
    ''' </summary>
    Public Function DelOptionLink(path As String, ol As OptionLink) As Boolean

        Try

            If ValRootElem(path, "OptionLinks", False) = False Then

                Return False

            Else

                Dim xdoc As XDocument = XDocument.Load(path)

                Dim olXElems As List(Of XElement) = (From node In xdoc.Root.Element("OptionLinks").Elements("OptionLink") Where node.Attribute("FilePath").Value = ol.FilePath Select node).ToList

                For Each olXElem In olXElems

                    olXElem.Remove()

                Next

                SaveXdoc(xdoc, path)

                Return True

            End If

        Catch ex As Exception

            Return False

        End Try

    End Function

#End Region

#Region "File Options"

    ''' <summary>
    ''' Each child of FileOptions becomes a FileOpt with its GUID, a FileModel carrying FilePath,
    ''' and an optional Rule. Each child element of an entry becomes a condition from its Rule and
    ''' Name. A condition missing either is skipped on its own by the inner Try.
    ''' </summary>
    Public Function GetFileOpts(path As String) As List(Of FileOpt)

        Dim FileOpts As New List(Of FileOpt)

        Try

            Dim xdoc As XDocument = XDocument.Load(path)

            ' The sort runs when the loop starts, so one entry without FilePath throws there and
            ' the method returns an empty list.
            Dim xElems = From node In xdoc.Root.Element("FileOptions").Elements Order By node.Attribute("FilePath").Value

            For Each ele In xElems

                ' A missing GUID throws here and ends the loop, returning only the entries already
                ' added.
                Dim fo As New FileOpt(Nothing)

                fo.GUID = ele.Attribute("GUID").Value

                Dim fm As New FileModel()
                fm.FilePath = ele.Attribute("FilePath").Value
                fo.FileModel = fm

                If ele.Attribute("Rule") IsNot Nothing Then

                    fo.Rule = ele.Attribute("Rule").Value

                End If

                For Each fef In ele.Elements

                    Try

                        Dim foc As New FileOptCond(fo, fef.Attribute("Rule").Value, fef.Attribute("Name").Value)

                        fo.Conditions.Add(foc)

                    Catch ex As Exception

                    End Try

                Next

                FileOpts.Add(fo)

            Next

        Catch ex As Exception

        End Try

        Return FileOpts

    End Function

#End Region

End Module
