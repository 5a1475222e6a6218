Namespace Models
''' <summary>
''' A linked option file, stored as OptionLinks/OptionLink[@FilePath,@Rule]. OptGroups holds the
''' groups read from the linked file.
''' </summary>
Public Class OptionLink
    Public Property FilePath As String = ""
    Public Property Rule As String = ""
    Public Property OptGroups As New List(Of OptGroup)

    Public Sub New()
    End Sub
    Public Sub New(ByVal path As String, ByVal _rule As String)
        FilePath = path
        Rule = _rule
    End Sub
End Class
End Namespace
