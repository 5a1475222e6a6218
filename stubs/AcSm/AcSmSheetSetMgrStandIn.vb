' Stands in for the sheet-set manager library (ACSMCOMPONENTSLib): there is no COM here, so
' New AcSmSheetSetMgr makes this managed manager, which holds the open sheet sets in memory.

Namespace ACSMCOMPONENTSLib

''' <summary>
''' The open sheet sets are shared by every manager, as each call of our code makes its own.
''' </summary>
Public Class AcSmSheetSetMgrStandIn
    Implements AcSmSheetSetMgr

    Private Shared ReadOnly _OpenDatabases As New Dictionary(Of String, AcSmDatabaseStandIn)(StringComparer.OrdinalIgnoreCase)

    Public Function FindOpenDatabase(ByVal filename As String) As AcSmDatabase Implements AcSmSheetSetMgr.FindOpenDatabase
        Dim db As AcSmDatabaseStandIn = Nothing
        _OpenDatabases.TryGetValue(filename, db)
        Return db
    End Function

    ''' <summary>
    ''' Opens the sheet set of a .dst file, as the host has done before our code looks for it: an
    ''' empty sheet set named after the file the first time, the same one after that.
    ''' </summary>
    Public Function OpenDatabase(ByVal filename As String) As AcSmDatabase
        If Not _OpenDatabases.ContainsKey(filename) Then
            _OpenDatabases.Add(filename, New AcSmDatabaseStandIn(filename))
        End If
        Return _OpenDatabases(filename)
    End Function

End Class

''' <summary>
''' One open sheet set file. It hands out the handles of the objects in it.
''' </summary>
Public Class AcSmDatabaseStandIn
    Inherits AcSmPersistStandIn
    Implements AcSmDatabase

    Private ReadOnly _FileName As String
    Private ReadOnly _SheetSet As AcSmSheetSetStandIn
    Private _LockStatus As AcSmLockStatus = AcSmLockStatus.AcSmLockStatus_UnLocked
    Private _LastHandle As Long = 0

    Public Sub New(ByVal filename As String)
        MyBase.New("AcSmDatabase")
        _FileName = filename
        Database = Me
        ObjectId = New AcSmObjectIdStandIn(NextHandle)
        ' The sheet set file's name and folder; the path may use either separator.
        Dim name As String = filename.Split("\"c, "/"c).Last
        _SheetSet = New AcSmSheetSetStandIn(filename.Substring(0, filename.Length - name.Length).TrimEnd("\"c, "/"c))
        _SheetSet.InitNew(Me)
        _SheetSet.SetName(IO.Path.GetFileNameWithoutExtension(name))
    End Sub

    Friend Function NextHandle() As String
        _LastHandle += 1
        Return _LastHandle.ToString("X")
    End Function

    Public Function GetFileName() As String Implements IAcSmDatabase.GetFileName
        Return _FileName
    End Function

    Public Function GetSheetSet() As AcSmSheetSet Implements IAcSmDatabase.GetSheetSet
        Return _SheetSet
    End Function

    Public Sub LockDb(ByVal pObject As Object) Implements IAcSmDatabase.LockDb
        _LockStatus = AcSmLockStatus.AcSmLockStatus_Locked_Local
    End Sub

    Public Sub UnlockDb(ByVal pObject As Object, Optional ByVal bCommit As Boolean = True) Implements IAcSmDatabase.UnlockDb
        _LockStatus = AcSmLockStatus.AcSmLockStatus_UnLocked
    End Sub

    Public Function GetLockStatus() As AcSmLockStatus Implements IAcSmDatabase.GetLockStatus
        Return _LockStatus
    End Function

End Class

Public Class AcSmObjectIdStandIn
    Implements IAcSmObjectId

    Private ReadOnly _Handle As String

    Public Sub New(ByVal handle As String)
        _Handle = handle
    End Sub

    Public Function GetHandle() As String Implements IAcSmObjectId.GetHandle
        Return _Handle
    End Function

End Class

''' <summary>
''' Walks the components as they were listed when the enumerator was made.
''' </summary>
Public Class AcSmEnumComponentStandIn
    Implements IAcSmEnumComponent

    Private ReadOnly _Items As List(Of IAcSmComponent)
    Private _Index As Integer = 0

    Public Sub New(ByVal items As List(Of IAcSmComponent))
        _Items = items
    End Sub

    Public Function [Next]() As IAcSmComponent Implements IAcSmEnumComponent.Next
        If _Index >= _Items.Count Then Return Nothing
        _Index += 1
        Return _Items(_Index - 1)
    End Function

    Public Sub Reset() Implements IAcSmEnumComponent.Reset
        _Index = 0
    End Sub

End Class

Public Class AcSmEnumSheetViewStandIn
    Implements IAcSmEnumSheetView

    Private ReadOnly _Items As List(Of AcSmSheetView)
    Private _Index As Integer = 0

    Public Sub New(ByVal items As List(Of AcSmSheetView))
        _Items = items
    End Sub

    Public Function [Next]() As AcSmSheetView Implements IAcSmEnumSheetView.Next
        If _Index >= _Items.Count Then Return Nothing
        _Index += 1
        Return _Items(_Index - 1)
    End Function

End Class

End Namespace
