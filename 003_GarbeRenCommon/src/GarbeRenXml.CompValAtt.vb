Partial Public Module GarbeRenXml

    ''' <summary>
    ''' True when the element has the attribute and its value equals val exactly.
    ''' </summary>
    Public Function CompValAtt(xel As XElement, attName As String, val As String) As Boolean
        Dim xatt As XAttribute = xel.Attribute(attName)
        Return xatt IsNot Nothing AndAlso xatt.Value = val
    End Function

End Module
