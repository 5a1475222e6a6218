Imports System.Collections.ObjectModel

Namespace Models
''' <summary>
''' A rule and named conditions for one project file, stored as
''' FileOptions/FileOption[@GUID,@FilePath,@Rule]/Condition[@Name,@Rule].
''' </summary>
Public Class FileOpt
    ''' <summary>
    ''' Each new FileOpt gets a fresh GUID from this initializer, so code that rebuilds a stored
    ''' option must overwrite it to keep the stored identity.
    ''' </summary>
    Public Property GUID As String = System.Guid.NewGuid.ToString
    Public Property FileModel As FileModel
    Public Property Rule As String = ""
    Public Property Conditions As New ObservableCollection(Of FileOptCond)

    Public Sub New(ByVal fm As FileModel)
        FileModel = fm
    End Sub
End Class

''' <summary>
''' The constructor sets the back-reference to the owning FileOpt but does not add the condition to
''' that FileOpt's Conditions.
''' </summary>
Public Class FileOptCond
    Public Property FileOpt As FileOpt
    Public Property Rule As String = ""
    Public Property Name As String = ""

    Public Sub New(ByVal fo As FileOpt, ByVal _rule As String, ByVal _name As String)
        FileOpt = fo
        Rule = _rule
        Name = _name
    End Sub

    ''' <summary>
    ''' The condition "G2" named "Garage" formats as "Garage: G2".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name & ": " & Rule
    End Function
End Class
End Namespace
