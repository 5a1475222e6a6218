Namespace Enums
''' <summary>
''' What a lot solve does with the project's source drawings afterwards. Stored in the server
''' settings as its number.
''' </summary>
Public Enum SourceDrawingCleanup
    Ignore = 0
    Delete
    Zip
End Enum
End Namespace
