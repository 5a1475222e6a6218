' Declares managed views of the sheet set COM component library so .NET code can call it through
' interop. Each interface is marked ComImport with a fixed GUID and an IUnknown layout, so casting
' a COM object to one issues QueryInterface with that GUID, and calls go through vtable slots in
' declaration order. A database hands out its sheet set and lock state; subsets list their sheets
' through a component enumerator and can insert, import or remove sheets; sheets expose number,
' title, layout and views. Every component inherits IAcSmPersist for its type name and object id.
Imports ACSMCOMPONENTSLib
Imports System.Runtime.InteropServices

Namespace ACSMCOMPONENTSLib
''' <summary>
''' The member values must stay as the library defines them. No TypeIdentifier on these types: a
''' referencing project would take them for embedded interop types and could not use them.
''' </summary>
<System.Runtime.InteropServices.Guid("110C9B96-453F-4473-97BA-0575EADD4790")> Public Enum AcSmLockStatus As Integer
	''' <summary>
	''' Each nonzero member takes one distinct bit (1, 2, 4, 8, 16), but the enum has no Flags
	''' attribute, so a status such as 1 Or 4 = 5 matches no named member and would need testing
	''' with And rather than =.
	''' </summary>
	AcSmLockStatus_UnLocked = 0
	AcSmLockStatus_Locked_Local = 1
	AcSmLockStatus_Locked_Remote = 2
	AcSmLockStatus_Locked_ReadOnly = 4
	AcSmLockStatus_Locked_NotConnected = 8
	AcSmLockStatus_Locked_AccessDenied = 16
End Enum
<ComImportAttribute, System.Runtime.InteropServices.Guid("824F5833-70AA-457C-978C-13D85254B9E9"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface IAcSmComponent
    Inherits ACSMCOMPONENTSLib.IAcSmPersist

    ''' <summary>
    ''' Redeclared with Overloads so this interface has its own GetTypeName slot; on an
    ''' IUnknown-based import only members declared in the interface itself form its vtable, in this
    ''' order, so reordering or adding members shifts every later call onto the wrong method.
    ''' </summary>
    Overloads Function GetTypeName() As String

End Interface
<ComImportAttribute, System.Runtime.InteropServices.Guid("F3574258-C83B-46B3-8812-87204E675B50"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface IAcSmDatabase
    Inherits ACSMCOMPONENTSLib.IAcSmComponent

    Function GetFileName() As String
    Function GetSheetSet() As ACSMCOMPONENTSLib.AcSmSheetSet
    ''' <summary>
    ''' The object travels as a bare IUnknown pointer; UnlockDb takes the same kind of object plus a
    ''' commit flag.
    ''' </summary>
    Sub LockDb(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.IUnknown)> ByVal pObject As Object)
    ''' <summary>
    ''' bCommit is True when omitted, so a caller must pass False to unlock without committing.
    ''' </summary>
    Sub UnlockDb(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.IUnknown)> ByVal pObject As Object, <System.Runtime.InteropServices.[In]()> Optional ByVal bCommit As Boolean=true)
    Function GetLockStatus() As ACSMCOMPONENTSLib.AcSmLockStatus
End Interface
<Runtime.InteropServices.Guid("C10244F7-3B87-40AF-A0AD-8CFD7F4DA972"), Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
<ComImportAttribute> _
Public Interface IAcSmEnumComponent
	''' <summary>
	''' Next returns one component per call rather than filling an array with a count; Reset is
	''' declared second, which fixes its slot.
	''' </summary>
	Function [Next]() As ACSMCOMPONENTSLib.IAcSmComponent
	Sub Reset()
End Interface
<ComImportAttribute> _
<System.Runtime.InteropServices.Guid("2FE85BBE-63BC-4CE8-B3D4-E8CF8C2B3B79")> _
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IAcSmEnumSheetView
	''' <summary>
	''' Only Next is declared, so sheet views are walked one per call and no reset is reachable
	''' through this interface.
	''' </summary>
	Function [Next]() As ACSMCOMPONENTSLib.AcSmSheetView
    
End Interface
<ComImportAttribute, System.Runtime.InteropServices.Guid("ED37AFE7-EB94-40C1-B441-1FDFAA1463BE"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface IAcSmFileReference
    Inherits ACSMCOMPONENTSLib.IAcSmPersist

    Overloads Function GetFileName() As String

End Interface
<ComImportAttribute, System.Runtime.InteropServices.Guid("43A453D6-580E-4C1B-BBED-9273640C7813"), System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IAcSmObjectId
	''' <summary>
	''' An object id is read only through this string handle.
	''' </summary>
	Function GetHandle() As String
