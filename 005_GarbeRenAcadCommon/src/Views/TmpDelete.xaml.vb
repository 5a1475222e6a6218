' Declares an empty TmpDelete class with no members or behaviour of its own.
Namespace Views
Public Class TmpDelete
End Class
End Namespace
