' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.PlottingServices), written from GarbeRen's callers:
' the sheet list of a publish (DSD) written to and read from a plain INI-like file, and the progress dialog.
Imports System.IO

Namespace Autodesk.AutoCAD.PlottingServices

    Public Enum SheetType
        MultiDwf = 1
        MultiDwfx = 2
        MultiPdf = 3
    End Enum

    Public Class DsdEntry
        Public Property DwgName As String = ""
        Public Property Layout As String = ""
        Public Property Title As String = ""
        Public Property Nps As String = ""
        Public Property NpsSourceDwg As String = ""
    End Class

    Public Class DsdEntryCollection
        Inherits System.Collections.ObjectModel.Collection(Of DsdEntry)
    End Class

    ''' <summary>
    ''' A publish list. The file holds one "[Sheet:title]" section a sheet (DWG=, Layout=, Setup=,
    ''' SetupSource=, OriginalSheetPath= the drawing's path relative to the file's folder) and a "[Target]"
    ''' section (Type=, Destination=, Copies=).
    ''' </summary>
    Public Class DsdData
        Implements IDisposable

        Private _entries As New DsdEntryCollection()

        Public Property SheetType As SheetType = SheetType.MultiDwf
        Public Property NoOfCopies As Integer = 1
        Public Property DestinationName As String = ""

        Public Sub SetDsdEntryCollection(entries As DsdEntryCollection)
            _entries = entries
        End Sub

        Public Function GetDsdEntryCollection() As DsdEntryCollection
            Return _entries
        End Function

        Public Sub WriteDsd(fileName As String)
            Dim folder = Path.GetDirectoryName(Path.GetFullPath(fileName))
            Dim lines As New List(Of String)
            For Each e In _entries
                lines.Add("[Sheet:" & e.Title & "]")
                lines.Add("DWG=" & e.DwgName)
                lines.Add("Layout=" & e.Layout)
                lines.Add("Setup=" & e.Nps)
                lines.Add("SetupSource=" & e.NpsSourceDwg)
                lines.Add("OriginalSheetPath=" & RelativePath(folder, e.DwgName))
            Next
            lines.Add("[Target]")
            lines.Add("Type=" & SheetType.ToString())
            lines.Add("Destination=" & DestinationName)
            lines.Add("Copies=" & NoOfCopies)
            File.WriteAllLines(fileName, lines)
        End Sub

        Public Sub ReadDsd(fileName As String)
            _entries = New DsdEntryCollection()
            Dim cur As DsdEntry = Nothing
            For Each line In File.ReadAllLines(fileName)
                If line.StartsWith("[Sheet:") Then
                    cur = New DsdEntry() With {.Title = line.Substring(7).TrimEnd("]"c)}
                    _entries.Add(cur)
                    Continue For
                ElseIf line = "[Target]" Then
                    cur = Nothing
                    Continue For
                End If
                Dim eq = line.IndexOf("="c)
                If eq < 0 Then Continue For
                Dim key = line.Substring(0, eq), value = line.Substring(eq + 1)
                If cur IsNot Nothing Then
                    Select Case key
                        Case "DWG" : cur.DwgName = value
                        Case "Layout" : cur.Layout = value
                        Case "Setup" : cur.Nps = value
                        Case "SetupSource" : cur.NpsSourceDwg = value
                    End Select
                Else
                    Select Case key
                        Case "Type" : SheetType = CType([Enum].Parse(GetType(SheetType), value), SheetType)
                        Case "Destination" : DestinationName = value
                        Case "Copies" : NoOfCopies = CInt(value)
                    End Select
                End If
            Next
        End Sub

        Private Shared Function RelativePath(folder As String, target As String) As String
            Try
                Dim from As New Uri(folder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar)
                Dim rel = from.MakeRelativeUri(New Uri(Path.GetFullPath(target)))
                Return Uri.UnescapeDataString(rel.ToString()).Replace("/"c, "\"c)
            Catch ex As System.Exception
                Return target
            End Try
        End Function

        ''' <summary>
        ''' Frees nothing in this stub, unlike AutoCAD, where DsdData wraps a native object that
        ''' Dispose releases.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The progress window of a plot or publish: keeps its settings, shows nothing.</summary>
    Public Class PlotProgressDialog
        Implements IDisposable

        ''' <summary>
        ''' All three arguments are ignored and no window is created in this stub, unlike AutoCAD,
        ''' where the constructor makes the native progress dialog that a plot or publish reports
        ''' to.
        ''' </summary>
        Public Sub New(isPreview As Boolean, numberOfSheets As Integer, showCancelSheetButton As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
