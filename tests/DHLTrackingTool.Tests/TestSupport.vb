Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text

''' <summary>
''' Shared pieces of the tests that send requests: a service behind the licence check, free ports,
''' and servers on 127.0.0.1 for them to reach.
''' </summary>
Public Module TestSupport
    ''' <summary>
    ''' The login that the stand-in's data accepts.
    ''' </summary>
    Public Const StubUserID As String = "DEMOUSER"
    Public Const StubPassword As String = "demo-pass"

    ''' <summary>
    ''' A service with the stand-in's login whose LicenseGuard is set unlocked and not on trial by
    ''' reflection, so that the test begins behind the licence check. No key is made.
    ''' </summary>
    Public Function BehindLicence(Optional ByVal password As String = StubPassword) As DHLTrackingService
        Dim service As New DHLTrackingService()
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim guard As Object = GetType(DHLTrackingService).GetField("m_Hasher", flags).GetValue(service)
        guard.GetType().GetField("m_bIsUnlocked", flags).SetValue(guard, True)
        guard.GetType().GetField("m_bIsTrial", flags).SetValue(guard, False)
        service.DHLUserID = StubUserID
        service.DHLPassword = password
        Return service
    End Function

    Public Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' A server on 127.0.0.1 that takes one request and answers it with the reply, or never answers
    ''' when the reply is Nothing. Closing the listener ends it.
    ''' </summary>
    Public Function StartOneReplyServer(ByVal reply As String) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & FreePort() & "/")
        listener.Start()
        listener.GetContextAsync().ContinueWith(
            Sub(request)
                If reply Is Nothing OrElse request.IsFaulted Then Return
                Dim bytes() As Byte = Encoding.UTF8.GetBytes(reply)
                request.Result.Response.OutputStream.Write(bytes, 0, bytes.Length)
                request.Result.Response.Close()
            End Sub)
        Return listener
    End Function
End Module

''' <summary>
''' The tracking stand-in of stubs/DhlServer, started in-process once for a test class.
''' </summary>
Public Class StubServerFixture
    Implements IDisposable
    Public ReadOnly Url As String
    Private ReadOnly m_Listener As HttpListener

    Public Sub New()
        Dim port As Integer = FreePort()
        m_Listener = DhlServer.TrackingServer.Start(port)
        Url = "http://127.0.0.1:" & port
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Close()
    End Sub
End Class
