' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.Colors), written from GarbeRen's callers:
' a colour by index (ACI), by layer, by block or by RGB.

Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod
        ByBlock = &HC1
        ByLayer = &HC0
        ByColor = &HC2
        ByAci = &HC3
        None = &HC8
    End Enum

    Public NotInheritable Class Color
        Private ReadOnly _method As ColorMethod
        Private ReadOnly _index As Short
        Private ReadOnly _r As Byte, _g As Byte, _b As Byte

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
            Return New Color(ColorMethod.ByColor, -1, r, g, b)
        End Function

        Public ReadOnly Property ColorMethod As ColorMethod
            Get
                Return _method
            End Get
        End Property

        Public ReadOnly Property ColorIndex As Short
            Get
                Return _index
            End Get
        End Property

        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return _method = ColorMethod.ByLayer
            End Get
        End Property

        Public ReadOnly Property IsByBlock As Boolean
            Get
                Return _method = ColorMethod.ByBlock
            End Get
        End Property

        ''' <summary>The RGB value; for an index colour, the first nine indexes' usual values, grey otherwise.</summary>
        Public ReadOnly Property ColorValue As System.Drawing.Color
            Get
                If _method = ColorMethod.ByColor Then Return System.Drawing.Color.FromArgb(_r, _g, _b)
                Select Case _index
                    Case 1 : Return System.Drawing.Color.FromArgb(255, 0, 0)
                    Case 2 : Return System.Drawing.Color.FromArgb(255, 255, 0)
                    Case 3 : Return System.Drawing.Color.FromArgb(0, 255, 0)
                    Case 4 : Return System.Drawing.Color.FromArgb(0, 255, 255)
                    Case 5 : Return System.Drawing.Color.FromArgb(0, 0, 255)
                    Case 6 : Return System.Drawing.Color.FromArgb(255, 0, 255)
                    Case 7 : Return System.Drawing.Color.FromArgb(255, 255, 255)
                    Case 8 : Return System.Drawing.Color.FromArgb(128, 128, 128)
                    Case 9 : Return System.Drawing.Color.FromArgb(192, 192, 192)
                    Case Else : Return System.Drawing.Color.FromArgb(128, 128, 128)
                End Select
            End Get
        End Property

        Public ReadOnly Property ColorNameForDisplay As String
            Get
                Select Case _method
                    Case ColorMethod.ByLayer : Return "ByLayer"
                    Case ColorMethod.ByBlock : Return "ByBlock"
                    Case ColorMethod.ByColor : Return String.Format("{0},{1},{2}", _r, _g, _b)
                End Select
                Select Case _index
                    Case 1 : Return "red"
                    Case 2 : Return "yellow"
                    Case 3 : Return "green"
                    Case 4 : Return "cyan"
                    Case 5 : Return "blue"
                    Case 6 : Return "magenta"
                    Case 7 : Return "white"
                    Case Else : Return _index.ToString()
                End Select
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
