Public Class WindowsApiTests

    ' Job 31: kernel32, advapi32, oleaut32 and user32 do not exist here. The calls compile and fail
    ' as their own error handling allows; the Win32Functions declarations have none and throw.
    <Fact>
    Public Sub WindowsApiCallsFailAsTheirErrorHandlingAllows()
        Dim server As New EldeRia.RegCOMServer
        Assert.False(server.RegisterServer(Path.Combine(Path.GetTempPath(), "none.dll"), True, False))
        Assert.False(server.MapHKCLasses2HKCU())
        ' Nothing was called, so nothing succeeded.
        Assert.False(server.MapHKCLasses2HKCU("null"))
        Assert.False(server.OaEnablePerUserRegistration())

        Assert.False(InstallLib32.SystemChecker.Is64BitOperatingSystem())
        Assert.Equal("", InstallLib32.SystemChecker.GetRegasmPath(True))

        Assert.ThrowsAny(Of TypeLoadException)(Function() EldeRia.Win32Functions.GetFileAttributes(Path.GetTempPath()))
        Assert.ThrowsAny(Of TypeLoadException)(Function() DrareVia.Win32Functions.CreateHardLink("a", "b", IntPtr.Zero))
    End Sub
End Class
