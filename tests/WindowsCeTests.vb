' DeviceID, Registry and Process as they call coredll.dll, here the stand-in from stubs/.
Public Class WindowsCeTests

    <Fact>
    Public Sub GetDeviceIDGivesPresetAndPlatformIdInHex()
        ' The stand-in's IDs are the two halves of the machine-id.
        Dim hex As String = IO.File.ReadAllText("/etc/machine-id").Trim().ToUpper()
        ' GetDeviceID returns the first 16 hex digits, a hyphen, then the next 16, all in upper
        ' case.
        Assert.Equal(hex.Substring(0, 16) & "-" & hex.Substring(16, 16), DeviceID.GetDeviceID())
    End Sub

    <Fact>
    Public Sub RegistryReadsStringsAndNumbers()
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "[HKEY_LOCAL_MACHINE\Ident]" & vbLf & """Name""=""Pocket PC""" & vbLf & """Count""=dword:0000002a" & vbLf)
        ' The registry reads that follow take their keys and values from this file.
        Environment.SetEnvironmentVariable("COREDLL_REGISTRY", file)
        Assert.Equal("Pocket PC", Registry.GetString(Registry.RootKey.LocalMachine, "Ident", "Name"))
        ' The dword is stored in hex, so 2a reads as 42.
        Assert.Equal(42, Registry.GetInt(Registry.RootKey.LocalMachine, "Ident", "Count"))
        Assert.Equal("", Registry.GetString(Registry.RootKey.LocalMachine, "Ident", "Missing"))
        ' The same key under another root is absent, so the number falls back to 0.
        Assert.Equal(0, Registry.GetInt(Registry.RootKey.CurrentUser, "Ident", "Count"))
    End Sub

    <Fact>
    Public Sub CreateProcStartsAProgram()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim pi As New ProcessInfo
        Assert.True(Process.CreateProc("touch", file, pi))
        Assert.True(pi.ProcessId > 0)
        Dim waited As Integer = 0
        ' The started program runs on its own, so the file is polled every 50 ms for up to five
        ' seconds.
        While Not IO.File.Exists(file) AndAlso waited < 5000
            Threading.Thread.Sleep(50) : waited += 50
        End While
        Assert.True(IO.File.Exists(file))
        Assert.False(Process.CreateProc("no-such-program-here", "", Nothing))
    End Sub

End Class
