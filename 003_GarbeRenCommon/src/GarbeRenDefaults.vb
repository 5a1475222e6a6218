''' <summary>
''' Names and defaults shared by the GarbeRen parts.
''' </summary>
Public Module GarbeRenDefaults
    ''' <summary>
    ''' Folder under a category that holds solved drawings, e.g. Views\Solved\Plan1-Solved.dwg.
    ''' </summary>
    Public ReadOnly SolvedCategory As String = "Solved"
    ''' <summary>
    ''' Suffix added to the name of a solved drawing.
    ''' </summary>
    Public ReadOnly SolvedExtension As String = "-Solved"
    ''' <summary>
    ''' Folder under a category that holds one sub-folder per solved option set code.
    ''' </summary>
    Public ReadOnly OptionSetsCategory As String = "OptionSets"
    Public ReadOnly OptionSetsXrayCategory As String = "OptionSetsXray"

    Public ReadOnly CenterLabelMaxObjectExtents As Double = 20
    Public ReadOnly GroupLabelsMaxObjectDistance As Double = 10
End Module
