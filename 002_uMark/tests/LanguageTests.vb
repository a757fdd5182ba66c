Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The English phrases and tips copied beside the program, and the latest-version check against
''' the web-service stand-in (stubs/WebServices) on a free port of 127.0.0.1.
''' </summary>
Public Class LanguageTests
    Private Shared ReadOnly TestFolder As String = Path.GetDirectoryName(GetType(LanguageTests).Assembly.Location)

    ''' <summary>
    ''' ReadLanguage and ReadTips look beside the program (the domain's base folder). The runner's
    ''' domain is based in the runner's folder, so the work runs in a domain based in the test
    ''' folder, where the build copies Languages\en; it hands back what it stored as "Result".
    ''' </summary>
    Private Shared Function InTestFolder(ByVal work As CrossAppDomainDelegate) As Object
        Dim domain As AppDomain = AppDomain.CreateDomain("TestFolder", Nothing, New AppDomainSetup With {.ApplicationBase = TestFolder})
        Try
            domain.DoCallBack(work)
            Return domain.GetData("Result")
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Shared Sub LoadPhrases()
        General.ReadLanguage()
        AppDomain.CurrentDomain.SetData("Result", General.Phrases)
    End Sub

    Private Shared Sub LoadTips()
        General.Lang = "en"
        ReadTips()
        AppDomain.CurrentDomain.SetData("Result", New Object() {htTips, Nums.ToArray()})
    End Sub

    <Fact>
    Public Sub ReadLanguageLoadsEnglishPhrases()
        Dim phrases As Hashtable = InTestFolder(AddressOf LoadPhrases)
        Assert.Equal("Please select a folder.", phrases("140"))
    End Sub

    <Fact>
    Public Sub EveryPhraseIdTheCodeReadsIsInPhrasesFile()
        Dim phrases As Hashtable = InTestFolder(AddressOf LoadPhrases)
        Dim missing As New List(Of String)
        For Each file As String In Directory.GetFiles(Path.Combine(TestFolder, "..", "..", "..", "..", "src"), "*.vb")
            For Each m As Match In Regex.Matches(IO.File.ReadAllText(file), "Phrases(\.Item)?\(""(\d+)""\)", RegexOptions.IgnoreCase)
                If Not phrases.ContainsKey(m.Groups(2).Value) Then missing.Add(Path.GetFileName(file) & ": " & m.Groups(2).Value)
            Next
        Next
        Assert.Empty(missing)
    End Sub

    <Fact>
    Public Sub ReadTipsFillsTheTipsInFileOrder()
        Dim result() As Object = InTestFolder(AddressOf LoadTips)
        Dim tips As Hashtable = result(0)
        Dim nums() As Integer = result(1)
        Assert.True(tips.Count > 1)
        Assert.Equal(tips.Count, nums.Length)
        Assert.StartsWith("Drag images", CStr(tips(nums(0).ToString)))
    End Sub

    <Fact>
    Public Sub GetLatestVersionReturnsTheServiceVersionAndFailsWithoutService()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim service As HttpListener = WebServices.Program.Start(port, Path.Combine(TestFolder, "versions.txt"), Path.Combine(TestFolder, "Languages"))
        Try
            Main.ServiceAddress = "http://127.0.0.1:" & port & "/"
            Assert.Equal("6.5", New Landaren.CheckUpdates().GetLatestVersion("uMark Professional"))
        Finally
            service.Stop()
        End Try
        Main.ServiceAddress = "http://127.0.0.1:1/"
        Assert.Throws(Of WebException)(Function() New Landaren.CheckUpdates().GetLatestVersion("uMark Professional"))
    End Sub
End Class
