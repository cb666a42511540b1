''' <summary>
''' Does the file manager's part, and no more: the files named on the command line are the selection
''' that it hands to ContextMenuHandler, whose menu and help text it shows and whose command it invokes.
''' </summary>
Module Explorer
    Private Const GCS_HELPTEXTA As Integer = 1

    Sub Main(args As String())
        Dim handler As New ContextMenuHandler()
        Dim selection = Marshal.GetComInterfaceForObject(New DropFilesDataObject(args), GetType(Win32.IDataObject))
        If handler.Initialize(IntPtr.Zero, selection, IntPtr.Zero) <> 0 Then
            Console.WriteLine("The handler declined: no file was selected.")
            Return
        End If
        handler.QueryContextMenu(Win32.CreatePopupMenu().ToInt32(), 0, 1, &H7FFF, Win32.ContextMenuFlag.CMF_NORMAL)
        Dim help As New StringBuilder(260)
        handler.GetCommandString(0, GCS_HELPTEXTA, 0, help, help.Capacity)
        Console.WriteLine("Help text: " & help.ToString())

        Dim info As New Win32.CMINVOKECOMMANDINFO With {.cbSize = Marshal.SizeOf(GetType(Win32.CMINVOKECOMMANDINFO)), .lpVerb = 0}
        Dim pici = Marshal.AllocHGlobal(info.cbSize)
        Marshal.StructureToPtr(info, pici, False)
        handler.InvokeCommand(pici)
        Marshal.FreeHGlobal(pici)
    End Sub
End Module

''' <summary>
''' The selection as the file manager hands it over: a DROPFILES block in an HGLOBAL, whose ANSI names
''' each end in a NUL, with one more NUL after the last.
''' </summary>
Friend Class DropFilesDataObject
    Implements Win32.IDataObject

    Private Const DropFilesSize As Integer = 20
    Private ReadOnly _files As String()

    Sub New(files As String())
        _files = files
    End Sub

    Public Sub GetData(ByRef format As Win32.FORMATETC, ByRef medium As Win32.STGMEDIUM) Implements Win32.IDataObject.GetData
        Dim names = Encoding.Default.GetBytes(String.Concat(_files.Select(Function(file) file & vbNullChar)) & vbNullChar)
        ' pFiles, the offset of the names, then the point, fNC and fWide, all zero
        Dim block = BitConverter.GetBytes(DropFilesSize).Concat(New Byte(DropFilesSize - 5) {}).Concat(names).ToArray()
        medium = New Win32.STGMEDIUM With {.tymed = Win32.TYMED.TYMED_HGLOBAL, .data = Marshal.AllocHGlobal(block.Length)}
        Marshal.Copy(block, 0, medium.data, block.Length)
    End Sub

    Public Sub GetDataHere(ByRef format As Win32.FORMATETC, ByRef medium As Win32.STGMEDIUM) Implements Win32.IDataObject.GetDataHere
        Throw New NotImplementedException()
    End Sub

    Public Function QueryGetData(ByRef format As Win32.FORMATETC) As Integer Implements Win32.IDataObject.QueryGetData
        Throw New NotImplementedException()
    End Function

    Public Function GetCanonicalFormatEtc(ByRef formatIn As Win32.FORMATETC, ByRef formatOut As Win32.FORMATETC) As Integer Implements Win32.IDataObject.GetCanonicalFormatEtc
        Throw New NotImplementedException()
    End Function

    Public Sub SetData(ByRef formatIn As Win32.FORMATETC, ByRef medium As Win32.STGMEDIUM, release As Boolean) Implements Win32.IDataObject.SetData
        Throw New NotImplementedException()
    End Sub

    Public Function EnumFormatEtc(direction As ComTypes.DATADIR) As ComTypes.IEnumFORMATETC Implements Win32.IDataObject.EnumFormatEtc
        Throw New NotImplementedException()
    End Function

    Public Function DAdvise(ByRef pFormatetc As Win32.FORMATETC, advf As ComTypes.ADVF, adviseSink As ComTypes.IAdviseSink, ByRef connection As Integer) As Integer Implements Win32.IDataObject.DAdvise
        Throw New NotImplementedException()
    End Function

    Public Sub DUnadvise(connection As Integer) Implements Win32.IDataObject.DUnadvise
        Throw New NotImplementedException()
    End Sub

    Public Function EnumDAdvise(ByRef enumAdvise As ComTypes.IEnumSTATDATA) As Integer Implements Win32.IDataObject.EnumDAdvise
        Throw New NotImplementedException()
    End Function
End Class
