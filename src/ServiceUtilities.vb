' Shared helpers for the carrier services: regular-expression validators, XML escaping and
' stripping, date formatting, and three routines that send a ServiceTransaction over HTTP. The
' module-level SharedProxy and TimeoutMilliseconds are read by every send routine, so settings
' applied through any DHLTrackingService instance affect every request in the process. Each send
' routine loads the reply into the transaction's XMLResponse or, on any exception, marks the
' transaction as an error with a carrier-specific message and an empty response document.
Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml

Module ServiceUtilities
    ''' <summary>
    ''' Anchored only at the start, so any text beginning with five digits matches; for "12345-6789"
    ''' GetFiveDigitZip returns "12345".
    ''' </summary>
    Private Const ZIP5_Regex As String = "^(\d{5})(?x)"
    ''' <summary>
    ''' This and the ZIP+4, routing and phone patterns are anchored at both ends, so the value must
    ''' be the digits alone: "1234" matches here but "12345" does not.
    ''' </summary>
    Private Const CY_ADDRESS_Regex As String = "^(\d{4})(?x)$"
    Private Const ZIPPLUS4_Regex As String = "^(\d{5})-(\d{4})(?x)$"
    Private Const ROUTING_NO_Regex As String = "^(\d{9})(?x)$"
    ''' <summary>
    ''' Unanchored and applied case-insensitively, so an address is found inside longer text; the
    ''' final part must be two to four letters.
    ''' </summary>
    Private Const EMAIL_Regex As String = "[A-Z0-9._%-]+@[A-Z0-9._%-]+\.[A-Z]{2,4}"
    Private Const PHONE_NUMBER_Regex As String = "^(\d{10})(?x)$"
    ''' <summary>
    ''' One instance for the whole process; DHLTrackingService's proxy properties read and write it
    ''' directly.
    ''' </summary>
    Friend SharedProxy As New ProxySettings
    ''' <summary>
    ''' Sixty seconds by default; DHLTrackingService.ConnectionTimeout stores seconds times 1000
    ''' here, accepting only 5 to 100, so 30 becomes 30000.
    ''' </summary>
    Friend TimeoutMilliseconds As Integer = 60000

    Friend Function FormatMonthYear(ByVal dt As DateTime) As String
        If IsNothing(dt) Then Return ""
        Return Format(dt, "MMyyyy")
    End Function

    Friend Function FormatYearMonthDay(ByVal dt As DateTime) As String
        If IsNothing(dt) Then Return ""
        Return Format(dt, "yyyyMMdd")
    End Function

    ''' <summary>
    ''' Keeps the characters Char.IsDigit accepts, in order: "(555) 123-4567" gives "5551234567";
    ''' Nothing gives an empty string.
    ''' </summary>
    Friend Function ExtractDigits(ByVal strIn As String) As String
        Dim res As String = ""
        If IsNothing(strIn) Then Return res
        For i As Integer = 0 To strIn.Length - 1
            If Char.IsDigit(strIn.Chars(i)) Then
                res &= strIn.Chars(i)
            End If
        Next
        Return res
    End Function

    Friend Function IsPhoneNumber(ByVal Value As String) As Boolean
        ' Regex.IsMatch throws on a Nothing value, so callers of this and the other validators
        ' must pass a string.
        Return Regex.IsMatch(Value, PHONE_NUMBER_Regex)
    End Function

    Friend Function GetEmail(ByVal Value As String) As String
        ' Returns the first address found, or an empty string when nothing matches.
        Return Regex.Match(Value, EMAIL_Regex, RegexOptions.IgnoreCase).ToString()
    End Function

    Friend Function IsEmail(ByVal Value As String) As Boolean
        Return Regex.IsMatch(Value, EMAIL_Regex, RegexOptions.IgnoreCase)
    End Function

    Friend Function GetRoutingNumber(ByVal Value As String) As String
        Return Regex.Match(Value, ROUTING_NO_Regex).ToString()
    End Function
    Friend Function IsRoutingNumber(ByVal Value As String) As Boolean
        Return Regex.IsMatch(Value, ROUTING_NO_Regex)
    End Function

    Friend Function GetZipFourNumber(ByVal Value As String) As String
        Return Regex.Match(Value, ZIPPLUS4_Regex).ToString()
    End Function
    Friend Function IsZipFourNumber(ByVal Value As String) As Boolean
        Return Regex.IsMatch(Value, ZIPPLUS4_Regex)
    End Function

    Friend Function IsFiveDigitZip(ByVal Value As String) As Boolean
        Return Regex.IsMatch(Value, ZIP5_Regex)

    End Function
    Friend Function GetFiveDigitZip(ByVal Value As String) As String
        Return Regex.Match(Value, ZIP5_Regex).ToString()
    End Function

    Friend Function GetCY_Address_Code(ByVal Value As String) As String
        Return Regex.Match(Value, CY_ADDRESS_Regex).ToString()
    End Function
    Friend Function IsCY_Address_Code(ByVal Value As String) As Boolean
        Return Regex.IsMatch(Value, CY_ADDRESS_Regex)
    End Function

    Friend Sub SendUspsRequest(ByVal UspsTransaction As ServiceTransaction)
        If UspsTransaction.IsError Then Exit Sub
        Dim NetworkCreds As NetworkCredential
        Dim COMMInterface As WebRequest
        Try

            ' The request body holds the complete request URL, query included, and is sent with
            ' the default method, GET for HTTP.
            COMMInterface = WebRequest.Create(UspsTransaction.RequestBody.ToString)
            COMMInterface.Timeout = TimeoutMilliseconds

            ' Credentials carry the proxy domain only when one is set.
            If SharedProxy.ProxyEnabled Then
                If Not SharedProxy.ProxyDomain = "" Then
                    NetworkCreds = New NetworkCredential(SharedProxy.ProxyID, SharedProxy.ProxyPassword, SharedProxy.ProxyDomain)
                Else
                    NetworkCreds = New NetworkCredential(SharedProxy.ProxyID, SharedProxy.ProxyPassword)
                End If
                Dim proxyObject As WebProxy
                ' The port converts to Boolean, so any nonzero port uses the address-and-port
                ' constructor and zero uses the address alone.
                If SharedProxy.ProxyPort Then
                    proxyObject = New WebProxy(SharedProxy.ProxyAddress, SharedProxy.ProxyPort)
                Else
                    proxyObject = New WebProxy(SharedProxy.ProxyAddress)
                End If
                proxyObject.Credentials = NetworkCreds
                COMMInterface.Proxy = proxyObject
            End If

            ' The whole reply must be well-formed XML; otherwise LoadXml throws and the Catch
            ' marks the transaction failed.
            Using ReadResponse As New StreamReader(COMMInterface.GetResponse().GetResponseStream())
                UspsTransaction.XMLResponse.LoadXml(ReadResponse.ReadToEnd())
            End Using
        Catch ex As Exception
            UspsTransaction.IsError = True
            UspsTransaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH USPS"
            ' Replaces any partly loaded document, so a failed transaction exposes an empty
            ' response.
            UspsTransaction.XMLResponse = New XmlDocument
        End Try
    End Sub

    ''Added Timeout to connect to the transaction
    Friend Sub PostUpsRequest(ByVal UpsTransaction As ServiceTransaction, ByVal ConnectURL As String)
        ' A transaction already marked failed is left untouched, keeping its first error message.
        If UpsTransaction.IsError Then Exit Sub
        Dim NetworkCreds As NetworkCredential
        Dim COMMInterface As WebRequest
        Dim WriteQuery As StreamWriter
        Try
            COMMInterface = WebRequest.Create(ConnectURL)
            COMMInterface.Timeout = TimeoutMilliseconds
            COMMInterface.Method = "POST"
            ' The length is the UTF-8 byte count of the body, matching the StreamWriter below,
            ' whose default encoding is UTF-8; a mismatch would break the request.
            COMMInterface.ContentLength = Text.Encoding.UTF8.GetByteCount(UpsTransaction.RequestBody.ToString)
            COMMInterface.ContentType = "application/x-www-form-urlencoded"

            If SharedProxy.ProxyEnabled Then
                If Not SharedProxy.ProxyDomain = "" Then
                    NetworkCreds = New NetworkCredential(SharedProxy.ProxyID, SharedProxy.ProxyPassword, SharedProxy.ProxyDomain)
                Else
                    NetworkCreds = New NetworkCredential(SharedProxy.ProxyID, SharedProxy.ProxyPassword)
                End If
                Dim proxyObject As WebProxy
                If SharedProxy.ProxyPort Then
                    proxyObject = New WebProxy(SharedProxy.ProxyAddress, SharedProxy.ProxyPort)
                Else
                    proxyObject = New WebProxy(SharedProxy.ProxyAddress)
                End If
                proxyObject.Credentials = NetworkCreds
                COMMInterface.Proxy = proxyObject
            End If

            WriteQuery = New StreamWriter(COMMInterface.GetRequestStream())
            ' Disposing the writer closes the request stream, which has to happen before
            ' GetResponse sends the request.
            Using WriteQuery
                WriteQuery.Write(UpsTransaction.RequestBody.ToString())
            End Using

            Using ReadResponse As New StreamReader(COMMInterface.GetResponse().GetResponseStream())
                UpsTransaction.XMLResponse.LoadXml(ReadResponse.ReadToEnd())
            End Using
        Catch ex As Exception
            UpsTransaction.IsError = True
            UpsTransaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH UPS"
            UpsTransaction.XMLResponse = New XmlDocument
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as PostUpsRequest; only the error message differs.
    ''' </summary>
    Friend Sub PostDhlRequest(ByVal DhlTransaction As ServiceTransaction, ByVal ConnectURL As String)
        If DhlTransaction.IsError Then
            Exit Sub
        End If

        Dim NetworkCreds As NetworkCredential
        Dim COMMInterface As WebRequest
        Dim WriteQuery As StreamWriter
        Try
            COMMInterface = WebRequest.Create(ConnectURL)
            COMMInterface.Timeout = TimeoutMilliseconds

            COMMInterface.Method = "POST"
            COMMInterface.ContentLength = Text.Encoding.UTF8.GetByteCount(DhlTransaction.RequestBody.ToString)
            COMMInterface.ContentType = "application/x-www-form-urlencoded"

            If SharedProxy.ProxyEnabled Then
                If Not SharedProxy.ProxyDomain = "" Then
                    NetworkCreds = New NetworkCredential(SharedProxy.ProxyID, SharedProxy.ProxyPassword, SharedProxy.ProxyDomain)
                Else
                    NetworkCreds = New NetworkCredential(SharedProxy.ProxyID, SharedProxy.ProxyPassword)
                End If
                Dim proxyObject As WebProxy
                If SharedProxy.ProxyPort Then
                    proxyObject = New WebProxy(SharedProxy.ProxyAddress, SharedProxy.ProxyPort)
                Else
                    proxyObject = New WebProxy(SharedProxy.ProxyAddress)
                End If
                proxyObject.Credentials = NetworkCreds
                COMMInterface.Proxy = proxyObject
            End If

            WriteQuery = New StreamWriter(COMMInterface.GetRequestStream())
            Using WriteQuery
                WriteQuery.Write(DhlTransaction.RequestBody.ToString())
            End Using

            Using ReadResponse As New StreamReader(COMMInterface.GetResponse().GetResponseStream())
                DhlTransaction.XMLResponse.LoadXml(ReadResponse.ReadToEnd())
            End Using
        Catch ex As Exception
            DhlTransaction.IsError = True
            DhlTransaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH DHL"
            DhlTransaction.XMLResponse = New XmlDocument
        End Try
    End Sub

    Friend Function GetAssemblyVersion() As String
        Dim fvi As FileVersionInfo
        fvi = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' Product major and minor parts of the assembly file's version resource, joined by a dot;
        ' build and revision are dropped.
        Return fvi.ProductMajorPart.ToString & "." & fvi.ProductMinorPart.ToString
    End Function

    Friend Function UnescapeXml(ByVal Value As String) As String
        If IsNothing(Value) Then Return ""
        Value = Value.Replace("&lt;", "<")
        Value = Value.Replace("&gt;", ">")
        Value = Value.Replace("&apos;", "'")
        Value = Value.Replace("&quot;", Chr(34))
        ' Ampersand is decoded last so "&amp;lt;" becomes the literal "&lt;" rather than "<".
        Value = Value.Replace("&amp;", "&")
        Return Value
    End Function

    ''' <summary>
    ''' Scrubs Illegal XML values
    ''' </summary>
    ''' <param name="Value"></param>
    Friend Sub StripXmlCharacters(ByRef Value As String)
        If Not IsNothing(Value) Then
            ' Ampersands become spaces and angle brackets vanish: "A&B<C>" gives "A BC". Quotes
            ' and apostrophes are kept.
            Value = Value.Replace("&", " ")
            Value = Value.Replace("<", "")
            Value = Value.Replace(">", "")
        End If
    End Sub

    ''' <summary>
    ''' Scrubs the string of illegal values. Scrubs the '&amp;' and the chars for '&lt;' and '&gt;'.
    ''' </summary>
    ''' <param name="Value"></param>
    Friend Sub StripXmlDelimiters(ByRef Value As String)
        ' Same replacements as StripXmlCharacters.
        If Not IsNothing(Value) Then
            Value = Value.Replace("&", " ") 'Replace Ampersand(&) with a blank
            Value = Value.Replace("<", "")
            Value = Value.Replace(">", "")
        End If
    End Sub

    Friend Sub EscapeXml(ByRef Value As String)
        If Not IsNothing(Value) Then
            ' Ampersands are escaped first so entities added by later lines are not escaped again:
            ' "a<b" becomes "a&lt;b", not "a&amp;lt;b".
            Value = Value.Replace("&", "&amp;")
            Value = Value.Replace("<", "&lt;")
            Value = Value.Replace(">", "&gt;")
            Value = Value.Replace("'", "&apos;")
            Value = Value.Replace(Chr(34), "&quot;")
        End If
    End Sub

End Module
