' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.Colors), written from GarbeRen's callers:
' a colour by index (ACI), by layer, by block or by RGB.

Namespace Autodesk.AutoCAD.Colors

    ''' <summary>
    ''' Colours are stored as a method plus either an index or RGB bytes. FromColorIndex forces 256
    ''' for ByLayer and 0 for ByBlock. Encode gives the text form that Equals and GetHashCode
    ''' compare.
    ''' </summary>
    Public Enum ColorMethod
        ByBlock = &HC1
        ByLayer = &HC0
        ByColor = &HC2
        ByAci = &HC3
    End Enum

    Public NotInheritable Class Color
        Private ReadOnly _method As ColorMethod
        Private ReadOnly _index As Short
        Private ReadOnly _r As Byte, _g As Byte, _b As Byte

        ' RGB of the index colours 1 to 9 (the stand-in knows no others)
        Private Shared ReadOnly Palette As Integer(,) = {
            {255, 0, 0}, {255, 255, 0}, {0, 255, 0}, {0, 255, 255}, {0, 0, 255},
            {255, 0, 255}, {255, 255, 255}, {128, 128, 128}, {192, 192, 192}}
        Private Shared ReadOnly Names As String() = {"red", "yellow", "green", "cyan", "blue", "magenta", "white"}

        Private Sub New(method As ColorMethod, index As Short, r As Byte, g As Byte, b As Byte)
            _method = method
            _index = index
            _r = r : _g = g : _b = b
        End Sub

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Select Case method
                Case ColorMethod.ByLayer : index = 256
                Case ColorMethod.ByBlock : index = 0
            End Select
            Return New Color(method, index, 0, 0, 0)
        End Function

        Public Shared Function FromRgb(r As Byte, g As Byte, b As Byte) As Color
            Return New Color(ColorMethod.ByColor, 0, r, g, b)
        End Function

        ''' <summary>The index colour; for an RGB colour, the index colour nearest to it.</summary>
        Public ReadOnly Property ColorIndex As Short
            Get
                If _method <> ColorMethod.ByColor Then Return _index
                ' Only index colours 1 to 9 are candidates here, while AutoCAD searches its whole
                ' index palette.
                Dim best As Short = 1
                Dim bestD = Double.MaxValue
                For i = 0 To Palette.GetLength(0) - 1
                    Dim d = (Palette(i, 0) - _r) ^ 2 + (Palette(i, 1) - _g) ^ 2 + (Palette(i, 2) - _b) ^ 2
                    If d < bestD Then
                        bestD = d
                        best = CShort(i + 1)
                    End If
                Next
                Return best
            End Get
        End Property

        ''' <summary>The RGB value; an index colour beyond 9 is taken as grey.</summary>
        Public ReadOnly Property ColorValue As System.Drawing.Color
            Get
                If _method = ColorMethod.ByColor Then Return System.Drawing.Color.FromArgb(_r, _g, _b)
                ' Any index outside 1 to 9 comes out grey here, while AutoCAD gives each of its
                ' 255 index colours its own RGB value.
                If _index < 1 OrElse _index > 9 Then Return System.Drawing.Color.FromArgb(128, 128, 128)
                Return System.Drawing.Color.FromArgb(Palette(_index - 1, 0), Palette(_index - 1, 1), Palette(_index - 1, 2))
            End Get
        End Property

        Public ReadOnly Property ColorNameForDisplay As String
            Get
                Select Case _method
                    Case ColorMethod.ByLayer : Return "ByLayer"
                    Case ColorMethod.ByBlock : Return "ByBlock"
                    Case ColorMethod.ByColor : Return String.Format("{0},{1},{2}", _r, _g, _b)
                End Select
                If _index >= 1 AndAlso _index <= 7 Then Return Names(_index - 1)
                Return _index.ToString()
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return ColorNameForDisplay
        End Function

        ''' <summary>Text form for the stand-in's drawing file.</summary>
        Friend Function Encode() As String
            Return String.Join(" ", CInt(_method), _index, _r, _g, _b)
        End Function

        Friend Shared Function Decode(s As String) As Color
            Dim p = s.Split(" "c)
            Return New Color(CType(CInt(p(0)), ColorMethod), CShort(p(1)), CByte(p(2)), CByte(p(3)), CByte(p(4)))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim c = TryCast(obj, Color)
            Return c IsNot Nothing AndAlso c.Encode() = Encode()
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Encode().GetHashCode()
        End Function
    End Class

End Namespace
