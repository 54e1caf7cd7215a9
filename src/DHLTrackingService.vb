Imports System.Security.Cryptography
Imports Microsoft.Win32

''' The DHLTrackingService Class
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class DHLTrackingService


    ''' <summary>
    ''' Credentials and license state belong to each instance. The proxy and timeout settings
    ''' live in ServiceUtilities and are shared by all instances.
    ''' </summary>
    Private m_DefaultCredentials As New DhlCredentials
    ''' <summary>
    ''' The component starts locked until UnlockComponent succeeds.
    ''' </summary>
    Private m_Hasher As New LicenseGuard(HASH_ADDITION, REGISTRY_KEY)
    Private m_Processor As New DhlTrackingClient
    ''' <summary>
    ''' Read once, when the instance is created.
    ''' </summary>
    Private m_strVersion As String = GetAssemblyVersion()

    Private Const REGISTRY_KEY As String = "SOFTWARE\DHLTrackingTool\Settings"
    Private Const HASH_ADDITION As String = "<LICENSE_SALT_BASE64>"

    ' Version Number
    Public ReadOnly Property Version() As String
        Get
            Return m_strVersion
        End Get
    End Property


    ''' Specify the password used to connect to the DHL.com site. 
    Public Property DHLPassword() As String
        Get
            Return m_DefaultCredentials.DHLPassword
        End Get
        Set(ByVal Value As String)
            m_DefaultCredentials.DHLPassword = Value
        End Set
    End Property
    ''' Specify the User ID used to connect to the DHL.com site. 
    Public Property DHLUserID() As String
        Get
            Return m_DefaultCredentials.DHLUserID
        End Get
        Set(ByVal Value As String)
            m_DefaultCredentials.DHLUserID = Value
        End Set
    End Property
    ''' Specify the port used in the proxy to get to the DHL.com site. 
    Public Property ProxyPort() As Integer
        Get
            ' The proxy properties read and write the shared settings, so a change here
            ' affects every instance.
            Return SharedProxy.ProxyPort
        End Get
        Set(ByVal Value As Integer)
            SharedProxy.ProxyPort = Value
        End Set
    End Property
    ''' Specify the password used in the proxy to get to the DHL.com site. 
    Public Property ProxyPassword() As String
        Get
            Return SharedProxy.ProxyPassword
        End Get
        Set(ByVal Value As String)
            SharedProxy.ProxyPassword = Value
        End Set
    End Property
    ''' Specify the Proxy User ID.
    Public Property ProxyID() As String
        Get
            Return SharedProxy.ProxyID
        End Get
        Set(ByVal Value As String)
            SharedProxy.ProxyID = Value
        End Set
    End Property
    ''' Specify whether to use a proxy to for the connection to DHL.com
    Public Property ProxyEnabled() As Boolean
        Get
            Return SharedProxy.ProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            SharedProxy.ProxyEnabled = Value
        End Set
    End Property
    ''' Specify The Proxy Domain. Sometimes a Proxy address is a sub address of a domain
    ''' such as NETWORK/mychosenName. In this case Network is the Proxy Domain and the 
    ''' Mychosen name is the ProxyAddress.
    Public Property ProxyDomain() As String
        Get
            Return SharedProxy.ProxyDomain
        End Get
        Set(ByVal Value As String)
            SharedProxy.ProxyDomain = Value
        End Set
    End Property
    ''' Specify the Proxy Address.
    Public Property ProxyAddress() As String
        Get
            Return SharedProxy.ProxyAddress
        End Get
        Set(ByVal Value As String)
            SharedProxy.ProxyAddress = Value
        End Set
    End Property
    ' Timeout time for the Web Transaction in seconds
    Public Property ConnectionTimeout() As Integer
        Get
            ' Stored in milliseconds, so 60000 reads back as 60.
            Return CInt(TimeoutMilliseconds / 1000)
        End Get
        Set(ByVal Value As Integer)
            If Not IsNothing(Value) Then
                ' Values outside 5 to 100 seconds are ignored without error, and the old
                ' timeout stays.
                If Value >= 5 AndAlso Value <= 100 Then
                    TimeoutMilliseconds = Value * 1000
                End If
            End If
        End Set
    End Property

    'IsUnlocked Public Property
    ' Specify as a Boolean value, whether the DLL has been unlocked . 
    Public ReadOnly Property IsUnlocked() As Boolean
        Get
            ' Reflects the last UnlockComponent call and any later trial expiry check.
            Return m_Hasher.IsDLLUnlocked
        End Get
    End Property
    'UnLock Component - Takes in a Key to unlock the Component
    'Returns True/False depending on whether the Component was Unlocked
    ' Submits the key you received in order to unlock the DLL.
    Public Function UnlockComponent(ByVal Key As String) As Boolean

        ' Each call resets the state first, so a bad key locks a component that was already
        ' unlocked.
        Return m_Hasher.ValidateUnlockKey((Key))
    End Function

    'TrackRequest Method - Sends the Tracking Request and Returns the Tracking Response
    ' Start a Tracking Request. 
    Public Function TrackRequest(ByVal TrackingNumbers() As String) As TrackingResponse
        ' The last argument, False, marks a live request; the test methods pass True.
        Return m_Processor.TrackShipments(TrackingNumbers, m_DefaultCredentials, m_Hasher, False)
    End Function
    'Overloaded Track Request Method
    ' Perform a Tracking Request for a single Tracking number
    Public Function TrackRequest(ByVal TrackingNumber As String) As TrackingResponse
        ' The single number is wrapped in a one-element array for the shared tracking call.
        Dim sTrackingNumberArray(0) As String
        sTrackingNumberArray(0) = TrackingNumber
        Return m_Processor.TrackShipments(sTrackingNumberArray, m_DefaultCredentials, m_Hasher, False)
    End Function

    ' Test TrackRequest Method - Sends the Tracking Number as a test request. Retrieve the test results.
    Public Function TestTrackRequest(ByVal TrackingNumber As String) As TrackingResponse
        Dim sTrackingNumberArray(0) As String
        sTrackingNumberArray(0) = TrackingNumber
        Return m_Processor.TrackShipments(sTrackingNumberArray, m_DefaultCredentials, m_Hasher, True)
    End Function

    'Overloaded Test request
    ' Test TrackRequest Method - Sends the Tracking Numbers as a test request. Retrieve the test results.
    Public Function TestTrackRequest(ByVal TrackingNumbers() As String) As TrackingResponse
        Return m_Processor.TrackShipments(TrackingNumbers, m_DefaultCredentials, m_Hasher, True)
    End Function


    ' Test TrackRequest Predefined Functions.
    Public Function PreDefinedTestRequest1() As TrackingResponse
        Dim sTrackingNumberArray(0) As String
        ' A fixed number, sent with the test flag set.
        sTrackingNumberArray(0) = "1231230011"
        Return m_Processor.TrackShipments(sTrackingNumberArray, m_DefaultCredentials, m_Hasher, True)
    End Function

    Public Function PreDefinedTestRequest2() As TrackingResponse
        Dim sTrackingNumberArray(0) As String
        sTrackingNumberArray(0) = "2342340011"
        Return m_Processor.TrackShipments(sTrackingNumberArray, m_DefaultCredentials, m_Hasher, True)
    End Function

    Public Function PreDefinedTestRequest3() As TrackingResponse
        Dim sTrackingNumberArray(0) As String
        sTrackingNumberArray(0) = "5675670011"
        Return m_Processor.TrackShipments(sTrackingNumberArray, m_DefaultCredentials, m_Hasher, True)
    End Function

    Public Function PreDefinedTestRequest4() As TrackingResponse
        Dim sTrackingNumberArray(0) As String
        sTrackingNumberArray(0) = "7897890011"
        Return m_Processor.TrackShipments(sTrackingNumberArray, m_DefaultCredentials, m_Hasher, True)
    End Function

    Public Function PreDefinedTestRequest5() As TrackingResponse
        Dim sTrackingNumberArray(0) As String
        sTrackingNumberArray(0) = "8198190011"
        Return m_Processor.TrackShipments(sTrackingNumberArray, m_DefaultCredentials, m_Hasher, True)
    End Function

End Class
