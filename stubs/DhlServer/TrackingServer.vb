' STAND-IN for the courier's XML tracking server, for runs and tests on this machine only; it is not
' the courier's server. It listens on 127.0.0.1 and answers each tracking request from the login and
' the shipments held in LiveShipments.xml (path /APILanding.asp) and TestShipments.xml (path
' /APILandingTest.asp).
Imports System.IO
Imports System.Net
Imports System.Xml

Public Module TrackingServer
    Public Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8089)
        Start(port)
        Console.WriteLine("Courier tracking stand-in listening on http://127.0.0.1:" & port & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts answering on 127.0.0.1 at the port, on a background thread. Stopping the listener
    ''' that comes back ends it.
    ''' </summary>
    Public Function Start(ByVal port As Integer) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Threading.Thread(Sub() Serve(listener))
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Sub Serve(ByVal listener As HttpListener)
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Dim dataFile As String = Nothing
            Select Case context.Request.Url.AbsolutePath.ToLowerInvariant()
                Case "/apilanding.asp" : dataFile = "LiveShipments.xml"
                Case "/apilandingtest.asp" : dataFile = "TestShipments.xml"
            End Select
            If dataFile Is Nothing OrElse context.Request.HttpMethod <> "POST" Then
                context.Response.StatusCode = 404
            Else
                Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                Dim reply() As Byte = Text.Encoding.UTF8.GetBytes(Answer(body, dataFile).OuterXml)
                context.Response.ContentType = "text/xml"
                context.Response.OutputStream.Write(reply, 0, reply.Length)
            End If
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' A request-level Fault for a body that is not a tracking request or for a login other than
    ''' the data's; otherwise one Shipment per requested number, in request order: the held one, or
    ''' the number with a Fault when it is not held.
    ''' </summary>
    Public Function Answer(ByVal body As String, ByVal dataFile As String) As XmlDocument
        Dim data As New XmlDocument()
        data.Load(Path.Combine(AppContext.BaseDirectory, dataFile))
        Dim reply As New XmlDocument()
        reply.LoadXml("<?xml version='1.0'?><ECommerce action='Response' version='1.1'><Track action='Get' version='1.0'/></ECommerce>")
        Dim track As XmlNode = reply.SelectSingleNode("/ECommerce/Track")

        Dim request As New XmlDocument()
        Try
            request.LoadXml(body)
        Catch ex As XmlException
        End Try
        If request.SelectSingleNode("/ECommerce/Track") Is Nothing Then
            track.AppendChild(Fault(reply, Nothing, "1000", "The request could not be read"))
            Return reply
        End If
        If request.SelectSingleNode("/ECommerce/Requestor/ID")?.InnerText <> data.SelectSingleNode("/Shipments/Login/ID").InnerText OrElse
           request.SelectSingleNode("/ECommerce/Requestor/Password")?.InnerText <> data.SelectSingleNode("/Shipments/Login/Password").InnerText Then
            track.AppendChild(Fault(reply, Nothing, "1001", "Invalid user ID or password"))
            Return reply
        End If

        For Each number As XmlNode In request.SelectNodes("/ECommerce/Track/Shipment/TrackingNbr")
            Dim held As XmlNode = data.SelectNodes("/Shipments/Shipment").Cast(Of XmlNode)().
                FirstOrDefault(Function(s) s("TrackingNbr").InnerText = number.InnerText)
            If held IsNot Nothing Then
                track.AppendChild(reply.ImportNode(held, True))
            Else
                Dim missing As XmlNode = track.AppendChild(reply.CreateElement("Shipment"))
                missing.AppendChild(reply.CreateElement("TrackingNbr")).InnerText = number.InnerText
                missing.AppendChild(Fault(reply, "Track", "4001", "No shipment found for tracking number " & number.InnerText))
            End If
        Next
        Return reply
    End Function

    Private Function Fault(ByVal reply As XmlDocument, ByVal source As String, ByVal code As String, ByVal description As String) As XmlNode
        Dim node As XmlNode = reply.CreateElement("Fault")
        If source IsNot Nothing Then node.AppendChild(reply.CreateElement("Source")).InnerText = source
        node.AppendChild(reply.CreateElement("Code")).InnerText = code
        node.AppendChild(reply.CreateElement("Description")).InnerText = description
        Return node
    End Function
End Module
