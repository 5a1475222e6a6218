''' <summary>
''' Code values for job sources, job types, platforms, Revit project types and server types.
''' </summary>
Public Enum JobSource
    GarbeRen = 1
    Pipeline = 2
End Enum
Public Enum JobType
    Lot = 1
    MasterSet = 2
    PublishAcad = 3
End Enum

Public Enum GarbeRenPlatform
    AutoCAD = 1
    Revit = 2
End Enum

Public Enum RevitProjectType
    Source = 1
    MasterSet = 2
End Enum

Public Enum ServerType
    AutoCAD = 1
    Revit = 2
End Enum
