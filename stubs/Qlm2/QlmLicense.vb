' Stands in for the licensing library and its licence server, which can't be had here.
' It always refuses: no licence is valid, none is a server or floating licence, and
' releasing (deactivating) a licence fails. Nothing it is given changes that.

Namespace Qlm2

''' <summary>
''' The licensing library's licence object, with only the members GarbeRen.Common.QLM calls.
''' </summary>
Public Class QlmLicense

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Takes the product's settings file text. The stand-in keeps nothing of it.
    ''' </summary>
    Public Sub LoadSettings(ByVal settings As String)
    End Sub

    Public Function ValidateLicense() As Boolean
        Return False
    End Function

    Public Function IsServerLicense() As Boolean
        Return False
    End Function

    Public Function IsFloatingLicense() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Releasing a licence fails here, as there is none to release.
    ''' </summary>
    Public Function ReleaseLicense() As Boolean
        Return False
    End Function

End Class

End Namespace
