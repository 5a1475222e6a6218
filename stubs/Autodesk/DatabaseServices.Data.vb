' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices), written from GarbeRen's callers:
' dictionaries, Xrecords, result buffers and typed values.
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Holds only six of AutoCAD's DxfCode members, with the same numbers as AutoCAD uses. Any
    ''' other code can still be given to TypedValue as a plain integer.
    ''' </summary>
    Public Enum DxfCode
        Start = 0
        Text = 1
        Real = 40
        Bool = 290
        SoftPointerId = 330
        HardPointerId = 340
    End Enum

    Public Structure TypedValue
        Private ReadOnly _code As Short
        Private ReadOnly _value As Object

        Public Sub New(typeCode As Integer, value As Object)
            _code = CShort(typeCode)
            _value = value
        End Sub

        Public ReadOnly Property TypeCode As Short
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return _value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "(" & _code & "," & Convert.ToString(_value) & ")"
        End Function
    End Structure

    Public NotInheritable Class ResultBuffer
        Implements IEnumerable(Of TypedValue), IDisposable

        Friend ReadOnly _values As New List(Of TypedValue)

        Public Sub New()
        End Sub

        Public Sub New(ParamArray values As TypedValue())
            _values.AddRange(values)
        End Sub

        Public Sub Add(value As TypedValue)
            _values.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return _values.ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of TypedValue) Implements IEnumerable(Of TypedValue).GetEnumerator
            Return _values.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' Dispose does nothing in this stub. In AutoCAD, a ResultBuffer wraps native memory that
        ''' Dispose frees.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Xrecord
        Inherits DBObject

        Friend _data As List(Of TypedValue)

        Public Property Data As ResultBuffer
            Get
                If _data Is Nothing Then Return Nothing
                Return New ResultBuffer(_data.ToArray())
            End Get
            Set(value As ResultBuffer)
                _data = If(value Is Nothing, Nothing, New List(Of TypedValue)(value.AsArray()))
            End Set
        End Property
    End Class

    Public Structure DBDictionaryEntry
        Public Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
    End Structure

    ''' <summary>Named objects it owns; names are not case-sensitive; erased entries drop out.
    ''' Enumerates DBDictionaryEntry values (only the untyped IEnumerable, so that Contains called with a
    ''' late-bound key resolves among its own overloads).</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable

        Friend _keys As New List(Of String)
        Friend _ids As New List(Of ObjectId)
        Friend _treatElementsAsHard As Boolean

        Public Property TreatElementsAsHard As Boolean
            Get
                Return _treatElementsAsHard
            End Get
            Set(value As Boolean)
                _treatElementsAsHard = value
            End Set
        End Property

        Private Function IndexOf(key As String) As Integer
            For i = 0 To _keys.Count - 1
                If String.Equals(_keys(i), key, StringComparison.OrdinalIgnoreCase) AndAlso Not _ids(i).IsErased Then Return i
            Next
            Return -1
        End Function

        Public Function Contains(key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function

        Public Function Contains(id As ObjectId) As Boolean
            Return _ids.Contains(id) AndAlso Not id.IsErased
        End Function

        Public Function GetAt(key As String) As ObjectId
            Dim i = IndexOf(key)
            If i < 0 Then Throw New Exception(ErrorStatus.KeyNotFound, "Key not found: " & key)
            Return _ids(i)
        End Function

        ''' <summary>Puts obj under key (replacing an earlier entry of that key); adds obj to the database when it isn't there yet.</summary>
        Public Function SetAt(key As String, obj As DBObject) As ObjectId
            If _db Is Nothing Then Throw New Exception(ErrorStatus.NotApplicable, "The dictionary is not in a database.")
            If obj.Database Is Nothing Then
                _db.Add(obj, ObjectId)
            Else
                obj._ownerId = ObjectId
            End If
            Dim i = IndexOf(key)
            If i >= 0 Then
                If _ids(i) <> obj.ObjectId Then _ids(i).Target.Erase()
                _keys.RemoveAt(i)
                _ids.RemoveAt(i)
            End If
            _keys.Add(key)
            _ids.Add(obj.ObjectId)
            Return obj.ObjectId
        End Function

        ''' <summary>Takes the entry out of the dictionary (the object itself stays).</summary>
        Public Function Remove(key As String) As ObjectId
            Dim i = IndexOf(key)
            If i < 0 Then Throw New Exception(ErrorStatus.KeyNotFound, "Key not found: " & key)
            Dim id = _ids(i)
            _keys.RemoveAt(i)
            _ids.RemoveAt(i)
            Return id
        End Function

        Public Sub Remove(id As ObjectId)
            Dim i = _ids.IndexOf(id)
            If i < 0 Then Throw New Exception(ErrorStatus.KeyNotFound)
            _keys.RemoveAt(i)
            _ids.RemoveAt(i)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Count()
            End Get
        End Property

        Friend Function Entries() As IEnumerable(Of DBDictionaryEntry)
            Dim l As New List(Of DBDictionaryEntry)
            For i = 0 To _keys.Count - 1
                If Not _ids(i).IsErased Then l.Add(New DBDictionaryEntry(_keys(i), _ids(i)))
            Next
            Return l
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entries().GetEnumerator()
        End Function

        Friend Overrides Sub CloneFields()
            _keys = New List(Of String)
            _ids = New List(Of ObjectId)
        End Sub

        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each oid In _ids
                If Not oid.IsNull AndAlso oid.IsValid Then oid.Target.Erase(erasing)
            Next
        End Sub
    End Class

End Namespace
