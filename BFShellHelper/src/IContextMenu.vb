' Declares the native and COM interop surface that a shell context-menu extension uses. It pairs
' user32, shell32 and ole32 entry points for building menus, reading dropped file names and
' freeing storage mediums with COM definitions of IShellExtInit, IDataObject and IContextMenu. It
' also declares the structures and flag enums these signatures marshal. The types chain together:
' a FORMATETC names the wanted format for IDataObject.GetData, which fills a STGMEDIUM. An HGLOBAL
' handle in that medium is what DragQueryFile reads and what ReleaseStgMedium frees afterwards. No
' logic runs here; every member is a declaration.
Imports System.Text
Imports System.Runtime.InteropServices

Friend Class Win32
#Region "Functions And APIs"

    ''' <summary>
    ''' Returns a handle to a new, empty menu, or IntPtr.Zero on failure; it can be filled with
    ''' AppendMenu and attached to a parent as an MF_POPUP item.
    ''' </summary>
    <DllImport("user32.dll")> _
    Friend Shared Function CreatePopupMenu() As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Friend Shared Function AppendMenu(ByVal hMenu As IntPtr, ByVal uFlags As MenuFlags, ByVal uIDNewItem As Integer, ByVal lpNewItem As String) As Boolean
    End Function

    ''' <summary>
    ''' SetLastError lets a caller read Marshal.GetLastWin32Error after a False result; uFlags is a
    ''' plain Integer here, so MenuFlags values must be converted.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="InsertMenu", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Friend Shared Function InsertMenu(ByVal hMenu As IntPtr, ByVal uPosition As Integer, ByVal uFlags As Integer, ByVal uIDNewItem As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpNewItem As String) As Boolean
    End Function

    ''' <summary>
    ''' Passing iFile as &amp;HFFFFFFFF returns the file count, and a Nothing buffer returns the
    ''' needed length; cch counts the terminating null, so the buffer needs one extra character.
    ''' </summary>
    <DllImport("shell32.dll")> _
    Friend Shared Function DragQueryFile(ByVal hDrop As IntPtr, ByVal iFile As UInteger, <Out()> ByVal lpszFile As StringBuilder, ByVal cch As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' Takes the medium by reference because the native call expects a pointer; it frees the handle
    ''' according to tymed, or releases pUnkForRelease when that is set.
    ''' </summary>
    <DllImport("ole32.dll")> _
    Friend Shared Sub ReleaseStgMedium(ByRef pmedium As STGMEDIUM)
    End Sub

    <DllImport("user32.dll")> _
    Friend Shared Function SetMenuItemBitmaps(ByVal hMenu As IntPtr, ByVal uPosition As UInteger, ByVal uFlags As UInteger, ByVal hBitmapUnchecked As IntPtr, ByVal hBitmapChecked As IntPtr) As Boolean
    End Function

#End Region

    <ComImport(), Guid("000214e4-0000-0000-c000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Friend Interface IContextMenu
        ''' <summary>
        ''' PreserveSig keeps the HRESULT as the return value instead of turning a failure into an
        ''' exception; its code part reports how many command IDs were consumed.
        ''' </summary>
        <PreserveSig()> _
        Function QueryContextMenu(ByVal hMenu As Int32, ByVal indexMenu As Int32, ByVal idCmdFirst As Int32, ByVal idCmdLast As Int32, ByVal uFlags As Int32) As Int32

        ''' <summary>
        ''' pici is a raw pointer that a caller reads as CMINVOKECOMMANDINFO with
        ''' Marshal.PtrToStructure.
        ''' </summary>
        <PreserveSig()> _
        Sub InvokeCommand(ByVal pici As IntPtr)

        <PreserveSig()> _
        Sub GetCommandString(ByVal idcmd As Int32, ByVal uflags As Int32, ByVal reserved As Int32, ByVal commandstring As StringBuilder, ByVal cch As Int32)
    End Interface

    ''' <summary>
    ''' Members must stay in vtable order, since COM calls go by slot position and reordering them
    ''' calls the wrong method.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("0000010E-0000-0000-C000-000000000046")> _
    Friend Interface IDataObject
        ''' <summary>
        ''' Without PreserveSig, a failing HRESULT from GetData surfaces as a COMException.
        ''' </summary>
        Sub GetData(<[In]()> ByRef format As FORMATETC, ByRef medium As STGMEDIUM)
        Sub GetDataHere(<[In]()> ByRef format As FORMATETC, ByRef medium As STGMEDIUM)
        <PreserveSig()> _
        Function QueryGetData(<[In]()> ByRef format As FORMATETC) As Integer
        <PreserveSig()> _
        Function GetCanonicalFormatEtc(<[In]()> ByRef formatIn As FORMATETC, ByRef formatOut As FORMATETC) As Integer
        Sub SetData(<[In]()> ByRef formatIn As FORMATETC, <[In]()> ByRef medium As STGMEDIUM, <MarshalAs(UnmanagedType.Bool)> ByVal release As Boolean)
        Function EnumFormatEtc(ByVal direction As System.Runtime.InteropServices.ComTypes.DATADIR) As System.Runtime.InteropServices.ComTypes.IEnumFORMATETC
        <PreserveSig()> _
        Function DAdvise(<[In]()> ByRef pFormatetc As FORMATETC, ByVal advf As System.Runtime.InteropServices.ComTypes.ADVF, ByVal adviseSink As System.Runtime.InteropServices.ComTypes.IAdviseSink, ByRef connection As Integer) As Integer
        Sub DUnadvise(ByVal connection As Integer)
        <PreserveSig()> _
        Function EnumDAdvise(ByRef enumAdvise As System.Runtime.InteropServices.ComTypes.IEnumSTATDATA) As Integer
    End Interface

    <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("000214e8-0000-0000-c000-000000000046")> _
    Friend Interface IShellExtInit
        <PreserveSig()> _
        Function Initialize(ByVal pidlFolder As IntPtr, ByVal lpdobj As IntPtr, ByVal hKeyProgID As IntPtr) As Integer
    End Interface

#Region "Enumeration and Structure from MSDN"

    ''' <summary>
    ''' Values are distinct bits, so one FORMATETC can accept several medium kinds at once.
    ''' </summary>
    <Flags()> _
    Friend Enum TYMED As Int32
        TYMED_NULL = 0
        TYMED_HGLOBAL = 1
        TYMED_FILE = 2
        TYMED_ISTREAM = 4
        TYMED_ISTORAGE = 8
        TYMED_GDI = 16
        TYMED_MFPICT = 32
        TYMED_ENHMF = 64
    End Enum

    <Flags()> _
    Friend Enum DVASPECT As Int32
        DVASPECT_CONTENT = 1
        DVASPECT_THUMBNAIL = 2
        DVASPECT_ICON = 4
        DVASPECT_DOCPRINT = 8
    End Enum

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Friend Structure CMINVOKECOMMANDINFO
        Friend cbSize As Int32
        Friend fMask As Int32
        Friend hwnd As IntPtr
        ''' <summary>
        ''' Declared as Int32, so it holds a command offset in the low word rather than a verb
        ''' string pointer.
        ''' </summary>
        Friend lpVerb As Int32
        Friend lpParameters As IntPtr
        Friend lpDirectory As IntPtr
        Friend nShow As Int32
        Friend dwHotKey As Int32
        Friend hIcon As IntPtr
    End Structure

    <Flags()> _
    Friend Enum MenuFlags As Int32
        MF_BYPOSITION = &H400
        MF_REMOVE = &H1000
        MF_SEPARATOR = &H800
        MF_POPUP = &H10
        MF_STRING = &H0
    End Enum

    <Flags()> _
    Friend Enum ContextMenuFlag As Int32
        CMF_NORMAL = &H0
        CMF_DEFAULTONLY = &H1
        CMF_VERBSONLY = &H2
        CMF_EXPLORE = &H4
        CMF_NOVERBS = &H8
        CMF_CANRENAME = &H10
        CMF_NODEFAULT = &H20
        CMF_INCLUDESTATIC = &H40
        ''' <summary>
        ''' The upper sixteen bits are reserved; this literal is a negative Int32 in VB.
        ''' </summary>
        CMF_RESERVED = &HFFFF0000
    End Enum

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure STGMEDIUM
        <MarshalAs(UnmanagedType.U4)> _
        Friend tymed As Integer
        ''' <summary>
        ''' Holds whichever handle or pointer tymed selects, standing in for the native union.
        ''' </summary>
        Friend data As IntPtr
        <MarshalAs(UnmanagedType.IUnknown)> _
        Friend pUnkForRelease As Object
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure FORMATETC
        Friend cfFormat As Short
        Friend ptd As IntPtr
        <MarshalAs(UnmanagedType.U4)> _
        Friend dwAspect As DVASPECT
        Friend lindex As Integer
        <MarshalAs(UnmanagedType.U4)> _
        Friend tymed As TYMED
    End Structure

#End Region

End Class
