''' <summary>
''' The ProxySettings Class defines public properties and sets parameters for the class.
''' </summary>
Friend Class ProxySettings
    ''' <summary>
    ''' Setters trim text and ignore Nothing, so the stored strings are never Nothing.
    ''' </summary>
    Private m_bProxyEnabled As Boolean = False
    Private m_strProxyID As String = ""
    Private m_strProxyPassword As String = ""
    Private m_strProxyDomain As String = ""
    Private m_strProxyAddress As String = ""
    Private m_iProxyPort As Integer = 0

    ''' <summary>
    ''' Optional Property which specifies the outgoing Proxy Port to use to connect to the shipping and tracking servers.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>ProxySettings.ProxyPort</returns>
    ''' <remarks>Optional Property</remarks>
    Friend Property ProxyPort() As Integer
        Get
            Return m_iProxyPort
        End Get
        Set(ByVal Value As Integer)
            If Not IsNothing(Value) Then
                ' A negative port is ignored and the old value kept. Zero means the proxy address
                ' is used without a port.
                If Value >= 0 Then m_iProxyPort = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Optional Property which specifies the outgoing Proxy Address to use to connect to the shipping and tracking servers.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>ProxySettings.ProxyAddress</returns>
    ''' <remarks>Optional Property</remarks>
    Friend Property ProxyAddress() As String
        Get
            Return m_strProxyAddress
        End Get
        Set(ByVal Value As String)
            ' Stored trimmed, so " host " is kept as "host".
            If Not IsNothing(Value) Then m_strProxyAddress = Value.Trim
        End Set
    End Property
    ''' <summary>
    ''' Optional Property which specifies the outgoing Proxy Domain to use to connect to the shipping and tracking servers.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>ProxySettings.ProxyDomain</returns>
    ''' <remarks>Optional Property</remarks>
    Friend Property ProxyDomain() As String
        Get
            Return m_strProxyDomain
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then m_strProxyDomain = Value.Trim
        End Set
    End Property
    ''' <summary>
    ''' Optional Property which specifies the outgoing Proxy Password to use to connect to the shipping and tracking servers.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>ProxySettings.ProxyPassword</returns>
    ''' <remarks>Optional Property</remarks>
    Friend Property ProxyPassword() As String
        Get
            Return m_strProxyPassword
        End Get
        Set(ByVal Value As String)
            ' Passwords are trimmed as well, so leading or trailing spaces in a password are lost.
            If Not IsNothing(Value) Then m_strProxyPassword = Value.Trim
        End Set
    End Property
    ''' <summary>
    ''' Optional Property which specifies the outgoing Proxy ID to use to connect to the shipping and tracking servers.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>ProxySettings.ProxyID</returns>
    ''' <remarks>Optional Property</remarks>
    Friend Property ProxyID() As String
        Get
            Return m_strProxyID
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then m_strProxyID = Value.Trim
        End Set
    End Property
    ''' <summary>
    ''' Optional Property which specifies whether to use a proxy or not when connecting to the shipping and tracking servers.
    ''' </summary>
    ''' <value>Bool</value>
    ''' <returns>ProxySettings.ProxyEnabled</returns>
    ''' <remarks>Optional Property</remarks>
    Friend Property ProxyEnabled() As Boolean
        Get
            Return m_bProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then m_bProxyEnabled = Value
        End Set
    End Property
    ''' <summary>
    ''' Validate if proxy user information has been entered if Proxy has been specified to be enabled by the user
    ''' </summary>
    ''' <param name="strErrMessage">reference to the string which contains the error if there's one</param>
    ''' <returns>true/false</returns>
    Friend Function ValidateProxy(ByRef strErrMessage As String) As Boolean
        'check proxy user config if proxy is enabled
        If Not m_bProxyEnabled Then Return True

        ' When the proxy is disabled, the function has already returned True and left
        ' strErrMessage unchanged. The checks run in this order and report only the first missing
        ' value. The domain is optional.
        If m_strProxyID = "" Then
            strErrMessage = "Proxy ID is required when proxy is enabled"
            Return False

        ElseIf m_strProxyPassword = "" Then
            strErrMessage = "Proxy Password is required when proxy is enabled"
            Return False

        ElseIf m_strProxyAddress = "" Then
            strErrMessage = "Proxy Address is required"
            Return False

        Else
            Return True

        End If
    End Function
End Class
