' Edits, deletes and looks up option groups, option selections and option sets kept in an XML
' file. Each routine checks the file with ValRootElem, loads the whole document, changes the
' matching elements in memory and writes the document back once with SaveXdoc, so a rejected file
' or an exception before the save leaves the file untouched. Groups are matched by their Name
' attribute, selections and sets by their Code attribute. The two find-and-replace routines carry
' a changed selection code into rule text and set membership, and FindReplaceOptSet returns the
' old and new set codes it produced.
Imports System.Collections.ObjectModel
Imports GarbeRen.Common.Models

Partial Public Module GarbeRenXml

	''' <summary>
	''' Change Base Values of an Option Group to new values
	''' </summary>
	''' <param name="path"></param>
	''' <param name="og"></param>
	''' <param name="tog"></param>
	''' <returns></returns>
	Public Function EditOptGroup(path As String, og As OptGroup, tog As OptGroup) As Boolean

		Try

			' A False result from ValRootElem ends the call before anything is loaded or saved.
			If Not ValRootElem(path, "OptGroups", False) Then
				Return False
			End If

			Dim xdoc = XDocument.Load(path)

			' ToList fixes the matches before the loop renames them, and every group with this
			' exact, case-sensitive Name receives tog's values.
			Dim lOptGroup = (From xOptGroup In xdoc.Root.Element("OptGroups").Elements("OptGroup")
						 Where xOptGroup.Attribute("Name").Value = og.Name).ToList

			For Each xOptGroup In lOptGroup
				xOptGroup.Attribute("Sort").Value = tog.Sort
				xOptGroup.Attribute("Name").Value = tog.Name
				xOptGroup.Attribute("Rule").Value = tog.Rule
				xOptGroup.Attribute("MultiSel").Value = tog.MultiSel
				xOptGroup.Attribute("RequireSel").Value = tog.RequireSel

				' Code is optional on a group, so it is added when absent instead of assigned.
				Dim xCode = xOptGroup.Attribute("Code")
				If xCode Is Nothing Then
					xOptGroup.Add(New XAttribute("Code", tog.Code))
				Else
					xOptGroup.Attribute("Code").Value = tog.Code
				End If

				' Option Selections - Default
				For Each xOptSel In xOptGroup.Element("OptSels").Elements

					' Without RequireSel no selection in the group may stay the default.
					If tog.RequireSel = False Then
						xOptSel.Attribute("IsDefault").Value = "False"
						Continue For
					End If

					' The one selection whose Code equals tog.DefaultSel.Code becomes the default
					' and loses its rule; tog.DefaultSel must not be Nothing here, or the catch
					' reports the error and nothing is saved.
					If xOptSel.Attribute("Code").Value = tog.DefaultSel.Code Then
						xOptSel.Attribute("IsDefault").Value = "True"
						'!!! CLEAR RULE
						xOptSel.Attribute("Rule").Value = ""
					Else
						xOptSel.Attribute("IsDefault").Value = "False"
					End If

				Next

			Next

			SaveXdoc(xdoc, path, True)

			Return True

		Catch ex As Exception
			' Any failure, including a missing attribute, is shown to the user and nothing is
			' saved.
			MsgBox(ex.Message)
			Return False
		End Try

	End Function

	''' <summary>
	''' Edits every selection with os.Code in place when the group name is unchanged, otherwise
	''' moves it into the group named by tos.OptGroup.Name with the new values.
	''' </summary>
	Public Function EditOptSel(path As String, os As OptSel, tos As OptSel) As Boolean

		Try

			If Not ValRootElem(path, "OptGroups", False) Then
				Return False
			End If

			Dim xdoc = XDocument.Load(path)

			' Find OptSel Records We Need 
			Dim lOptSel = (From xOptSel In xdoc.Root.Element("OptGroups").Elements("OptGroup").Elements("OptSels").Elements("OptSel")
							  Where xOptSel.Attribute("Code").Value = os.Code).ToList

			' The list is built first so that removing and re-adding elements cannot disturb the
			' loop.
			For Each xOptSel In lOptSel
				If os.OptGroup.Name = tos.OptGroup.Name Then
					xOptSel.Attribute("Code").Value = tos.Code
					xOptSel.Attribute("Name").Value = tos.Name
					xOptSel.Attribute("Rule").Value = tos.Rule
					xOptSel.Attribute("Abbr").Value = tos.Abbr
					If xOptSel.Attribute("IncludeAllOptSets") IsNot Nothing Then
						xOptSel.Attribute("IncludeAllOptSets").Value = tos.IncludeAllOptSets
					Else
						xOptSel.Add(New XAttribute("IncludeAllOptSets", tos.IncludeAllOptSets))
					End If
				Else
					' Remove Option From Option Group
					xOptSel.Remove()
					' Remove detaches the element but keeps its attributes, so the same XElement
					' is edited below and appended to the target group; the target is sought by
					' Name among all children of OptGroups.
					Dim lOptGroup = From xOptGroup In xdoc.Root.Element("OptGroups").Elements
									 Where xOptGroup.Attribute("Name").Value = tos.OptGroup.Name
					' No target group means an early False before SaveXdoc, so the file still
					' holds the selection in its old group.
					If lOptGroup.Count < 1 Then
						Return False
					End If
					' Add New OptSel to another OptGroup
					' The moved element takes the edited values, as the in-place edit above does.
					xOptSel.Attribute("Code").Value = tos.Code
					xOptSel.Attribute("Name").Value = tos.Name
					xOptSel.Attribute("Rule").Value = tos.Rule
					xOptSel.Attribute("Abbr").Value = tos.Abbr

					If xOptSel.Attribute("IncludeAllOptSets") IsNot Nothing Then
						xOptSel.Attribute("IncludeAllOptSets").Value = tos.IncludeAllOptSets
					Else
						xOptSel.Add(New XAttribute("IncludeAllOptSets", tos.IncludeAllOptSets))
					End If
					' The moved selection is appended, so it ends up last in the target group.
					lOptGroup(0).Element("OptSels").Add(xOptSel)
				End If
			Next

			SaveXdoc(xdoc, path, True)

			Return True

		Catch ex As Exception
			' Failures here return False with no message, unlike EditOptGroup.
			Return False
		End Try

	End Function

	Public Function EditOptSet(path As String, ost As OptSet, tost As OptSet) As Boolean

		Try

			If Not ValRootElem(path, "OptSets", False) Then
				Return False
			End If

			Dim xdoc = XDocument.Load(path)

			' Every set with the old Code is rewritten with tost's Code, Name and Description.
			Dim lOptSet = (From xOptSet In xdoc.Root.Element("OptSets").Elements("OptSet")
						   Where xOptSet.Attribute("Code").Value = ost.Code).ToList

			For Each xOptSet In lOptSet
				xOptSet.Attribute("Code").Value = tost.Code
				xOptSet.Attribute("Name").Value = tost.Name
				Dim xDesc = xOptSet.Attribute("Description")
				If xDesc IsNot Nothing Then
					xOptSet.Attribute("Description").Value = tost.Description
				Else
					xOptSet.Add(New XAttribute("Description", tost.Description))
				End If
				Try
					' All existing OptSels children are dropped, whatever their number, so the
					' list below fully replaces membership.
					xOptSet.Elements("OptSels").Remove()
				Catch ex As Exception

				End Try

				' Each member is stored as its code text; selections with codes A and B give
				' OptSels holding OptSel A and OptSel B in that order.
				Dim xOptSels As New XElement("OptSels")
				For Each sel In tost.OptSels
					xOptSels.Add(New XElement("OptSel", sel.Code))
				Next

				xOptSet.Add(xOptSels)

			Next

			SaveXdoc(xdoc, path, True)

			Return True

		Catch ex As Exception
			Return False
		End Try

	End Function

	Public Sub FindReplaceOptSelRules(path As String, findOS As OptSel, replaceOS As OptSel)

		Try

			If Not ValRootElem(path, "OptGroups", False) Then
				Return
			End If

			' Codes are matched as whole space-delimited tokens: rule "a and b" is padded to " a
			' and b ", " a " becomes " x ", and trimming gives "x and b".
			Dim sFind = " " & findOS.Code & " "
			Dim sRepl = " " & replaceOS.Code & " "

			Dim xdoc = XDocument.Load(path)

			Dim lOptGroup = (From xOptGroup In xdoc.Root.Element("OptGroups").Elements()
							Select xOptGroup).ToList

			For Each xOptGroup In lOptGroup

				Dim xattrOptGroupRule = xOptGroup.Attribute("Rule")
				If xattrOptGroupRule IsNot Nothing AndAlso Not String.IsNullOrEmpty(xattrOptGroupRule.Value) Then
					Dim sRule = xattrOptGroupRule.Value.ToLower()
					Dim sNewRule = (" " + sRule + " ").Replace(sFind.ToLower(), sRepl.ToLower())
					sNewRule = sNewRule.Trim()
					' Only changed rules are rewritten, passed through OptRule with the loaded
					' document, and the stored value is its GetRuleString result; unchanged rules
					' keep their original casing.
					If sRule.ToLower <> sNewRule.ToLower Then
						xattrOptGroupRule.Value = New OptRule(xdoc, sNewRule).GetRuleString()
					End If
				End If

				' Every child of OptGroups needs an OptSels element, or the catch shows the error
				' and nothing is saved.
				Dim lOptSel = (From xOptSel In xOptGroup.Element("OptSels").Elements
							   Select xOptSel).ToList

				For Each xOptSel In lOptSel
					Dim xattrOptSelRule = xOptSel.Attribute("Rule")
					If xattrOptSelRule IsNot Nothing AndAlso Not String.IsNullOrEmpty(xattrOptSelRule.Value) Then
						Dim sRule = xattrOptSelRule.Value.ToLower()
						Dim sNewRule = (" " + sRule + " ").Replace(sFind.ToLower(), sRepl.ToLower())
						sNewRule = sNewRule.Trim()
						If sRule.ToLower <> sNewRule.ToLower Then
							xattrOptSelRule.Value = New OptRule(xdoc, sNewRule).GetRuleString()
						End If
					End If
				Next
			Next

			' The file is written even when no rule changed.
			SaveXdoc(xdoc, path, True)

		Catch ex As Exception
			MsgBox(ex.Message)
		End Try

	End Sub

	Public Function FindReplaceOptSet(path As String, findOS As OptSel, replaceOS As OptSel) As List(Of FindReplace)

		Dim lFindReplace As New List(Of FindReplace)

		Try

			If Not ValRootElem(path, "OptSets", False) Then
				Return lFindReplace
			End If

			Dim xdoc = XDocument.Load(path)

			' For each set listing findOS.Code, the member code, the set Code and the set Name are
			' all rewritten.
			Dim lOptSet = (From xOptSet In xdoc.Root.Element("OptSets").Elements()
							Select xOptSet).ToList

			For Each xOptSet In lOptSet
				Dim lOptSel = (From xOptSel In xOptSet.Element("OptSels").Elements
								Where xOptSel.Value = findOS.Code).ToList

				If lOptSel.Count < 1 Then
					Continue For
				End If

				' The code is captured before rewriting so the returned pair holds the pre-edit
				' value.
				Dim sOldCode = xOptSet.Attribute("Code").Value

				' Replace OptSel in OptSet
				For Each xOptSel In xOptSet.Element("OptSels").Elements
					If xOptSel.Value = findOS.Code Then
						xOptSel.Value = replaceOS.Code

						'Replace OptSet Code
						Dim sNewCode As String = ""
						' Dot-separated parts equal to findOS.Abbr are swapped: Code "R.L.S" with
						' Abbr L replaced by M becomes "R.M.S".
						For Each sCode In xOptSet.Attribute("Code").Value.Split("."c)
							If sNewCode.Length > 0 Then sNewCode &= "."
							If sCode = findOS.Abbr Then
								sNewCode &= replaceOS.Abbr
							Else
								sNewCode &= sCode
							End If
						Next
						xOptSet.Attribute("Code").Value = sNewCode

						'Replace OptSet Name
						Dim sNewName As String = ""
						' Comma-separated parts are trimmed and rejoined with ", ": Name
						' "Red,Large" with Large replaced by Medium becomes "Red, Medium".
						For Each sName In xOptSet.Attribute("Name").Value.Split(","c)
							If sNewName.Length > 0 Then sNewName &= ", "
							If sName.Trim = findOS.Name.Trim Then
								sNewName &= replaceOS.Name
							Else
								sNewName &= sName.Trim
							End If
						Next
						xOptSet.Attribute("Name").Value = sNewName

						' Only sets whose Code actually changed are reported.
						If sOldCode <> sNewCode Then
							lFindReplace.Add(New FindReplace(sOldCode, sNewCode))
						End If

						Exit For ' Only need to find one option only need to find it once in set
					End If
				Next

			Next

			SaveXdoc(xdoc, path, True)

		Catch ex As Exception
		End Try

		' Exceptions are swallowed, so the pairs gathered so far are returned even if the file was
		' never saved.
		Return lFindReplace

	End Function

	Public Function DelOptGroup(path As String, og As OptGroup) As Boolean

		Try

			If Not ValRootElem(path, "OptGroups", False) Then
				Return False
			End If

			Dim xdoc = XDocument.Load(path)

			' Every group with this Name is removed; no match still saves and returns True.
			Dim lOptGroup = (From xOptGroup In xdoc.Root.Element("OptGroups").Elements("OptGroup")
						 Where xOptGroup.Attribute("Name").Value = og.Name).ToList

			For Each xOptGroup In lOptGroup
				xOptGroup.Remove()
			Next

			SaveXdoc(xdoc, path, True)

			Return True

		Catch ex As Exception
			Return False
		End Try

	End Function

	Public Function DelOptSel(path As String, os As OptSel) As Boolean

		Try

			If Not ValRootElem(path, "OptGroups", False) Then
				Return False
			End If

			Dim xdoc = XDocument.Load(path)

			Dim lOptSel = (From xOptSel In xdoc.Root.Element("OptGroups").Elements("OptGroup").Elements("OptSels").Elements("OptSel")
							  Where xOptSel.Attribute("Code").Value = os.Code).ToList
			' Only the first selection with this Code is removed; with no match, indexing the
			' empty list throws and the result is False.
			lOptSel(0).Remove()
			SaveXdoc(xdoc, path, True)
			Return True

		Catch ex As Exception
			Return False
		End Try

	End Function

	Public Function DelOptSet(path As String, ost As OptSet) As Boolean

		Try

			If Not ValRootElem(path, "OptSets", False) Then
				Return False
			End If

			Dim xdoc = XDocument.Load(path)

			Dim lOptSet = (From xOptSet In xdoc.Root.Element("OptSets").Elements("OptSet")
						   Where xOptSet.Attribute("Code").Value = ost.Code).ToList

			' As with selections, only the first set with this Code is removed and a missing code
			' yields False.
			lOptSet(0).Remove()

			SaveXdoc(xdoc, path, True)

			Return True

		Catch ex As Exception
			Return False
		End Try

	End Function

	Public Function DelOptSets(path As String, ostList As List(Of OptSet)) As Boolean

		Dim xOptSet As XElement

		Try

			If Not ValRootElem(path, "OptSets", False) Then
				Return False
			End If

			Dim xdoc = XDocument.Load(path)

			For Each ost In ostList

				' Every set with each listed Code is removed in one load and save, and codes with
				' no match are skipped.
				Dim lOptSet = (From xOptSet1 In xdoc.Root.Element("OptSets").Elements("OptSet")
							   Where xOptSet1.Attribute("Code").Value = ost.Code).ToList

				For Each xOptSet In lOptSet
					xOptSet.Remove()
				Next

			Next

			SaveXdoc(xdoc, path, True)

			Return True

		Catch ex As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Get Option Selection Object Based On Code Match
	''' </summary>
	''' <param name="path"></param>
	''' <param name="osTmp"></param>
	''' <param name="IncludeLinks"></param>
	''' <returns></returns>
	Public Function GetOptSel(path As String, osTmp As OptSel, Optional IncludeLinks As Boolean = True) As OptSel

		' The Code comparison here ignores case, unlike the edit and delete routines.
		Try

			If Not ValRootElem(path, "OptGroups", False) Then
				Return Nothing
			End If

			Dim xdoc = XDocument.Load(path)
			Dim lOptGroup = From xelem In xdoc.Root.Element("OptGroups").Elements("OptGroup")

			If lOptGroup.Count > 0 Then

				' Search Current File First
				For Each xelem In lOptGroup
					For Each xItm In xelem.Element("OptSels").Elements
						If xItm.Attribute("Code").Value.ToLower = osTmp.Code.ToLower Then
							' The group gets an empty OptSels collection, so the returned
							' selection's group does not list its siblings.
							Dim og As New OptGroup(CStr(xelem.Attribute("Sort")), CStr(xelem.Attribute("Name")), xelem.Attribute("Rule").Value, CBool(xelem.Attribute("MultiSel").Value), CBool(xelem.Attribute("RequireSel").Value), Nothing)
							Dim xattrCode = xelem.Attribute("Code")
							If xattrCode IsNot Nothing Then og.Code = xattrCode.Value
							og.OptSels = New ObservableCollection(Of OptSel)
							Dim os As New OptSel(xItm.Attribute("Code").Value, xItm.Attribute("Name").Value, xItm.Attribute("Rule").Value, xItm.Attribute("Abbr").Value, CBool(xItm.Attribute("IsDefault").Value), og)
							If xItm.Attribute("IncludeAllOptSets") IsNot Nothing Then
								' IncludeAllOptSets keeps the OptSel default when the attribute is
								' absent.
								os.IncludeAllOptSets = CBool(xItm.Attribute("IncludeAllOptSets"))
							End If
							Return os
						End If
					Next
				Next

			End If

			' Search Linked Files If Requested
			If IncludeLinks Then

				' Linked files are searched in order with IncludeLinks False, so links are
				' followed only one level deep and the first hit wins.
				For Each optLink In GetOptionLinks(path)

					Dim os = GetOptSel(optLink.FilePath, osTmp, False)

					If Not os Is Nothing Then
						Return os
					End If

				Next

			End If

			Return Nothing

		Catch ex As Exception
			' Any error, including a missing attribute, yields Nothing just as no match does.
			Return Nothing
		End Try

	End Function

End Module
