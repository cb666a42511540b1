''' <summary>
''' The shell's context-menu extension: for the files selected in the file manager it adds a submenu
''' whose command opens them in BF, which is installed beside this DLL.
''' </summary>
<ComVisible(True), Guid("dff85938-d2ef-4d50-acfd-2a52eeb1c947"), ClassInterface(ClassInterfaceType.None)>
Public Class ContextMenuHandler
    Implements Win32.IShellExtInit, Win32.IContextMenu

    ''' <summary>
    ''' Clipboard format of a file list (HDROP), which Initialize requests in global memory.
    ''' </summary>
    Private Const CF_HDROP As Short = 15
    Private Const E_FAIL As Integer = &H80004005
    ''' <summary>
    ''' Offset of the only command from idCmdFirst, and the verb InvokeCommand expects in the low
    ''' word of lpVerb.
    ''' </summary>
    Private Const OpenCommand As Integer = 0
    Private Const HelpText As String = "Opens the selected files in BF."

    ''' <summary>
    ''' Filled by Initialize and read by InvokeCommand, so Initialize must run first. It is cleared
    ''' on each call, so the handler holds only the latest selection.
    ''' </summary>
    Private ReadOnly _files As New List(Of String)

    Public Function Initialize(pidlFolder As IntPtr, lpdobj As IntPtr, hKeyProgID As IntPtr) As Integer Implements Win32.IShellExtInit.Initialize
        _files.Clear()
        Dim data = CType(Marshal.GetObjectForIUnknown(lpdobj), Win32.IDataObject)
        Dim format As New Win32.FORMATETC With {.cfFormat = CF_HDROP, .dwAspect = Win32.DVASPECT.DVASPECT_CONTENT, .lindex = -1, .tymed = Win32.TYMED.TYMED_HGLOBAL}
        Dim medium As New Win32.STGMEDIUM
        data.GetData(format, medium)
        Try
            ' An index of &HFFFFFFFF makes DragQueryFile return the file count.
            Dim count = Win32.DragQueryFile(medium.data, &HFFFFFFFFUI, Nothing, 0)
            For index = 0 To CInt(count) - 1
                ' Without a buffer, the call returns the name's length minus its NUL, so one is
                ' added: 12 characters give a capacity of 13.
                Dim name As New StringBuilder(CInt(Win32.DragQueryFile(medium.data, index, Nothing, 0)) + 1)
                Win32.DragQueryFile(medium.data, index, name, name.Capacity)
                _files.Add(name.ToString())
            Next
        Finally
            ' Frees the medium even if a query throws.
            Win32.ReleaseStgMedium(medium)
        End Try
        ' A selection with no names is declined with E_FAIL.
        Return If(_files.Count = 0, E_FAIL, 0)
    End Function

    Public Function QueryContextMenu(hMenu As Integer, indexMenu As Integer, idCmdFirst As Integer, idCmdLast As Integer, uFlags As Integer) As Integer Implements Win32.IContextMenu.QueryContextMenu
        uFlags = uFlags And Not Win32.ContextMenuFlag.CMF_RESERVED
        ' A default-only request adds nothing and creates no popup.
        If (uFlags And Win32.ContextMenuFlag.CMF_DEFAULTONLY) <> 0 Then Return 0
        Dim popup = Win32.CreatePopupMenu()
        Win32.AppendMenu(popup, Win32.MenuFlags.MF_STRING, idCmdFirst + OpenCommand, "Open in BF")
        Win32.InsertMenu(New IntPtr(hMenu), indexMenu, Win32.MenuFlags.MF_BYPOSITION Or Win32.MenuFlags.MF_POPUP, popup.ToInt32(), "BF")
        ' Number of command ids used: the highest offset plus one.
        Return OpenCommand + 1
    End Function

    Public Sub InvokeCommand(pici As IntPtr) Implements Win32.IContextMenu.InvokeCommand
        Dim info = CType(Marshal.PtrToStructure(pici, GetType(Win32.CMINVOKECOMMANDINFO)), Win32.CMINVOKECOMMANDINFO)
        If (info.lpVerb And &HFFFF) <> OpenCommand Then Return
        Dim folder = Path.GetDirectoryName(GetType(ContextMenuHandler).Assembly.Location)
        ' Each path is quoted so names with spaces stay one argument.
        Process.Start(Path.Combine(folder, "BF.exe"), String.Join(" ", _files.Select(Function(file) """" & file & """")))
    End Sub

    Public Sub GetCommandString(idcmd As Integer, uflags As Integer, reserved As Integer, commandstring As StringBuilder, cch As Integer) Implements Win32.IContextMenu.GetCommandString
        ' The text is cut to cch - 1 characters to leave room for the NUL. The same text is
        ' returned for any idcmd or uflags.
        commandstring.Clear().Append(Left(HelpText, cch - 1))
    End Sub
End Class
