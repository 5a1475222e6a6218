' Stores per-user UI selections in an XML file, under a UserSelections element, keyed by a User
' element whose Name attribute matches Environment.UserName. Every Save method follows the same
' path: make sure the file exists, check the root with ValRootElem, load the document, find or
' create the current user's element, then find or create one child element, overwrite it and write
' the whole document back through SaveXdoc. Each Get method mirrors a Save: it reads the same
' child of the first matching User and falls back to False or an empty list when the root, user or
' child is missing. All exceptions are swallowed, so callers get no signal of failure: a failed
' save stops where it failed, and a failed read returns the default or whatever was gathered
' before the error.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports GarbeRen.Common.Models

Partial Public Module GarbeRenXml

#Region "UserSel"
    ''' <summary>
    ''' Stores only each OptSel's Code, in list order, and replaces any list stored before. Example:
    ''' codes A1 and B2 for user u1 give &lt;User
    ''' Name="u1"&gt;&lt;OptSels&gt;&lt;OptSel&gt;A1&lt;/OptSel&gt;&lt;OptSel&gt;B2&lt;/OptSel&gt;&lt;/OptSels&gt;&lt;/User&gt;.
    ''' An empty list leaves an empty OptSels element, which GetUserOptSels reads back as an empty
    ''' list.
    ''' </summary>
    Public Sub SaveUserOptSels(path As String, OptSels As List(Of OptSel))
        Try
            ' The file is created first so that ValRootElem has a file to check. The getters skip
            ' this step and pass False instead.
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "UserSelections", True) Then Exit Sub
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            ' The filter is lazy, so Count and the index below each run it again. Only the first
            ' User with a matching name is used. Any later User with the same name is neither read
            ' nor updated by any method here.
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            Dim xUser As XElement = Nothing
            If xusers.Count > 0 Then
                xUser = xusers(0)
            Else
                ' A new User is appended at the end of UserSelections. It holds only the Name
                ' attribute until the OptSels child is added below.
                xUser = New XElement("User")
                xUser.Add(New XAttribute("Name", Environment.UserName))
                xel.Add(xUser)
            End If
            Dim xOptSels As XElement = xUser.Element("OptSels")
            If xOptSels Is Nothing Then
                xOptSels = New XElement("OptSels")
                xUser.Add(xOptSels)
            End If
            ' RemoveAll clears both child elements and attributes. The stored list is therefore
            ' replaced, not merged, and codes from an earlier save don't survive.
            xOptSels.RemoveAll()
            For Each OptSel As OptSel In OptSels
                xOptSels.Add(New XElement("OptSel", OptSel.Code))
            Next
            ' The whole document is rewritten. Each Save call reloads the file first, so values
            ' written earlier by the other Save methods are kept.
            SaveXdoc(_XDoc, path, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the stored codes in document order and turns each one into a full OptSel through
    ''' GetOptSel, looked up against the defaults file.
    ''' </summary>
    Public Function GetUserOptSels(path As String) As List(Of OptSel)
        ' The defaults file sits beside the per-user file, for example "...\garberen-<user>.xml"
        ' becomes "...\garberen.xml". Replace is case-sensitive, so a path not named that way is
        ' left unchanged and codes are looked up in the same file.
        Dim DefaultOptSelsFile As String = path.Replace("garberen-" & Environment.UserName & ".xml", "garberen.xml")
        Dim optsels As New List(Of OptSel)
        Try
            ' If the root check fails, nothing is loaded and the empty list is returned.
            If Not ValRootElem(path, "UserSelections", False) Then Return optsels
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            If xusers.Count > 0 Then
                Dim xUser As XElement = xusers(0)
                Dim xOptSels As XElement = xUser.Element("OptSels")
                ' A missing OptSels element falls through and leaves the result empty.
                If xOptSels Is Nothing Then
                Else
                    For Each xOptSel As XElement In xOptSels.Elements
                        ' The user file holds only the code, and GetOptSel supplies the rest. When
                        ' GetOptSel returns Nothing, that code is dropped without error, so the
                        ' result can be shorter than the stored list.
                        Dim OptSel As OptSel = GetOptSel(DefaultOptSelsFile, New OptSel(xOptSel.Value), True)
                        If OptSel IsNot Nothing Then optsels.Add(OptSel)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
        ' If an exception occurs partway through the loop, the OptSels already gathered are still
        ' returned.
        Return optsels
    End Function

    ''' <summary>
    ''' The name argument is used directly as the element name under User, so it must be a valid XML
    ''' name. Otherwise XElement throws, the error is swallowed and nothing is saved. These settings
    ''' sit beside the fixed children, so a name of "Mirror" addresses the same element as
    ''' SaveUserMirrorSel.
    ''' </summary>
    Public Sub SaveUserSolveSetting(path As String, name As String, val As Boolean)
        Try
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "UserSelections", True) Then Exit Sub
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            Dim xUser As XElement = Nothing
            If xusers.Count > 0 Then
                xUser = xusers(0)
            Else
                xUser = New XElement("User")
                xUser.Add(New XAttribute("Name", Environment.UserName))
                xel.Add(xUser)
            End If
            Dim xSol As XElement = xUser.Element(name)
            If xSol Is Nothing Then
                xSol = New XElement(name)
                xUser.Add(xSol)
            End If
            ' The Boolean is converted implicitly to "True" or "False". This is the exact text
            ' GetUserSolveSetting compares against.
            xSol.Value = val
            SaveXdoc(_XDoc, path, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the root check fails, the user is absent, the element named by the name
    ''' argument is absent, or any exception occurs.
    ''' </summary>
    Public Function GetUserSolveSetting(path As String, name As String) As Boolean
        GetUserSolveSetting = False
        Try
            If Not ValRootElem(path, "UserSelections", False) Then Return GetUserSolveSetting
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            If xusers.Count > 0 Then
                Dim xUser As XElement = xusers(0)
                Dim xSol As XElement = xUser.Element(name)
                If xSol IsNot Nothing Then
                    ' The comparison is exact and case-sensitive. "True" gives True, while "true",
                    ' "1" or empty text all give False.
                    If xSol.Value = "True" Then GetUserSolveSetting = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Uses the same find-or-create path as the other savers, writing the flag into a Mirror child
    ''' of the current User.
    ''' </summary>
    Public Sub SaveUserMirrorSel(path As String, Mirror As Boolean)
        Try
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "UserSelections", True) Then Exit Sub
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            Dim xUser As XElement = Nothing
            If xusers.Count > 0 Then
                xUser = xusers(0)
            Else
                xUser = New XElement("User")
                xUser.Add(New XAttribute("Name", Environment.UserName))
                xel.Add(xUser)
            End If
            Dim xMir As XElement = xUser.Element("Mirror")
            If xMir Is Nothing Then
                xMir = New XElement("Mirror")
                xUser.Add(xMir)
            End If
            ' ToString yields "True" or "False", which matches the literal check in
            ' GetUserMirrorSel.
            xMir.Value = Mirror.ToString
            SaveXdoc(_XDoc, path, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False unless the current user's Mirror element holds exactly "True".
    ''' </summary>
    Public Function GetUserMirrorSel(path As String) As Boolean
        GetUserMirrorSel = False
        Try
            If Not ValRootElem(path, "UserSelections", False) Then Return GetUserMirrorSel
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            If xusers.Count > 0 Then
                Dim xUser As XElement = xusers(0)
                Dim xMir As XElement = xUser.Element("Mirror")
                If xMir IsNot Nothing Then
                    ' Any other stored text, including lowercase "true", reads as False.
                    If xMir.Value = "True" Then GetUserMirrorSel = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Uses the same layout as SaveUserMirrorSel, but under a Preview child.
    ''' </summary>
    Public Sub SaveUserPreviewSel(path As String, Preview As Boolean)
        Try
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "UserSelections", True) Then Exit Sub
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            Dim xUser As XElement = Nothing
            If xusers.Count > 0 Then
                xUser = xusers(0)
            Else
                xUser = New XElement("User")
                xUser.Add(New XAttribute("Name", Environment.UserName))
                xel.Add(xUser)
            End If
            Dim xPreview As XElement = xUser.Element("Preview")
            If xPreview Is Nothing Then
                xPreview = New XElement("Preview")
                xUser.Add(xPreview)
            End If
            xPreview.Value = Preview.ToString
            SaveXdoc(_XDoc, path, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False unless the current user's Preview element holds exactly "True". A missing file
    ''' root, user or element also gives False.
    ''' </summary>
    Public Function GetUserPreviewSel(path As String) As Boolean
        GetUserPreviewSel = False
        Try
            If Not ValRootElem(path, "UserSelections", False) Then Return GetUserPreviewSel
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            If xusers.Count > 0 Then
                Dim xUser As XElement = xusers(0)
                Dim xPreview As XElement = xUser.Element("Preview")
                If xPreview IsNot Nothing Then
                    If xPreview.Value = "True" Then GetUserPreviewSel = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Each string becomes a FileSel child of FileSels, in list order. Duplicates are kept as
    ''' separate elements, and the previous list is replaced.
    ''' </summary>
    Public Sub SaveUserFileSels(path As String, FileSels As List(Of String))
        Try
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "UserSelections", True) Then Exit Sub
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            Dim xUser As XElement = Nothing
            If xusers.Count > 0 Then
                xUser = xusers(0)
            Else
                xUser = New XElement("User")
                xUser.Add(New XAttribute("Name", Environment.UserName))
                xel.Add(xUser)
            End If
            Dim xFileSels As XElement = xUser.Element("FileSels")
            If xFileSels Is Nothing Then
                xFileSels = New XElement("FileSels")
                xUser.Add(xFileSels)
            End If
            ' Clearing first makes the stored list match FileSels exactly. For example, saving two
            ' paths after five leaves two.
            xFileSels.RemoveAll()
            For Each FileSel As String In FileSels
                xFileSels.Add(New XElement("FileSel", FileSel))
            Next
            SaveXdoc(_XDoc, path, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored strings in document order, or an empty list when anything is missing or
    ''' fails.
    ''' </summary>
    Public Function GetUserFileSels(path As String) As List(Of String)
        GetUserFileSels = New List(Of String)
        Try
            If Not ValRootElem(path, "UserSelections", False) Then Return GetUserFileSels
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            If xusers.Count > 0 Then
                Dim xUser As XElement = xusers(0)
                Dim xFileSels As XElement = xUser.Element("FileSels")
                If xFileSels IsNot Nothing Then
                    ' Every child element is read, whatever its name. An element with no content
                    ' comes back as an empty string.
                    For Each xFileSel As XElement In xFileSels.Elements
                        GetUserFileSels.Add(xFileSel.Value)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Uses the same layout as SaveUserFileSels, but under OptSetFileSels. The child elements are
    ''' still named FileSel, so the two lists differ only by their parent element.
    ''' </summary>
    Public Sub SaveUserOptSetFileSels(path As String, FileSels As List(Of String))
        Try
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "UserSelections", True) Then Exit Sub
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            Dim xUser As XElement = Nothing
            If xusers.Count > 0 Then
                xUser = xusers(0)
            Else
                xUser = New XElement("User")
                xUser.Add(New XAttribute("Name", Environment.UserName))
                xel.Add(xUser)
            End If
            Dim xFileSels As XElement = xUser.Element("OptSetFileSels")
            If xFileSels Is Nothing Then
                xFileSels = New XElement("OptSetFileSels")
                xUser.Add(xFileSels)
            End If
            ' Replaces the whole OptSetFileSels list, so removing an entry in the caller's list
            ' removes it from the file too.
            xFileSels.RemoveAll()
            For Each FileSel As String In FileSels
                xFileSels.Add(New XElement("FileSel", FileSel))
            Next
            SaveXdoc(_XDoc, path, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the OptSetFileSels children as plain strings in document order. Nothing is resolved or
    ''' checked against other files.
    ''' </summary>
    Public Function GetUserOptSetFileSels(path As String) As List(Of String)
        GetUserOptSetFileSels = New List(Of String)
        Try
            If Not ValRootElem(path, "UserSelections", False) Then Return GetUserOptSetFileSels
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            If xusers.Count > 0 Then
                Dim xUser As XElement = xusers(0)
                Dim xFileSels As XElement = xUser.Element("OptSetFileSels")
                If xFileSels IsNot Nothing Then
                    For Each xFileSel As XElement In xFileSels.Elements
                        GetUserOptSetFileSels.Add(xFileSel.Value)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Each view string is stored as a SolveView child of SolveViewSels, in order, and the previous
    ''' contents are replaced.
    ''' </summary>
    Public Sub SaveUserSolveViewSels(path As String, SolveViews As List(Of String))
        Try
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "UserSelections", True) Then Exit Sub
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            Dim xUser As XElement = Nothing
            If xusers.Count > 0 Then
                xUser = xusers(0)
            Else
                xUser = New XElement("User")
                xUser.Add(New XAttribute("Name", Environment.UserName))
                xel.Add(xUser)
            End If
            Dim xSolveViewSels As XElement = xUser.Element("SolveViewSels")
            If xSolveViewSels Is Nothing Then
                xSolveViewSels = New XElement("SolveViewSels")
                xUser.Add(xSolveViewSels)
            End If
            xSolveViewSels.RemoveAll()
            For Each SolveView As String In SolveViews
                xSolveViewSels.Add(New XElement("SolveView", SolveView))
            Next
            SaveXdoc(_XDoc, path, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the SolveView texts in stored order. The element names of the children are not
    ''' checked.
    ''' </summary>
    Public Function GetUserSolveViewSels(path As String) As List(Of String)
        GetUserSolveViewSels = New List(Of String)
        Try
            If Not ValRootElem(path, "UserSelections", False) Then Return GetUserSolveViewSels
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            If xusers.Count > 0 Then
                Dim xUser As XElement = xusers(0)
                Dim xSolveViewSels As XElement = xUser.Element("SolveViewSels")
                If xSolveViewSels IsNot Nothing Then
                    For Each xSolveView As XElement In xSolveViewSels.Elements
                        GetUserSolveViewSels.Add(xSolveView.Value)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Stores only each OptSet's Code, so any other state of the OptSet objects is lost on the
    ''' round trip.
    ''' </summary>
    Public Sub SaveUserOptSetSels(path As String, OptSets As List(Of OptSet))
        Try
            CreateNewFileIfDontExist(path)
            If Not ValRootElem(path, "UserSelections", True) Then Exit Sub
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            Dim xUser As XElement = Nothing
            If xusers.Count > 0 Then
                xUser = xusers(0)
            Else
                xUser = New XElement("User")
                xUser.Add(New XAttribute("Name", Environment.UserName))
                xel.Add(xUser)
            End If
            Dim xOptSetSels As XElement = xUser.Element("OptSetSels")
            If xOptSetSels Is Nothing Then
                xOptSetSels = New XElement("OptSetSels")
                xUser.Add(xOptSetSels)
            End If
            ' Clearing before adding keeps the element an exact copy of OptSets, including the
            ' empty case.
            xOptSetSels.RemoveAll()
            For Each OptSet As OptSet In OptSets
                xOptSetSels.Add(New XElement("OptSet", OptSet.Code))
            Next
            SaveXdoc(_XDoc, path, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlike GetUserOptSels, the codes are not looked up in any defaults file. Each OptSet is
    ''' built from the stored text alone through New OptSet, so a code with no matching definition
    ''' still yields an entry.
    ''' </summary>
    Public Function GetUserOptSetSels(path As String) As List(Of OptSet)
        GetUserOptSetSels = New List(Of OptSet)
        Try
            If Not ValRootElem(path, "UserSelections", False) Then Return GetUserOptSetSels
            Dim _XDoc = XDocument.Load(path)
            Dim xel As XElement = _XDoc.Root.Element("UserSelections")
            Dim xusers As IEnumerable(Of XElement) = xel.Elements("User").Where(Function(w) CompValAtt(w, "Name", Environment.UserName))
            If xusers.Count > 0 Then
                Dim xUser As XElement = xusers(0)
                Dim xOptSetSels As XElement = xUser.Element("OptSetSels")
                If xOptSetSels IsNot Nothing Then
                    For Each xoptsetsel As XElement In xOptSetSels.Elements
                        ' An exception partway through still returns the OptSets built so far,
                        ' because the function's return variable is filled in place.
                        GetUserOptSetSels.Add(New OptSet(xoptsetsel.Value))
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Function


#End Region

End Module
