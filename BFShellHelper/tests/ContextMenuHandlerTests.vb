''' <summary>
''' Runs the example program under mono on two temporary files and checks its console output for the
''' inserted submenu, its command, the help text and what BF opened. It also calls the handler
''' directly for a default-only request and an empty selection.
''' </summary>
Public Class ContextMenuHandlerTests
    <Fact>
    Public Sub OpensTheSelectedFilesInBF()
        Dim first = Path.GetTempFileName(), second = Path.GetTempFileName()
        ' Byte(2) holds 3 bytes and Byte(6) holds 7, as asserted below.
        File.WriteAllBytes(first, New Byte(2) {})
        File.WriteAllBytes(second, New Byte(6) {})
        Dim start As New ProcessStartInfo("mono", $"BFShellHelperExample.exe ""{first}"" ""{second}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}

        Dim output = Process.Start(start).StandardOutput.ReadToEnd()

        ' The id is the popup's handle. Flags 0x410 are MF_BYPOSITION Or MF_POPUP.
        Assert.Contains("menu 1, inserted at 0: id 2, flags 0x410, ""BF""", output)
        ' idCmdFirst 1 plus OpenCommand 0 gives id 1.
        Assert.Contains("menu 2, appended: id 1, flags 0x0, ""Open in BF""", output)
        Assert.Contains("Help text: Opens the selected files in BF.", output)
        Assert.Contains($"BF opened {first}: 3 bytes", output)
        Assert.Contains($"BF opened {second}: 7 bytes", output)
    End Sub

    <Fact>
    Public Sub DefaultOnlyAddsNothing()
        Dim menu = Win32.CreatePopupMenu()
        Dim flags = Win32.ContextMenuFlag.CMF_DEFAULTONLY Or &H10000

        Assert.Equal(0, New ContextMenuHandler().QueryContextMenu(menu.ToInt32(), 0, 1, &H7FFF, flags))
        ' The next handle being menu + 1 shows that no popup was created.
        Assert.Equal(menu + 1, Win32.CreatePopupMenu())
    End Sub

    <Fact>
    Public Sub EmptySelectionIsDeclined()
        Dim selection = Marshal.GetComInterfaceForObject(New DropFilesDataObject({}), GetType(Win32.IDataObject))

        Assert.Equal(&H80004005, New ContextMenuHandler().Initialize(IntPtr.Zero, selection, IntPtr.Zero))
    End Sub
End Class
