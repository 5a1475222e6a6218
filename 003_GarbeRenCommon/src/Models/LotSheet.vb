Namespace Models
''' <summary>
''' A layout to publish for a lot, stored as LotSheets/Sheet[@Sort,@Layout,@FilePath,@Rule].
''' </summary>
Public Class LotSheet
    Public Property Sort As String = ""
    Public Property Layout As String = ""
    Public Property Rule As String = ""
    Public Property FileModel As FileModel

    Public Sub New(ByVal fm As FileModel)
        FileModel = fm
    End Sub
End Class
End Namespace
