Imports System.Net
Imports Microsoft.Win32

''' <summary>
''' Registry, licence and activation. The licence and activation tests run against the web-service
''' stand-in (stubs/WebServices), started here on a free port of 127.0.0.1.
''' </summary>
Public Class MainTests
    ''' <summary>
    ''' A Shared initializer runs once, before the class is first used, so every test in this class
    ''' shares one running service at this address.
    ''' </summary>
    Private Shared ReadOnly ServiceAddress As String = StartStandIn()

    Private Shared Function StartStandIn() As String
        ' Binding to port 0 lets the operating system pick a free loopback port, which is read
        ' back from LocalEndpoint.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        ' The probe is stopped at once so that the port is free for the service to bind in the
        ' next step.
        probe.Stop()
        ' The service is given the chosen port, plus a versions file and a languages folder taken
        ' from the test output directory.
        WebServices.Program.Start(port, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "versions.txt"), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages"))
        Return "http://127.0.0.1:" & port & "/"
    End Function

    <Fact>
    Public Sub RegistryRoundTripReadsNumbersAndEnumsBackWithCInt()
        Dim subKey As String = "Software\uMark.Tests"
        Main.SetRegValue(Registry.CurrentUser, subKey, "Count", 12)
        ' A Filter enum value is stored alongside a whole number and a Double, so one key holds
        ' three value kinds.
        Main.SetRegValue(Registry.CurrentUser, subKey, "Filter", Filter.Rome)
        Main.SetRegValue(Registry.CurrentUser, subKey, "Size", 2.5)
        Assert.Equal(12, CInt(Main.GetRegValue(Registry.CurrentUser, subKey, "Count")))
        ' GetRegValue returns an Object, so the enum is read back through CInt before CType turns
        ' it into Filter.
        Assert.Equal(Filter.Rome, CType(CInt(Main.GetRegValue(Registry.CurrentUser, subKey, "Filter")), Filter))
        Assert.Equal(2.5, CDbl(Main.GetRegValue(Registry.CurrentUser, subKey, "Size")))
        Main.DeleteRegValue(Registry.CurrentUser, subKey, "Count")
        ' Once the value is deleted, reading it gives Nothing rather than an error.
        Assert.Null(Main.GetRegValue(Registry.CurrentUser, subKey, "Count"))
        ' Removing the whole test key leaves nothing behind for the next run.
        Registry.CurrentUser.DeleteSubKeyTree(subKey)
    End Sub

    <Fact>
    Public Sub CheckLicenseStaysFreeWithoutKeyAndWithRefusedKey()
        ' Main.ServiceAddress is shared state, and another test points it at port 1, so each
        ' service test sets it again.
        Main.ServiceAddress = ServiceAddress
        ' Deleting the key first makes the free-mode case independent of earlier runs.
        Main.DeleteRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "LicenseKey")
        Main.CheckLicense()
        Assert.Equal("Free", Main.Mode)
        Assert.False(Main.IsRegistered)

        Main.SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "LicenseKey", "ABCD-EFGH-IJKL-MNOP")
        Try
            Main.CheckLicense()
            Assert.Equal("Free", Main.Mode)
            Assert.False(Main.IsRegistered)
        Finally
            Main.DeleteRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "LicenseKey")
        End Try
    End Sub

    <Fact>
    Public Sub ActivationRefusedByServiceLeavesIsActivatedFalse()
        Main.ServiceAddress = ServiceAddress
        ' Resetting the shared flag makes the later assertion depend only on this call.
        Main.IsActivated = False
        ' "1", the refusal Splash reports, not the "" or "0" it takes for a service it could not reach.
        Assert.Equal("1", Main.ActivateuMark("someone@example.org"))
        Assert.False(Main.IsActivated)
        Assert.True(String.IsNullOrEmpty(Main.GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "Activated")))
    End Sub

    <Fact>
    Public Sub ActivationWithoutServiceGivesTheUnreachableAnswer()
        ' The test expects no service at this address, so the call takes the unreachable path.
        Main.ServiceAddress = "http://127.0.0.1:1/"
        Assert.Equal("0", Main.ActivateuMark("someone@example.org"))
        Assert.False(Main.IsActivated)
    End Sub

    <Fact>
    Public Sub ImportOldSettingsCopiesTheEarlierVersionsSettingsAndNothingWithoutIt()
        Dim proKey As String = "Software\Landaren\uMark Pro"
        Main.DeleteRegValue(Registry.CurrentUser, proKey, "InstallPath")
        ' With no InstallPath value, the call is only required to complete without throwing.
        Main.ImportOldSettings()

        Dim oldDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "uMarkPro.Tests")
        IO.Directory.CreateDirectory(IO.Path.Combine(oldDir, "Settings"))
        IO.File.WriteAllText(IO.Path.Combine(oldDir, "Settings", "Old.ucs"), "<Settings />")
        Main.SetRegValue(Registry.CurrentUser, proKey, "InstallPath", oldDir)
        Try
            Main.ImportOldSettings()
            ' SettingsDir is joined to the file name with &, so it must already end with a path
            ' separator.
            Assert.Equal("<Settings />", IO.File.ReadAllText(Main.SettingsDir & "Old.ucs"))
        Finally
            Main.DeleteRegValue(Registry.CurrentUser, proKey, "InstallPath")
            IO.File.Delete(Main.SettingsDir & "Old.ucs")
            IO.Directory.Delete(oldDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ProgramCarriesItsVersion()
        Assert.Equal(New Version(6, 5, 0, 0), GetType(Main).Assembly.GetName().Version)
    End Sub

    <Fact>
    Public Sub IsEmailNeedsNameAtAndDomainWithDot()
        Assert.True(Main.IsEmail("someone@example.org"))
        ' These cases reject a domain without a dot, a space in the name, and a missing @.
        Assert.False(Main.IsEmail("someone@example"))
        Assert.False(Main.IsEmail("some one@example.org"))
        Assert.False(Main.IsEmail("example.org"))
    End Sub
End Class
