' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.Runtime), written from GarbeRen's callers:
' the plug-in interface and attributes the host reads, the error type, and runtime classes.

Namespace Autodesk.AutoCAD.Runtime

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Session = &H200000
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
        ''' <summary>
        ''' The flags are dropped in this stub, unlike AutoCAD, whose attribute keeps them in its
        ''' Flags property.
        ''' </summary>
        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
        Public ReadOnly Property GlobalName As String
    End Class

    <AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)>
    Public NotInheritable Class CommandClassAttribute
        Inherits Attribute
        Public Sub New(type As Type)
            Me.Type = type
        End Sub
        Public ReadOnly Property Type As Type
    End Class

    Public Enum ErrorStatus
        NotApplicable = 3
        InvalidInput = 5
        KeyNotFound = 28
        DuplicateKey = 29
        NullObjectId = 56
        WasErased = 84
        FileNotFound = 300
        InvalidDwgVersion = 302
    End Enum

    Public Class Exception
        Inherits System.Exception
        Public Sub New()
            Me.New(ErrorStatus.NotApplicable)
        End Sub
        Public Sub New(status As ErrorStatus)
            MyBase.New(status.ToString())
            ErrorStatus = status
        End Sub
        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(message)
            ErrorStatus = status
        End Sub
        Public ReadOnly Property ErrorStatus As ErrorStatus
    End Class

    ''' <summary>The runtime class of a database object: wraps its .NET type.</summary>
    Public NotInheritable Class RXClass
        Friend Sub New(t As Type)
            Type = t
        End Sub
        Friend ReadOnly Property Type As Type
        ''' <summary>The entity type name that selection filters use (e.g. "TEXT", "MTEXT", "MULTILEADER").</summary>
        Public ReadOnly Property DxfName As String
            Get
                ' This stub derives the name from the .NET type, unlike AutoCAD, which uses the
                ' registered DXF name: a Polyline here gives "POLYLINE", where AutoCAD gives
                ' "LWPOLYLINE".
                Select Case Type.Name
                    Case "DBText" : Return "TEXT"
                    Case "MLeader" : Return "MULTILEADER"
                    Case Else : Return Type.Name.ToUpperInvariant()
                End Select
            End Get
        End Property
        Public Function IsDerivedFrom(other As RXClass) As Boolean
            Return other IsNot Nothing AndAlso other.Type.IsAssignableFrom(Type)
        End Function
    End Class

    Public MustInherit Class RXObject
        Implements IDisposable
        Public Shared Function GetClass(t As Type) As RXClass
            Return New RXClass(t)
        End Function
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>The status-bar progress meter: keeps its message, limit and position.</summary>
    Public Class ProgressMeter
        Implements IDisposable

        Public Sub Start(displayString As String)
            Message = displayString
            Position = 0
        End Sub

        Public Sub SetLimit(max As Integer)
            Limit = max
        End Sub

        Public Sub MeterProgress()
            Position += 1
        End Sub

        ''' <summary>
        ''' This stub clears only the message and keeps Position, and no meter is ever shown, unlike
        ''' AutoCAD's status-bar meter.
        ''' </summary>
        Public Sub [Stop]()
            Message = Nothing
        End Sub

        Friend Property Message As String
        Friend Property Limit As Integer
        Friend Property Position As Integer

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
