' The proxy settings, the timeout and DHL_SERVER_URL are shared by the whole process, so no two
' tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the service does before anything is posted: the licence refusal and the checks that come
''' before it, the timeout setting and the version.
''' </summary>
Public Class LockedServiceTests

    ''' <summary>
    ''' An empty key, a key with no underscore, and a key with an underscore that is still not
    ''' accepted must each return False and leave the service locked.
    ''' </summary>
    <Theory>
    <InlineData("")>
    <InlineData("NoUnderscoreKey")>
    <InlineData("SomeText_bm90IHRoZSBoYXNo")>
    Public Sub UnlockComponent_RefusesKeyThatIsNotValid(ByVal key As String)
        Dim service As New DHLTrackingService()
        Assert.False(service.UnlockComponent(key))
        Assert.False(service.IsUnlocked)
    End Sub

    ''' <summary>
    ''' A locked service still returns one failed Shipment per number, in request order, with each
    ''' number trimmed, cleared of inner spaces and upper-cased: " ab 12 c " becomes "AB12C".
    ''' </summary>
    <Fact>
    Public Sub TrackRequest_WhileLocked_FailsEveryCleanedNumberInOrder()
        Dim service As New DHLTrackingService()
        service.DHLUserID = "someone"
        service.DHLPassword = "secret"

        Dim response As TrackingResponse = service.TrackRequest(New String() {" ab 12 c ", "zz9"})

        Assert.False(response.TransactionSuccessful)
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", response.TransactionErrorMessage)
        Assert.Equal(New String() {"AB12C", "ZZ9"}, response.Shipments.Select(Function(s) s.TrackingNumber))
        Assert.All(response.Shipments, Sub(s) Assert.False(s.ShipmentProcessedSuccessfully))
        ' The request XML stays empty, which shows the licence refusal comes before any request is
        ' built.
        Assert.Equal("", response.RequestXMLDoc)
    End Sub

    ''' <summary>
    ''' Nothing, an empty array, and an array of blank entries; the last case shows that blank
    ''' entries are discarded before the service decides whether any usable number is left.
    ''' </summary>
    Public Shared ReadOnly Property UnusableNumbers As TheoryData(Of String())
        Get
            Return New TheoryData(Of String()) From {Nothing, New String() {}, New String() {" ", ""}}
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(UnusableNumbers))>
    Public Sub TrackRequest_WithNoUsableNumber_IsRefusedBeforeTheLogin(ByVal numbers() As String)
        ' No login is set: the numbers are checked first.
        Dim response As TrackingResponse = New DHLTrackingService().TrackRequest(numbers)

        Assert.False(response.TransactionSuccessful)
        Assert.Equal("INVALID TRACKING NUMBER(S) DETECTED", response.TransactionErrorMessage)
        ' Blank entries still get a failed Shipment each, so {" ", ""} yields 2 and Nothing yields
        ' 0.
        Assert.Equal(If(numbers Is Nothing, 0, numbers.Length), response.Shipments.Length)
    End Sub

    ''' <summary>
    ''' The service is never unlocked, so these messages show that the user ID and then the password
    ''' are checked before the licence; a password of one space counts as missing, just like an
    ''' empty user ID.
    ''' </summary>
    <Theory>
    <InlineData("", "secret", "INVALID DHL USER ID IN LICENSE OBJECT")>
    <InlineData("someone", " ", "INVALID DHL PASSWORD IN LICENSE OBJECT")>
    Public Sub TrackRequest_WithLoginMissing_IsRefusedBeforeTheLicence(ByVal userID As String, ByVal password As String, ByVal expected As String)
        Dim service As New DHLTrackingService()
        service.DHLUserID = userID
        service.DHLPassword = password

        Dim response As TrackingResponse = service.TestTrackRequest("1231230011")

        Assert.False(response.TransactionSuccessful)
        Assert.Equal(expected, response.TransactionErrorMessage)
        Assert.Equal("1231230011", response.Shipments.Single().TrackingNumber)
    End Sub

    ''' <summary>
    ''' Values outside 5 to 100 are ignored and the previous value is kept: after 100 is set,
    ''' neither 4 nor 101 changes it.
    ''' </summary>
    <Fact>
    Public Sub ConnectionTimeout_KeepsFiveToHundredSecondsOnly()
        Dim service As New DHLTrackingService()
        Try
            service.ConnectionTimeout = 5
            Assert.Equal(5, service.ConnectionTimeout)
            service.ConnectionTimeout = 100
            service.ConnectionTimeout = 4
            Assert.Equal(100, service.ConnectionTimeout)
            service.ConnectionTimeout = 101
            Assert.Equal(100, service.ConnectionTimeout)
        Finally
            ' Reset to 60, the same value the tracking tests put back, so a failed assertion
            ' cannot pass 5 or 100 on to a later test.
            service.ConnectionTimeout = 60
        End Try
    End Sub

    <Fact>
    Public Sub Version_IsMajorDotMinorOfTheBuiltAssembly()
        Dim built As Version = GetType(DHLTrackingService).Assembly.GetName().Version
        Assert.Equal(built.Major & "." & built.Minor, New DHLTrackingService().Version)
    End Sub
End Class
