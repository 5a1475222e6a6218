' Stands in for AutoCAD's .NET API (the drawing file behind Database.SaveAs and ReadDwgFile), written from
' GarbeRen's callers: a plain text file of the stand-in's own, one object after another, field by field.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Marks a field the drawing file leaves out.</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Friend NotInheritable Class TransientAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Format: first line "GARBEREN-STANDIN-DRAWING 1"; then the header ("HEADER:type{" ... "}") and each object
    ''' ("OBJECT:type{" ... "}"). Inside braces each field is a line "name=type=value", "name!" (nothing),
    ''' "name#type#count" followed by its items (named "-"), or "name:type{" ... "}" for a nested object.
    ''' Ids are written as hexadecimal handles.
    ''' </summary>
    Friend NotInheritable Class DrawingFile
        Private Const Magic As String = "GARBEREN-STANDIN-DRAWING 1"
        Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly

        Private Sub New()
        End Sub

        Friend Shared Sub Write(db As Database, fileName As String)
            ' Always writes text, unlike AutoCAD's SaveAs, which writes a binary DWG file.
            Using w As New StreamWriter(fileName, False, New Text.UTF8Encoding(False))
                w.WriteLine(Magic)
                WriteComposite(w, "HEADER", db._header)
                For Each o In db.AllObjects.OrderBy(Function(x) x._handle)
                    WriteComposite(w, "OBJECT", o)
                Next
            End Using
        End Sub

        Friend Shared Function Read(db As Database, fileName As String) As Tuple(Of DatabaseHeader, List(Of DBObject))
            Dim lines = File.ReadAllLines(fileName)
            ' Only files this stub wrote, starting with the Magic line, are read; a real DWG file,
            ' which AutoCAD's ReadDwgFile opens, is rejected here with InvalidDwgVersion.
            If lines.Length = 0 OrElse lines(0) <> Magic Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidDwgVersion, "Not a drawing of this stand-in: " & fileName)
            Dim pos = 1
            Dim header As DatabaseHeader = Nothing
            Dim objs As New List(Of DBObject)
            While pos < lines.Length
                Dim v = ReadValue(lines, pos, db, Nothing)
                If TypeOf v Is DatabaseHeader Then header = DirectCast(v, DatabaseHeader) Else objs.Add(DirectCast(v, DBObject))
            End While
            Return Tuple.Create(header, objs)
        End Function

        Private Shared Iterator Function FieldsOf(t As Type) As IEnumerable(Of FieldInfo)
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each f In t.GetFields(Flags)
                    If Not f.IsDefined(GetType(TransientAttribute), False) AndAlso Not f.IsLiteral AndAlso Not f.IsStatic Then Yield f
                Next
                t = t.BaseType
            End While
        End Function

        ''' <summary>A type's name in the file: List&lt;T&gt;, the bare name of a System type, the name below Autodesk.AutoCAD otherwise.</summary>
        Private Shared Function TypeToken(t As Type) As String
            If t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(List(Of)) Then Return "List<" & TypeToken(t.GetGenericArguments()(0)) & ">"
            If t.Namespace = "System" Then Return t.Name
            Return t.FullName.Replace("Autodesk.AutoCAD.", "")
        End Function

        Private Shared Function FindType(token As String) As Type
            If token.StartsWith("List<") Then Return GetType(List(Of)).MakeGenericType(FindType(token.Substring(5, token.Length - 6)))
            If Not token.Contains(".") Then Return Type.GetType("System." & token, True)
            ' Aec types keep their full name; AutoCAD's are written without "Autodesk.AutoCAD.".
            Return If(GetType(DrawingFile).Assembly.GetType(token), GetType(DrawingFile).Assembly.GetType("Autodesk.AutoCAD." & token, True))
        End Function

#Region "Writing"

        Private Shared Sub WriteComposite(w As TextWriter, name As String, value As Object)
            w.WriteLine(name & ":" & TypeToken(value.GetType()) & "{")
            For Each f In FieldsOf(value.GetType())
                WriteField(w, f.Name, f.GetValue(value))
            Next
            w.WriteLine("}")
        End Sub

        Private Shared Sub WriteField(w As TextWriter, name As String, value As Object)
            If value Is Nothing Then
                w.WriteLine(name & "!")
                Return
            End If
            Dim s = EncodeSimple(value)
            If s IsNot Nothing Then
                w.WriteLine(name & "=" & TypeToken(value.GetType()) & "=" & s)
            ElseIf TypeOf value Is IList Then
                Dim l = DirectCast(value, IList)
                w.WriteLine(name & "#" & TypeToken(value.GetType()) & "#" & l.Count)
                For Each item In l
                    WriteField(w, "-", item)
                Next
            Else
                WriteComposite(w, name, value)
            End If
        End Sub

        ''' <summary>The one-line text of a simple value (structures included); Nothing for lists and objects.</summary>
        Private Shared Function EncodeSimple(v As Object) As String
            Dim ci = CultureInfo.InvariantCulture
            Select Case True
                Case TypeOf v Is String
                    Return DirectCast(v, String).Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n")
                Case TypeOf v Is Double
                    Return DirectCast(v, Double).ToString("R", ci)
                Case TypeOf v Is [Enum]
                    Return Convert.ToInt64(v).ToString(ci)
                Case TypeOf v Is Boolean, TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Long, TypeOf v Is Byte
                    Return Convert.ToString(v, ci)
                Case TypeOf v Is ObjectId
                    Return DirectCast(v, ObjectId).Handle.ToString()
                Case TypeOf v Is Point3d
                    Dim p = DirectCast(v, Point3d)
                    Return String.Join(" ", p.X.ToString("R", ci), p.Y.ToString("R", ci), p.Z.ToString("R", ci))
                Case TypeOf v Is Vector3d
                    Dim p = DirectCast(v, Vector3d)
                    Return String.Join(" ", p.X.ToString("R", ci), p.Y.ToString("R", ci), p.Z.ToString("R", ci))
                Case TypeOf v Is Point2d
                    Dim p = DirectCast(v, Point2d)
                    Return String.Join(" ", p.X.ToString("R", ci), p.Y.ToString("R", ci))
                Case TypeOf v Is Matrix3d
                    Return DirectCast(v, Matrix3d).ToString()
                Case TypeOf v Is Color
                    Return DirectCast(v, Color).Encode()
                Case TypeOf v Is TypedValue
                    ' "code type value", or "code !" without a value
                    Dim tv = DirectCast(v, TypedValue)
                    If tv.Value Is Nothing Then Return tv.TypeCode & " !"
                    Return tv.TypeCode & " " & TypeToken(tv.Value.GetType()) & " " & EncodeSimple(tv.Value)
            End Select
            Return Nothing
        End Function

