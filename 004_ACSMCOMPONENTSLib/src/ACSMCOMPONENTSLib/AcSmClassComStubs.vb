Imports ACSMCOMPONENTSLib
Imports System.Runtime.InteropServices

Namespace ACSMCOMPONENTSLib
''' <summary>
''' The class interfaces of the library's objects. Those that are created with New name their
''' class in CoClass.
''' </summary>
<ComImportAttribute, System.Runtime.InteropServices.Guid("C155EC8C-AB16-47CB-B1CC-9755656E35C8"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown), System.Runtime.InteropServices.CoClass(GetType(ACSMCOMPONENTSLib.AcSmAcDbLayoutReferenceStandIn))>  _
Public Interface AcSmAcDbLayoutReference
    Inherits ACSMCOMPONENTSLib.IAcSmFileReference

    ''' <summary>
    ''' COM calls these members by vtable position, so their declared order must not change. The
    ''' owner is passed in as a COM interface pointer.
    ''' </summary>
    Sub InitNew(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.Interface)> ByVal pOwner As ACSMCOMPONENTSLib.IAcSmPersist)
    ''' <summary>
    ''' The .NET string is marshalled to the library as a BSTR.
    ''' </summary>
    Sub SetFileName(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.BStr)> ByVal fileName As String)
    Function GetName() As String
    Sub SetName(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.BStr)> ByVal name As String)
End Interface
''' <summary>
''' Declares no members of its own, so every call goes through IAcSmDatabase. An instance comes from
''' AcSmSheetSetMgr.FindOpenDatabase, because no CoClass is named here.
''' </summary>
<ComImportAttribute, System.Runtime.InteropServices.Guid("61C0FC81-5532-4B44-A950-9207D077D71C"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface AcSmDatabase
    Inherits ACSMCOMPONENTSLib.IAcSmDatabase

End Interface
''' <summary>
''' Calls go through IAcSmSheet. A cast to this type succeeds only when the object answers a query
''' for this GUID.
''' </summary>
<ComImportAttribute, System.Runtime.InteropServices.Guid("CD9B6048-47E2-43D2-95DA-0DDE1E8D37CD"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface AcSmSheet
    Inherits ACSMCOMPONENTSLib.IAcSmSheet

End Interface
''' <summary>
''' The sheet set is the root subset: it answers the same calls as a subset.
''' </summary>
<ComImportAttribute, System.Runtime.InteropServices.Guid("81561DB2-4981-4E34-98AA-2EA234B02B5E"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface AcSmSheetSet
    Inherits ACSMCOMPONENTSLib.IAcSmSubset

End Interface
''' <summary>
''' With CoClass set, New AcSmSheetSetMgr() creates the named class and returns this interface.
''' </summary>
<ComImportAttribute, System.Runtime.InteropServices.Guid("A9BFC2FE-8CEB-4A41-A922-D1AA2DB8205E"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown), System.Runtime.InteropServices.CoClass(GetType(ACSMCOMPONENTSLib.AcSmSheetSetMgrStandIn))>  _
Public Interface AcSmSheetSetMgr
    ''' <summary>
    ''' Returns Nothing when no sheet set is open from that file.
    ''' </summary>
    Function FindOpenDatabase(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.BStr)> ByVal filename As String) As ACSMCOMPONENTSLib.AcSmDatabase
End Interface
''' <summary>
''' Sheet view titles and names cross as BSTR strings in both directions.
''' </summary>
<ComImportAttribute, System.Runtime.InteropServices.Guid("A89140BF-E4D3-4C71-87EE-A535CF4652E8"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface AcSmSheetView
    Function GetTitle() As String
    Sub SetName(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.BStr)> ByVal name As String)
    Sub SetTitle(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.BStr)> ByVal title As String)
End Interface
''' <summary>
''' Views are walked through the IAcSmEnumSheetView that GetEnumerator returns, and the caller calls
''' its methods directly.
''' </summary>
<ComImportAttribute, System.Runtime.InteropServices.Guid("50C6FEEC-D746-4BF5-A6B0-CB9CFC50B558"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface AcSmSheetViews
    Function GetEnumerator() As ACSMCOMPONENTSLib.IAcSmEnumSheetView
End Interface
''' <summary>
''' Shares IAcSmSubset with AcSmSheetSet, so code written against a subset also runs on a sheet
''' set's root.
''' </summary>
<ComImportAttribute, System.Runtime.InteropServices.Guid("FFB36AFE-AC17-4C2F-A9EE-85E27B12DA3B"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface AcSmSubset
    Inherits ACSMCOMPONENTSLib.IAcSmSubset

End Interface
End Namespace
