''' <summary>
''' CTMPUtils run as the installer runs it.
''' </summary>
Public Class CTMPUtilsTests

    <Fact>
    Public Sub InstallCopiesTheClientLibraryIntoTheHostFoldersAndLogs()
        ' Waiting for the installer to exit means the copies and the log are complete before they
        ' are read.
        Dim sWork As String = TestHome.Dir & "install/"
        Directory.CreateDirectory(sWork)
        ' The installer needs the library in the test home's bin folder so that it can place it in
        ' both host folders compared below.
        File.Copy(TestHome.BinDir & "RalneNo.dll", TestHome.Dir & "bin/RalneNo.dll", True)
        Dim oStart As New ProcessStartInfo("mono", """" & TestHome.BinDir & "CTMPUtils.exe"" -i")
        oStart.WorkingDirectory = sWork
        oStart.UseShellExecute = False
        Process.Start(oStart).WaitForExit()
        Dim abLibrary() As Byte = File.ReadAllBytes(TestHome.BinDir & "RalneNo.dll")
        Assert.Equal(abLibrary, File.ReadAllBytes(TestHome.HostDir & "Inst1/Routines/RalneNo.dll"))
        Assert.Equal(abLibrary, File.ReadAllBytes(TestHome.HostDir & "Development/Bin/RalneNo.dll"))
        Dim sLog As String = File.ReadAllText(sWork & "custominstallactions.log")
        ' A permissions error is expected, yet the log must still end with the completion line, so
        ' that failure does not stop the run.
        Assert.Contains("Error setting directory permissions: ", sLog)
        Assert.EndsWith("Custom Installation Actions Complete" & Environment.NewLine, sLog)
    End Sub

End Class
