Imports GarbeRen.Common.Controls
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Controls.CommonControls
Imports System.IO
Imports System.Globalization

Partial Public Module GarbeRenXml

#Region "FileOpt"

    ''' <summary>
    ''' The FileOptions entry is keyed by the file's path relative to apj. Every existing entry with
    ''' that FilePath is removed first, so duplicates collapse into at most one. The result is False
    ''' when ValRootElem rejects the file or when any step throws, and True once the document is
    ''' saved.
    ''' </summary>
    Public Function EditFileOpt(path As String, apj As String, fo As FileOpt) As Boolean

        ' This is computed outside the Try, so an exception from GetRelativePath, or from a fo
        ' without a FileModel, reaches the caller instead of becoming False.
        Dim shortPath As String = Tools.GetRelativePath(fo.FileModel.FilePath, apj)

        Try

            'Проверка на существование файла и 
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "FileOptions", True) Then Return False
            Dim xdoc = XDocument.Load(path)
            Dim xarrays = xdoc.Root.Element("FileOptions")
            ' ToList collects the matches before any are removed, so removing them does not
            ' disturb the query being walked. An element with no FilePath attribute throws here,
            ' and the call returns False without saving.
            Dim xarray = (From el In xarrays.Elements()
                          Where _
                              el.Attribute("FilePath").Value = shortPath).ToList()
            'Удаляем запись 
            For Each xelem As XElement In xarray
                xelem.Remove()
            Next
            ' A new entry is written only when there is a file-level Rule or the first condition
            ' has both Name and Rule. For example, with Rule "" and Conditions(0) having Name
            ' "Width" and Rule "", nothing is added, and the call just deletes the old entry.
            If fo.Rule <> "" OrElse
                    (fo.Conditions.Count > 0 AndAlso
                        fo.Conditions(0).Name <> "" AndAlso
                        fo.Conditions(0).Rule <> "") Then
                Dim nxel = New XElement("FileOption")
                nxel.Add(New XAttribute("GUID", fo.GUID))
                nxel.Add(New XAttribute("FilePath", shortPath))
                If fo.Rule <> "" Then nxel.Add(New XAttribute("Rule", fo.Rule))
                ' Each condition missing a Name or a Rule is left out on its own; the rest are
                ' still written in their list order.
                For Each condition In fo.Conditions
                    If condition.Name = "" OrElse condition.Rule = "" Then
                        Continue For
                    End If
                    Dim ncond = New XElement("Condition")
                    ncond.Add(New XAttribute("Name", condition.Name))
                    ncond.Add(New XAttribute("Rule", condition.Rule))
                    nxel.Add(ncond)
                Next
                ' The rebuilt entry is appended after any remaining siblings, so an edited file
                ' moves to the end of FileOptions.
                xarrays.Add(nxel)
            End If
            SaveXdoc(xdoc, path, True)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A FileOpt built from fm is always returned, never Nothing. A missing file, a missing
    ''' FileOptions element or any load error leaves it with only what the FileOpt constructor sets.
    ''' </summary>
    Public Function GetFileOpt(path As String, apj As String, fm As FileModel) As FileOpt

        Dim fo As New FileOpt(fm)

        Dim shortPath As String = Tools.GetRelativePath(fm.FilePath, apj)

        Try

            Dim xdoc = XDocument.Load(path)
            ' The lookup uses the same relative-path key that EditFileOpt writes. The query is
            ' lazy, so it runs once for Count and again for xa(0), and only the first match is
            ' read.
            Dim xa = (From el In xdoc.Root.Element("FileOptions").Elements()
                      Where
                        el.Attribute("FilePath").Value = shortPath)
            If xa.Count > 0 Then
                Dim xel As XElement = xa(0)
                If xel.Attribute("Rule") IsNot Nothing Then
                    fo.Rule = xel.Attribute("Rule").Value
                End If
                ' Each child element becomes one condition. A child lacking Rule or Name throws
                ' inside the inner Try and is skipped, while the other conditions are kept.
                For Each el In xel.Elements

                    Try
                        fo.Conditions.Add(New FileOptCond(fo, el.Attribute("Rule").Value, el.Attribute("Name").Value))
                    Catch ex As Exception

                    End Try

                Next
            End If

        Catch ex As Exception
        End Try

        Return fo

    End Function

    ''' <summary>
    ''' The GUID is matched exactly. The returned FileModel holds FilePath as stored, which is the
    ''' relative form EditFileOpt writes, not a resolved full path. With no match the result is a
    ''' FileOpt whose FileModel is Nothing.
    ''' </summary>
    Public Function GetFileOpt(path As String, _guid As String) As FileOpt

        Dim fo As New FileOpt(Nothing)

        Try

            Dim xdoc = XDocument.Load(path)
            Dim xa = (From el In xdoc.Root.Element("FileOptions").Elements()
                      Where
                        ' A sibling with no GUID attribute throws while the query runs, which ends
                        ' the whole search through the outer Catch and returns the empty FileOpt.
                        el.Attribute("GUID").Value = _guid)
            If xa.Count > 0 Then
                Dim xel As XElement = xa(0)
                fo.GUID = xel.Attribute("GUID").Value
                fo.FileModel = New FileModel With {.FilePath = xel.Attribute("FilePath").Value}
                If xel.Attribute("Rule") IsNot Nothing Then fo.Rule = xel.Attribute("Rule").Value
                For Each el In xel.Elements
                    Try
                        fo.Conditions.Add(New FileOptCond(fo, el.Attribute("Rule").Value, el.Attribute("Name").Value))
                    Catch ex As Exception

                    End Try

                Next
            End If

        Catch ex As Exception
        End Try

        Return fo

    End Function

    ''' <summary>
    ''' Entries are matched on fo.FileModel.FilePath exactly as given, with no relative-path
    ''' conversion. A FileOpt from the GUID overload already carries the stored path. The file is
    ''' not created when missing, and every failure ends the call silently without saving.
    ''' </summary>
    Public Sub DeleteFileOpt(path As String, fo As FileOpt)

        Try

            If Not ValRootElem(path, "FileOptions", True) Then Exit Sub
            Dim xdoc = XDocument.Load(path)
            Dim xarrays = xdoc.Root.Element("FileOptions")
            Dim xarray = (From el In xarrays.Elements()
                          Where _
                              el.Attribute("FilePath").Value = fo.FileModel.FilePath).ToList()
            For Each xelem As XElement In xarray
                xelem.Remove()
            Next
            SaveXdoc(xdoc, path, True)

        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Sheets come back ordered by the text of Sort, using the SortOrder comparer. A file that
    ''' cannot be loaded or has no LotSheets element gives an empty list.
    ''' </summary>
    Public Function GetLotSheets(path As String) As List(Of LotSheet)

        Dim result As New List(Of LotSheet)

        Try
            Dim xdoc = XDocument.Load(path)
            ' OrderBy reads every Sort attribute when iteration starts, so one Sheet without Sort
            ' throws before any sheet is added and the list comes back empty.
            Dim xlotsheets = xdoc.Root.Element("LotSheets").Elements.OrderBy(Function(xelem) xelem.Attribute("Sort").Value, SortOrder)
            For Each xelem In xlotsheets
                Dim ls As New LotSheet(Nothing)
                ls.Sort = xelem.Attribute("Sort").Value
                ' A missing FilePath throws here and ends the loop, so the caller receives only
                ' the sheets already added before that element.
                ls.FileModel = New FileModel With {.FilePath = xelem.Attribute("FilePath").Value}
                If Not xelem.Attribute("Layout") Is Nothing Then
                    ls.Layout = xelem.Attribute("Layout").Value
                End If
                If Not xelem.Attribute("Rule") Is Nothing Then
                    ls.Rule = xelem.Attribute("Rule").Value
                End If
                result.Add(ls)
            Next

        Catch ex As Exception
        End Try

        Return result

    End Function

    ''' <summary>
    ''' The whole LotSheets content is replaced by lss, written in list order; the Sort attribute
    ''' carries the order on reload.
    ''' </summary>
    Public Sub SaveLotSheets(path As String, lss As List(Of LotSheet))

        Try

            'Проверка на существование файла и 
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "LotSheets", True) Then Exit Sub
            Dim xdoc = XDocument.Load(path)
            Dim xlotsheets = xdoc.Root.Element("LotSheets")
            ' RemoveAll clears the attributes of LotSheets as well as its child sheets.
            xlotsheets.RemoveAll()
            For Each ls In lss
                Try
                    ' A sheet whose Layout, Rule or FilePath is Nothing fails here, because
                    ' XAttribute rejects a null value, or because FileModel is missing. That sheet
                    ' is skipped, and the remaining sheets are still saved.
                    Dim nxel = New XElement("Sheet")
                    nxel.Add(New XAttribute("Sort", ls.Sort))
                    nxel.Add(New XAttribute("Layout", ls.Layout))
                    nxel.Add(New XAttribute("FilePath", ls.FileModel.FilePath))
                    nxel.Add(New XAttribute("Rule", ls.Rule))
                    xlotsheets.Add(nxel)

                Catch ex As Exception

                End Try
            Next

            SaveXdoc(xdoc, path, False)
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Each stored FolderPath is combined with the directory holding the settings file.
    ''' Path.Combine returns an absolute FolderPath unchanged. Folders are ordered by the raw
    ''' FolderPath text.
    ''' </summary>
    Public Function GetLotExcludeFolders(path As String) As List(Of DirectoryInfo)

        ' Built outside the Try, so an invalid path argument throws to the caller rather than
        ' giving an empty list.
        Dim fi As New FileInfo(path)
        Dim result As New List(Of DirectoryInfo)

        Try
            Dim xdoc = XDocument.Load(path)
            ' The Order By key is read for every element before the first one is returned, so one
            ' Folder without FolderPath empties the result. An unusable path only skips its own
            ' folder.
            Dim xddirs = From xelem In xdoc.Root.Element("LotExcludeFolders").Elements()
                         Order By xelem.Attribute("FolderPath").Value
            For Each xelem In xddirs
                Try
                    result.Add(New DirectoryInfo(System.IO.Path.Combine(fi.DirectoryName, xelem.Attribute("FolderPath").Value)))
                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception
        End Try

        Return result

    End Function

    Public Sub SaveLotExcludeFolders(path As String, dirs As List(Of DirectoryInfo))

        Try

            'Проверка на существование файла и 
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "LotExcludeFolders", True) Then Exit Sub
            Dim xdoc = XDocument.Load(path)
            Dim xarrays = xdoc.Root.Element("LotExcludeFolders")
            ' Existing Folder entries and any attributes on LotExcludeFolders are dropped; the
            ' list passed in becomes the full new content.
            xarrays.RemoveAll()
            For Each dir As DirectoryInfo In dirs
                Try
                    Dim nxel = New XElement("Folder")
                    nxel.Add(New XAttribute("FolderPath", Tools.GetRelativePath(dir.FullName, path)))
                    xarrays.Add(nxel)
                Catch ex As Exception

                End Try
            Next

            SaveXdoc(xdoc, path, False)
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Each attribute is read in its own Try, so a missing or malformed one does not stop the rest.
    ''' Only the two distances fall back to GarbeRenDefaults. The other values keep whatever the
    ''' ProjectSettings constructor sets. If the file fails to load, the distances keep their
    ''' constructor values too.
    ''' </summary>
    Public Function GetProjectSettings(path As String) As ProjectSettings

        Dim result As New ProjectSettings

        Try

            Dim xdoc = XDocument.Load(path)

            Try
                ' CType of a string to Boolean accepts "True" and "False" in any letter case, so
                ' both "true" written by XAttribute and "True" written by CType read back.
                result.IsRotatedPlan = CType(xdoc.Root.Attribute("IsRotatedPlan").Value, Boolean)
            Catch ex As Exception
            End Try

            Try
                ' The invariant culture makes "0.5" parse the same under every locale. A value
                ' such as "0,5" fails, and the default is used instead.
                result.CenterLabelMaxObjectExtents = Double.Parse(xdoc.Root.Attribute("CenterLabelMaxObjectExtents").Value, CultureInfo.InvariantCulture)
            Catch ex As Exception
                result.CenterLabelMaxObjectExtents = GarbeRenDefaults.CenterLabelMaxObjectExtents
            End Try

            Try
                result.GroupLabelsMaxObjectDistance = Double.Parse(xdoc.Root.Attribute("GroupLabelsMaxObjectDistance").Value, CultureInfo.InvariantCulture)
            Catch ex As Exception
                result.GroupLabelsMaxObjectDistance = GarbeRenDefaults.GroupLabelsMaxObjectDistance
            End Try

            Try
                result.IgnoreWarningsWithoutResolutions = CType(xdoc.Root.Attribute("IgnoreWarningsWithoutResolutions").Value, Boolean)
            Catch ex As Exception
            End Try

            Try
                result.ExportDrawings = CType(xdoc.Root.Attribute("ExportDrawings").Value, Boolean)
            Catch ex As Exception
            End Try

            Try
                result.XrayDatabase = xdoc.Root.Attribute("XrayDatabase").Value
            Catch ex As Exception
            End Try

            Try
                result.ReloadLinkedDrawingsAfterSolve = CType(xdoc.Root.Attribute("ReloadLinkedDrawingsAfterSolve").Value, Boolean)
            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try

        Return result

    End Function

    ''' <summary>
    ''' This overload has the same rules as the path version but uses an already loaded document. A
    ''' Nothing document or a missing root is caught by the outer Try, which leaves only constructor
    ''' values.
    ''' </summary>
    Public Function GetProjectSettings(xdoc As XDocument) As ProjectSettings

        Dim result As New ProjectSettings

        Try

            Try
                result.IsRotatedPlan = CType(xdoc.Root.Attribute("IsRotatedPlan").Value, Boolean)
            Catch ex As Exception
            End Try

            Try
                result.CenterLabelMaxObjectExtents = Double.Parse(xdoc.Root.Attribute("CenterLabelMaxObjectExtents").Value, CultureInfo.InvariantCulture)
            Catch ex As Exception
                result.CenterLabelMaxObjectExtents = GarbeRenDefaults.CenterLabelMaxObjectExtents
            End Try

            Try
                result.GroupLabelsMaxObjectDistance = Double.Parse(xdoc.Root.Attribute("GroupLabelsMaxObjectDistance").Value, CultureInfo.InvariantCulture)
            Catch ex As Exception
                result.GroupLabelsMaxObjectDistance = GarbeRenDefaults.GroupLabelsMaxObjectDistance
            End Try

            Try
                result.IgnoreWarningsWithoutResolutions = CType(xdoc.Root.Attribute("IgnoreWarningsWithoutResolutions").Value, Boolean)
            Catch ex As Exception
            End Try

            Try
                result.ExportDrawings = CType(xdoc.Root.Attribute("ExportDrawings").Value, Boolean)
            Catch ex As Exception
            End Try

            Try
                result.XrayDatabase = xdoc.Root.Attribute("XrayDatabase").Value
            Catch ex As Exception
            End Try

            Try
                result.ReloadLinkedDrawingsAfterSolve = CType(xdoc.Root.Attribute("ReloadLinkedDrawingsAfterSolve").Value, Boolean)
            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Each setting is updated in place when its root attribute exists and added otherwise, so
    ''' unrelated root attributes survive. A new Boolean attribute is written as "true" by
    ''' XAttribute, while an existing one becomes "True" through CType; the reader accepts both.
    ''' </summary>
    Public Function SaveProjectSettings(path As String, ps As ProjectSettings) As Boolean

        Try

            'Проверка на существование файла
            CreateNewFileIfDontExist(path)
            Dim xdoc = XDocument.Load(path)
            Dim rotatedPlanAtt = xdoc.Root.Attribute("IsRotatedPlan")
            If rotatedPlanAtt Is Nothing Then
                xdoc.Root.Add(New XAttribute("IsRotatedPlan", ps.IsRotatedPlan))
            Else
                rotatedPlanAtt.Value = CType(ps.IsRotatedPlan, String)
            End If

            Dim centerLabelAtt = xdoc.Root.Attribute("CenterLabelMaxObjectExtents")
            If centerLabelAtt Is Nothing Then
                ' XAttribute formats a Double with XmlConvert, which is culture-invariant. This
                ' matches the InvariantCulture ToString used on update and the InvariantCulture
                ' parse used on read.
                xdoc.Root.Add(New XAttribute("CenterLabelMaxObjectExtents", ps.CenterLabelMaxObjectExtents))
            Else
                centerLabelAtt.Value = ps.CenterLabelMaxObjectExtents.ToString(CultureInfo.InvariantCulture)
            End If

            Dim groupLabelsAtt = xdoc.Root.Attribute("GroupLabelsMaxObjectDistance")
            If groupLabelsAtt Is Nothing Then
                xdoc.Root.Add(New XAttribute("GroupLabelsMaxObjectDistance", ps.GroupLabelsMaxObjectDistance))
            Else
                groupLabelsAtt.Value = ps.GroupLabelsMaxObjectDistance.ToString(CultureInfo.InvariantCulture)
            End If

            Dim ignoreWarningsAtt = xdoc.Root.Attribute("IgnoreWarningsWithoutResolutions")
            If ignoreWarningsAtt Is Nothing Then
                xdoc.Root.Add(New XAttribute("IgnoreWarningsWithoutResolutions", ps.IgnoreWarningsWithoutResolutions))
            Else
                ignoreWarningsAtt.Value = CType(ps.IgnoreWarningsWithoutResolutions, String)
            End If

            Dim exportDrawingsAtt = xdoc.Root.Attribute("ExportDrawings")
            If exportDrawingsAtt Is Nothing Then
                xdoc.Root.Add(New XAttribute("ExportDrawings", ps.ExportDrawings))
            Else
                exportDrawingsAtt.Value = CType(ps.ExportDrawings, String)
            End If

            Dim xrayDatabaseAtt = xdoc.Root.Attribute("XrayDatabase")
            If xrayDatabaseAtt Is Nothing Then
                ' An XrayDatabase of Nothing throws here or in the Value setter below, so the call
                ' returns False before SaveXdoc and the file stays unchanged.
                xdoc.Root.Add(New XAttribute("XrayDatabase", ps.XrayDatabase))
            Else
                xrayDatabaseAtt.Value = ps.XrayDatabase
            End If

            Dim reloadLinkedAtt = xdoc.Root.Attribute("ReloadLinkedDrawingsAfterSolve")
            If reloadLinkedAtt Is Nothing Then
                xdoc.Root.Add(New XAttribute("ReloadLinkedDrawingsAfterSolve", ps.ReloadLinkedDrawingsAfterSolve))
            Else
                reloadLinkedAtt.Value = CType(ps.ReloadLinkedDrawingsAfterSolve, String)
            End If

            SaveXdoc(xdoc, path, True)
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The file is not created when missing. Any failure, including a Nothing AttVal, is shown to
    ''' the user in a message box and is not reported to the caller.
    ''' </summary>
    Public Sub SaveRootAttribute(path As String, AttName As String, AttVal As String)

        Try
            Dim xdoc = XDocument.Load(path)
            ' AttName converts to an XName with no namespace, so only an unprefixed attribute of
            ' that name is matched.
            Dim xatts = From xatt In xdoc.Root.Attributes()
                        Where xatt.Name = AttName
            If xatts.Count > 0 Then
                xdoc.Root.Attribute(AttName).SetValue(AttVal)
            Else
                xdoc.Root.Add(New XAttribute(AttName, AttVal))
            End If
            SaveXdoc(xdoc, path, True)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

End Module
