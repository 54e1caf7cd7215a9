Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' Debian's tinyproxy on a free port of 127.0.0.1, asking for a user and password of its own.
''' </summary>
Public Class TinyproxyFixture
    Implements IDisposable
    ''' <summary>
    ''' This pair goes into the proxy's BasicAuth line, and the tests give the same pair to the
    ''' service.
    ''' </summary>
    Public Const ProxyUser As String = "proxy-user"
    Public Const ProxyPassword As String = "proxy-pass"
    ''' <summary>
    ''' Chosen when the field is initialised, so the config file and the readiness probe both use
    ''' the same port.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly LogFile As String
    ''' <summary>
    ''' Holds the config and the log; Dispose deletes the folder along with its contents.
    ''' </summary>
    Private ReadOnly m_Folder As String = Directory.CreateTempSubdirectory("tinyproxy").FullName
    Private ReadOnly m_Proxy As Process

    Public Sub New()
        LogFile = Path.Combine(m_Folder, "tinyproxy.log")
        Dim config As String = Path.Combine(m_Folder, "tinyproxy.conf")
        ' LogLevel Connect makes the proxy log each connection, which the first test reads;
        ' BasicAuth makes it refuse any request that lacks this user and password.
        File.WriteAllLines(config, {"Port " & Port, "Listen 127.0.0.1", "LogFile """ & LogFile & """", "LogLevel Connect", "BasicAuth " & ProxyUser & " " & ProxyPassword})
        ' -c points the proxy at the config written above, and Dispose kills the process started
        ' here.
        m_Proxy = Process.Start("tinyproxy", {"-d", "-c", config})
        ' Tries to connect up to 50 times, 100 ms apart (about 5 s), until the proxy accepts; if
        ' it never does, the constructor still returns and the tests fail on their own requests.
        For attempt As Integer = 1 To 50
            Try
                Using New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process must have exited before the folder is deleted, because until then the proxy
        ' may still hold its log file open.
        m_Proxy.Kill()
        m_Proxy.WaitForExit()
        Directory.Delete(m_Folder, True)
    End Sub
End Class

''' <summary>
''' Requests to the tracking stand-in through the proxy. The proxy settings are shared by every
''' instance, so each test puts them back.
''' </summary>
Public Class ProxyTests
    Implements IClassFixture(Of StubServerFixture), IClassFixture(Of TinyproxyFixture), IDisposable
    ''' <summary>
    ''' Kept only so the first test can read the proxy's log.
    ''' </summary>
    Private ReadOnly m_Proxy As TinyproxyFixture
    Private ReadOnly m_Service As DHLTrackingService = BehindLicence()

    Public Sub New(ByVal server As StubServerFixture, ByVal proxy As TinyproxyFixture)
        m_Proxy = proxy
        ' The environment variable is process-wide, so Dispose clears it again.
        Environment.SetEnvironmentVariable("DHL_SERVER_URL", server.Url)
        m_Service.ProxyEnabled = True
        m_Service.ProxyAddress = "127.0.0.1"
        m_Service.ProxyPort = proxy.Port
        m_Service.ProxyID = TinyproxyFixture.ProxyUser
        m_Service.ProxyPassword = TinyproxyFixture.ProxyPassword
    End Sub

    ''' <summary>
    ''' Turns the proxy off and blanks every proxy field, so tests in other classes, which run in
    ''' the same process, connect directly.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_Service.ProxyEnabled = False
        m_Service.ProxyAddress = ""
        m_Service.ProxyPort = 0
        m_Service.ProxyID = ""
        m_Service.ProxyPassword = ""
        Environment.SetEnvironmentVariable("DHL_SERVER_URL", Nothing)
    End Sub

    <Fact>
    Public Sub TrackRequest_GoesThroughTheProxyWithItsCredentials()
        Dim response As TrackingResponse = m_Service.TrackRequest("7779990001")

        Assert.True(response.TransactionSuccessful)
        Assert.True(response.Shipments.Single().ShipmentProcessedSuccessfully)
        ' The live path appears in the proxy's log only if the request actually went through the
        ' proxy.
        Assert.Contains("/APILanding.asp", File.ReadAllText(m_Proxy.LogFile))
    End Sub

    <Fact>
    Public Sub TrackRequest_WithWrongProxyPassword_FailsToCommunicate()
        ' Rejected proxy credentials surface as the same communication error that a missing server
        ' gives.
        m_Service.ProxyPassword = "not-the-password"

        Dim response As TrackingResponse = m_Service.TrackRequest("7779990001")

        Assert.False(response.TransactionSuccessful)
        Assert.Equal("ERROR COMMUNICATING WITH DHL", response.TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub TrackRequest_WithProxyOnAndNoProxyID_ReportsIt()
        ' With the proxy on and no proxy ID, the request is refused before any XML is built, so
        ' RequestXMLDoc stays empty.
        m_Service.ProxyID = ""

        Dim response As TrackingResponse = m_Service.TrackRequest("7779990001")

        Assert.False(response.TransactionSuccessful)
        Assert.Equal("PROXY ID IS REQUIRED WHEN PROXY IS ENABLED", response.TransactionErrorMessage)
        Assert.Equal("", response.RequestXMLDoc)
    End Sub
End Class
