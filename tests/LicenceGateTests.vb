' Each program, started as a user starts it, refuses to work without a licence file and leaves
' its input as it was.
Public Class LicenceGateTests

    <Theory>
    <InlineData("Expand.exe", "./MODEL.INP")>
    <InlineData("Collapse.exe", "./MODEL.INP")>
    <InlineData("ToCSV.exe", "-T ./MODEL.INP")>
    Public Sub RefusesWithoutLicence(ByVal Program As String, ByVal Arguments As String)
        ' A fresh folder serves as both the working directory and TARP_HOME, so no licence file
        ' can be found there and MODEL.INP is the only file in it.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        Dim Deck As String = "C MODEL" & vbLf & "INCLUDE SUB.INP" & vbLf
        File.WriteAllText(Path.Combine(Folder, "MODEL.INP"), Deck)

        Dim Start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Program) & """ " & Arguments)
        Start.WorkingDirectory = Folder
        Start.UseShellExecute = False
        Start.RedirectStandardOutput = True
        Start.EnvironmentVariables("TARP_HOME") = Folder
        ' MONO_IOMAP=all lets the programs open paths written with backslashes or in a different
        ' case, and with DISPLAY removed they cannot open a window on an X display.
        Start.EnvironmentVariables("MONO_IOMAP") = "all"
        Start.EnvironmentVariables.Remove("DISPLAY")
        Dim Run As Process = Process.Start(Start)
        ' Standard output is read to its end before WaitForExit, so a full pipe cannot block the
        ' child process while the test waits for it to exit.
        Dim Output As String = Run.StandardOutput.ReadToEnd()
        Run.WaitForExit()

        Assert.Contains("This function is only avaiable for licensed installations", Output)
        Assert.Equal(Deck, File.ReadAllText(Path.Combine(Folder, "MODEL.INP")))
        Assert.Equal(New String() {Path.Combine(Folder, "MODEL.INP")}, Directory.GetFiles(Folder))
        Directory.Delete(Folder, True)
    End Sub

End Class
