Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Web.Services.Protocols
Imports ubereat_api.UberEatWebApi
Imports Xunit

''' <summary>Starts the web service stand-in on a free port for the tests, and stops it after them.</summary>
Public Class StandIn
    Implements IDisposable

    ''' <summary>
    ''' The .asmx address on the port picked below.
    ''' </summary>
    Public ReadOnly Url As String
    Private ReadOnly server As Process

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = "http://localhost:" & port & "/UberWebApi.asmx"
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UberWebApiStub.exe")
        server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Waits for the process's first output line before any test runs.
        server.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

Public Class UberWebApiTests
    Implements IClassFixture(Of StandIn)

    ''' <summary>
    ''' xUnit makes a new instance, and so a new client, for each test.
    ''' </summary>
    Private ReadOnly api As New UberWebApi()

    Public Sub New(standIn As StandIn)
        api.Url = standIn.Url
    End Sub

    <Fact>
    Public Sub HelloWorldAnswers()
        Assert.Equal("Hello World", api.HelloWorld())
    End Sub

    <Fact>
    Public Sub UpdatedMenuIsTheStoresMenu()
        ' The ampersand must survive XML escaping both ways.
        Dim menu As String = "{""items"":[{""name"":""rice & egg"",""price"":80}]}"
        Assert.Equal(menu, api.update_menu("store-a", menu))
        Assert.Equal(menu, api.get_store_menu("store-a"))
    End Sub

    <Fact>
    Public Sub AsyncCallRaisesCompletedWithResult()
        Dim result As String = Nothing
        Dim done As New ManualResetEvent(False)
        ' The handler is attached before the call so completion can't be missed; the 10-second
        ' wait fails rather than hangs.
        AddHandler api.update_menuCompleted,
            Sub(sender, e)
                result = e.Result
                done.Set()
            End Sub
        api.update_menuAsync("store-b", "[1,2]")
        Assert.True(done.WaitOne(10000))
        Assert.Equal("[1,2]", result)
    End Sub

    <Fact>
    Public Sub StoreWithoutMenuIsASoapFault()
        ' A fault from the server reaches the caller as SoapException.
        Assert.Throws(Of SoapException)(Function() api.get_store_menu("no-such-store"))
    End Sub

    <Fact>
    Public Sub UrlRuleTiesDefaultCredentialsToLocalUrl()
        ' Default credentials are expected on for a new client and for localhost:8080, and off for
        ' another host.
        Dim local As New UberWebApi()
        Assert.True(local.UseDefaultCredentials)
        local.Url = "http://localhost:8080/UberWebApi.asmx"
        Assert.True(local.UseDefaultCredentials)
        local.Url = "http://menu.example/UberWebApi.asmx"
        Assert.False(local.UseDefaultCredentials)

        Dim chosen As New UberWebApi()
        ' Once set explicitly, the flag should survive the Url change.
        chosen.UseDefaultCredentials = True
        chosen.Url = "http://menu.example/UberWebApi.asmx"
        Assert.True(chosen.UseDefaultCredentials)

        ' On localhost with port 80 the flag is expected to be off.
        Dim lowPort As New UberWebApi()
        lowPort.Url = "http://localhost:80/UberWebApi.asmx"
        Assert.False(lowPort.UseDefaultCredentials)
    End Sub
End Class
