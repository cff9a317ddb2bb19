Imports System.IO
Imports System.Net
Imports Xunit

' Starts the stand-in server on the port in port.txt beside the built exe.
Public Class StandInServer
    ''' <summary>
    ''' xUnit builds this fixture once for the test class, and Listen has already started the
    ''' listener when it returns, so the first test finds the port open.
    ''' </summary>
    Public Sub New()
        ' The port comes from the first line of port.txt in ExeFolder, the folder the tests run
        ' ClientAutoDialer.exe from by default.
        Dim listener As HttpListener = AutoDialServer.Listen(File.ReadAllLines(Path.Combine(Module1Tests.ExeFolder, "port.txt"))(0))
        ' Serve loops on GetContext and never returns, so it gets its own thread; IsBackground
        ' lets the test process end while that thread is still waiting.
        Dim serving As New Threading.Thread(Sub() AutoDialServer.Serve(listener)) With {.IsBackground = True}
        serving.Start()
    End Sub
End Class

' Each test starts ClientAutoDialer.exe as a link handler does: under mono, one link, no input.
Public Class Module1Tests
    Implements IClassFixture(Of StandInServer)

    ' The tests are built in tests/bin/<Configuration>/net10.0, the program in src/bin/<Configuration>/net48.
    Private Shared ReadOnly Built As New DirectoryInfo(AppContext.BaseDirectory)
    ''' <summary>
    ''' For a BaseDirectory of root/tests/bin/Debug/net10.0/, the four Parents climb Debug, bin,
    ''' tests, root, and Built.Parent.Name is Debug, giving root/src/bin/Debug/net48.
    ''' </summary>
    Public Shared ReadOnly ExeFolder As String = Path.Combine(Built.Parent.Parent.Parent.Parent.FullName, "src", "bin", Built.Parent.Name, "net48")

    Private Shared Function Run(ByVal link As String, Optional ByVal folder As String = Nothing) As String
        ' Standard input is redirected only so it can be closed at once, leaving the program no
        ' input.
        Dim start As New ProcessStartInfo("mono") With {.RedirectStandardInput = True, .RedirectStandardOutput = True}
        start.ArgumentList.Add(Path.Combine(If(folder, ExeFolder), "ClientAutoDialer.exe"))
        start.ArgumentList.Add(link)
        start.Environment("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(start)
            program.StandardInput.Close()
            ' Output is read asynchronously before waiting, so a full pipe cannot stall the
            ' program while WaitForExit blocks.
            Dim output As Task(Of String) = program.StandardOutput.ReadToEndAsync()
            ' After 60 seconds the program is killed, and the assert below then fails with its
            ' message.
            If Not program.WaitForExit(60000) Then program.Kill()
            Assert.True(program.HasExited AndAlso program.ExitCode = 0, "the program did not end on its own")
            Return output.Result.Trim()
        End Using
    End Function

    <Theory>
    <InlineData("/uri:tel:+91 98765 43210")>
    <InlineData("/uri:callto:%2B91%2098765%2043210")>
    Public Sub DialsTheNumberOfATelOrCalltoLink(ByVal link As String)
        ' Both links must produce the same number with its spaces, and waitresponse=false, in the
        ' echo built by Serve.
        Assert.Equal("dial mobileno=+91 98765 43210 waitresponse=false", Run(link))
    End Sub

    <Theory>
    <InlineData("action=dial&mobileno=+919876543210&waitresponse=true", "dial mobileno=+919876543210 waitresponse=true")>
    <InlineData("action=dial&mobileno=9876543210&waitresponse=false&callback=http://crm.local/done", "dial mobileno=9876543210 waitresponse=false callback=http://crm.local/done")>
    <InlineData("action=disconnect&mobileno=9876543210&waitresponse=true", "disconnect mobileno=9876543210 waitresponse=true")>
    <InlineData("action=disconnect&mobileno=9876543210&waitresponse=false&callback=http://crm.local/done", "disconnect mobileno=9876543210 waitresponse=false callback=http://crm.local/done")>
    Public Sub SendsTheActionOfAClientDialerLink(ByVal query As String, ByVal reply As String)
        ' The expected reply carries a callback only when the link had one, matching the check in
        ' Serve.
        Assert.Equal(reply, Run("/uri:clientdialer://autodialrequest/?" & query))
    End Sub

    <Theory>
    <InlineData("action=redial&mobileno=9876543210&waitresponse=true", "Value cannot be null")>
    <InlineData("action", "Index was outside the bounds of the array")>
    Public Sub PrintsTheErrorOfABadClientDialerLinkAndEnds(ByVal query As String, ByVal message As String)
        ' A bad link must still exit with code 0, since Run asserts that.
        Dim output As String = Run("/uri:clientdialer://autodialrequest/?" & query)
        Assert.StartsWith(message, output)
        ' The output must also hold a stack frame from Module1.Main.
        Assert.Contains("Module1.Main", output)
    End Sub

    <Fact>
    Public Sub PrintsTheErrorWhenNoServerListensAndEnds()
        ' A new folder gets a copy of the exe and its own port.txt, so the fixture's listener is
        ' not used.
        Dim folder As String = Directory.CreateTempSubdirectory().FullName
        File.Copy(Path.Combine(ExeFolder, "ClientAutoDialer.exe"), Path.Combine(folder, "ClientAutoDialer.exe"))
        ' Port 0 lets the system pick a free port; stopping the probe leaves nothing listening on
        ' it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        File.WriteAllText(Path.Combine(folder, "port.txt"), CType(probe.LocalEndpoint, IPEndPoint).Port.ToString())
        probe.Stop()
        Dim output As String = Run("/uri:tel:9876543210", folder)
        ' The folder is deleted before the asserts, so a failing assert does not leave it behind.
        Directory.Delete(folder, True)
        Assert.Contains("Connection refused", output)
        Assert.Contains("Module1.Main", output)
    End Sub
End Class