End Interface
<ComImportAttribute, System.Runtime.InteropServices.Guid("18C4728E-275D-48DF-9B3D-D1780F9B1147"), System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface IAcSmPersist
	Function GetTypeName() As String
	Function GetObjectId() As ACSMCOMPONENTSLib.IAcSmObjectId
End Interface
<ComImportAttribute, System.Runtime.InteropServices.Guid("407F52A8-B1CE-4277-9CB0-52F20D35746E"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface IAcSmSheet
    Inherits ACSMCOMPONENTSLib.IAcSmComponent

    Function GetOwner() As ACSMCOMPONENTSLib.IAcSmPersist
    Function GetName() As String
    Function GetNumber() As String
    ''' <summary>
    ''' Strings cross as BSTR both ways: getters return BSTRs that interop turns into String, and
    ''' setters pass the String as a BSTR.
    ''' </summary>
    Sub SetNumber(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.BStr)> ByVal num As String)
    Function GetTitle() As String
    Sub SetTitle(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.BStr)> ByVal title As String)
    Function GetLayout() As ACSMCOMPONENTSLib.AcSmAcDbLayoutReference
    Function GetSheetViews() As ACSMCOMPONENTSLib.AcSmSheetViews
End Interface
<ComImportAttribute, System.Runtime.InteropServices.Guid("F97BF7E2-C8DB-431C-B568-F9C8407291A1"), System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>  _
Public Interface IAcSmSubset
    Inherits ACSMCOMPONENTSLib.IAcSmComponent

    Function GetDatabase() As ACSMCOMPONENTSLib.AcSmDatabase
    ''' <summary>
    ''' IAcSmComponent redeclares only GetTypeName, so GetObjectId gets its own slot here, between
    ''' GetDatabase and GetName.
    ''' </summary>
    Overloads Function GetObjectId() As ACSMCOMPONENTSLib.IAcSmObjectId
    Function GetName() As String
    Function GetNewSheetLocation() As ACSMCOMPONENTSLib.IAcSmFileReference
    ''' <summary>
    ''' Each Next result is typed IAcSmComponent; to use sheet members, cast it to IAcSmSheet, which
    ''' issues QueryInterface.
    ''' </summary>
    Function GetSheetEnumerator() As ACSMCOMPONENTSLib.IAcSmEnumComponent
    ''' <summary>
    ''' Places newSheet directly after afterComp; both are passed as COM interface pointers.
    ''' </summary>
    Sub InsertComponentAfter(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.Interface)> ByVal newSheet As ACSMCOMPONENTSLib.IAcSmComponent, <System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.Interface)> ByVal afterComp As ACSMCOMPONENTSLib.IAcSmComponent)
    ''' <summary>
    ''' Takes a layout reference and returns a sheet object.
    ''' </summary>
    Function ImportSheet(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(UnmanagedType.Interface)> ByVal pLayoutRef As ACSMCOMPONENTSLib.AcSmAcDbLayoutReference) As ACSMCOMPONENTSLib.AcSmSheet
    Sub RemoveSheet(<System.Runtime.InteropServices.MarshalAs(UnmanagedType.Interface)> ByVal sheet As ACSMCOMPONENTSLib.AcSmSheet)
End Interface
End Namespace