#End Region

#Region "References"

        ''' <summary>True when a field of o (an id, a list of ids, or typed values) holds target.</summary>
        Friend Shared Function RefersTo(o As DBObject, target As ObjectId) As Boolean
            For Each f In FieldsOf(o.GetType())
                If f.Name = "_ownerId" Then Continue For
                If Holds(f.GetValue(o), target) Then Return True
            Next
            Return False
        End Function

        Private Shared Function Holds(v As Object, target As ObjectId) As Boolean
            If TypeOf v Is ObjectId Then Return DirectCast(v, ObjectId) = target
            If TypeOf v Is TypedValue Then Return Holds(DirectCast(v, TypedValue).Value, target)
            If TypeOf v Is IList Then
                For Each item In DirectCast(v, IList)
                    If Holds(item, target) Then Return True
                Next
            End If
            Return False
        End Function

#End Region

#Region "Reading"

        ''' <summary>Reads the value that starts at lines(pos); returns it with pos past it. The first of
        ''' ":=#!" after the name tells what follows (names hold none of them).</summary>
        Private Shared Function ReadValue(lines As String(), ByRef pos As Integer, db As Database, ByRef name As String) As Object
            Dim line = lines(pos)
            pos += 1
            Dim k = line.IndexOfAny(":=#!".ToCharArray())
            name = line.Substring(0, k)
            Dim rest = line.Substring(k + 1)
            Select Case line(k)
                Case "!"c
                    Return Nothing
                Case ":"c
                    ' an object (only classes come here: structures are simple values); fields marked
                    ' Transient start empty, the database sets its own link
                    Dim t = FindType(rest.Substring(0, rest.Length - 1))
                    Dim obj = FormatterServices.GetUninitializedObject(t)
                    Dim fields = FieldsOf(t).ToDictionary(Function(f) f.Name)
                    While lines(pos) <> "}"
                        Dim fname As String = Nothing
                        Dim fv = ReadValue(lines, pos, db, fname)
                        fields(fname).SetValue(obj, fv)
                    End While
                    pos += 1
                    Return obj
                Case "#"c
                    Dim h = rest.LastIndexOf("#"c)
                    Dim l = DirectCast(Activator.CreateInstance(FindType(rest.Substring(0, h))), IList)
                    For i = 1 To Integer.Parse(rest.Substring(h + 1), CultureInfo.InvariantCulture)
                        l.Add(ReadValue(lines, pos, db, Nothing))
                    Next
                    Return l
                Case Else
                    Dim e = rest.IndexOf("="c)
                    Return DecodeSimple(FindType(rest.Substring(0, e)), rest.Substring(e + 1), db)
            End Select
        End Function

        Private Shared Function DecodeSimple(t As Type, s As String, db As Database) As Object
            Dim ci = CultureInfo.InvariantCulture
            Dim d = Function(i As Integer) Double.Parse(s.Split(" "c)(i), ci)
            Select Case True
                Case t Is GetType(String)
                    Dim sb As New Text.StringBuilder()
                    Dim i = 0
                    While i < s.Length
                        If s(i) = "\"c AndAlso i + 1 < s.Length Then
                            i += 1
                            sb.Append(If(s(i) = "n"c, vbLf, If(s(i) = "r"c, vbCr, s(i).ToString())))
                        Else
                            sb.Append(s(i))
                        End If
                        i += 1
                    End While
                    Return sb.ToString()
                Case t.IsEnum
                    Return [Enum].ToObject(t, Long.Parse(s, ci))
                Case t Is GetType(ObjectId)
                    Dim hv = Convert.ToInt64(s, 16)
                    Return If(hv = 0, ObjectId.Null, New ObjectId(db, hv))
                Case t Is GetType(Point3d)
                    Return New Point3d(d(0), d(1), d(2))
                Case t Is GetType(Vector3d)
                    Return New Vector3d(d(0), d(1), d(2))
                Case t Is GetType(Point2d)
                    Return New Point2d(d(0), d(1))
                Case t Is GetType(Matrix3d)
                    Return Matrix3d.Parse(s)
                Case t Is GetType(Color)
                    Return Color.Decode(s)
                Case t Is GetType(TypedValue)
                    Dim parts = s.Split(New Char() {" "c}, 3)
                    If parts(1) = "!" Then Return New TypedValue(Integer.Parse(parts(0), ci), Nothing)
                    Return New TypedValue(Integer.Parse(parts(0), ci), DecodeSimple(FindType(parts(1)), parts(2), db))
                Case Else
                    Return Convert.ChangeType(s, t, ci)
            End Select
        End Function

#End Region

    End Class

End Namespace
