''' <summary>
''' Requests posted to the tracking stand-in, which each test reaches through DHL_SERVER_URL.
''' </summary>
Public Class TrackingTests
    Implements IClassFixture(Of StubServerFixture), IDisposable

    ''' <summary>
    ''' Each test gets a new instance, so the URL is set for every test, and Dispose clears it; the
    ''' tests that point it elsewhere rely on that.
    ''' </summary>
    Public Sub New(ByVal server As StubServerFixture)
        Environment.SetEnvironmentVariable("DHL_SERVER_URL", server.Url)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("DHL_SERVER_URL", Nothing)
    End Sub

    <Fact>
    Public Sub TrackRequest_MapsTheHeldShipmentAndFaultsTheUnknownOne()
        ' The first number is held in the live data and the second is not, so the response should
        ' contain one mapped Shipment and one faulted Shipment.
        Dim response As TrackingResponse = BehindLicence().TrackRequest(New String() {"777 123 4560", "zz404"})

        Assert.True(response.TransactionSuccessful)
        ' Shows that the numbers are cleaned ("777 123 4560" becomes 7771234560, "zz404" becomes
        ' ZZ404) and kept in request order in the XML that is sent.
        Assert.Contains("<TrackingNbr>7771234560</TrackingNbr></Shipment><Shipment><TrackingNbr>ZZ404</TrackingNbr>", response.RequestXMLDoc)
        ' The shipper reference comes only from the held shipment's data, so finding it here shows
        ' the raw reply is kept in ResponseXMLDoc.
        Assert.Contains("PO-4411", response.ResponseXMLDoc)
        Assert.Equal(2, response.Shipments.Length)

        Dim held As Shipment = response.Shipments(0)
        Assert.True(held.ShipmentProcessedSuccessfully)
        ' A single array comparison, so a mismatch prints every expected mapped field of the held
        ' shipment at once.
        Assert.Equal({"7771234560", "7771234561", "DELIVERED", "P", "PACKAGE", "E", "EXPRESS", "SEA", "LHR", "PO-4411", "SAT", "SATURDAY DELIVERY", "PRINTED BOOKS"},
                     {held.TrackingNumber, held.ReturnTrackingNumber, held.ResultDescription, held.ShipmentTypeCode, held.ShipmentTypeDescription, held.ServiceCode, held.ServiceDescription,
                      held.StationOrigin, held.StationDestination, held.ShipperReferenceField, held.SpecialServiceCode, held.SpecialServiceDescription, held.ContentsDescription})
        Assert.True(held.IsAtHomeShipment AndAlso held.IsInternationalShipment)
        Assert.Equal(2, held.TotalPackagesInShipment)
        ' Numeric elements are converted: the package count becomes 2 and the weight becomes 4.5.
        Assert.Equal(4.5, held.Weight)
        With held.ShipFromInformation
            Assert.Equal({"NORTHWIND BOOKS", "SEATTLE", "WA", "98101", "US"}, {.CompanyOrName, .City, .State, .PostalCode, .Country})
        End With
        With held.ConsigneeInformation
            Assert.Equal({"CONTOSO LTD", "LONDON", "LND", "TW6 1EW", "GB", "JANE MILLER"}, {.CompanyOrName, .City, .State, .PostalCode, .Country, .AttentionTo})
        End With
        With held.PickupInformation
            Assert.Equal({"2026-12-01", "09:15", "FD", "FRONT DESK", "2026-12-04"}, {.PickupDate, .Time, .Code, .Description, .EstimatedDeliveryDate})
        End With
        With held.DeliveryInformation
            Assert.Equal({"2026-12-03", "14:20", "J MILLER", "RC", "RECEPTION"}, {.DeliveryDate, .Time, .Signatory, .LocationCode, .LocationDescription})
        End With
        With held.AtHomeInformation
            Assert.Equal({"2026-12-01", "08:40", "2026-12-02", "17:05"}, {.ShipmentAcknowledgedDate, .ShipmentAcknowledgedTime, .TenderedByUSPSDate, .TenderedByUSPSTime})
        End With

        ' Activities keep the order they have in the reply; the first one is the final delivery.
        Assert.Equal(2, held.ActivityDetails.Length)
        With held.ActivityDetails(0)
            ' The sequence number and the activity ID are parsed into numbers.
            Assert.Equal({2, 10}, {.SequenceNumber, .ActivityID})
            Assert.True(.FinalDelivery)
            Assert.False(.ActivityGeneratedByUSPS)
            Assert.Equal({"DL", "DELIVERED", "LEFT AT RECEPTION", "2026-12-03", "14:20", "LONDON HEATHROW", "LHR", "LONDON", "LND", "GB", "LHR"},
                         {.DispositionCode, .ActivityDescription, .Comment, .ActivityDate, .ActivityTime, .ActivityLocation, .ActivityStationCode, .ActivityCity, .ActivityState, .ActivityCountry, .EntryStation})
        End With
        Assert.True(held.ActivityDetails(1).ActivityGeneratedByUSPS)
        Assert.Equal("PICKED UP", held.ActivityDetails(1).ActivityDescription)

        Dim unknown As Shipment = response.Shipments(1)
        Assert.False(unknown.ShipmentProcessedSuccessfully)
        Assert.Equal("ZZ404", unknown.TrackingNumber)
        Assert.Equal("NO SHIPMENT FOUND FOR TRACKING NUMBER ZZ404", unknown.ShipmentErrorMessage)
        Assert.Equal(4001, unknown.ShipmentErrorCode)
        Assert.Equal("TRACK", unknown.ShipmentErrorSource)
    End Sub

    <Fact>
    Public Sub TestRequests_ReachTheTestAddress()
        Dim service As DHLTrackingService = BehindLicence()

        ' Predefined and test requests go to the test path; 1231230011 is found there, while the
        ' live request for it below fails.
        Dim predefined As TrackingResponse = service.PreDefinedTestRequest1()
        Assert.True(predefined.TransactionSuccessful)
        Assert.True(predefined.Shipments.Single().ShipmentProcessedSuccessfully)
        Assert.Equal("BOSTON", predefined.Shipments.Single().ActivityDetails.Single().ActivityCity)

        Dim tested As Shipment = service.TestTrackRequest(New String() {"5675670011"}).Shipments.Single()
        Assert.True(tested.ShipmentProcessedSuccessfully)
        Assert.Equal("07:45", tested.AtHomeInformation.TenderedByUSPSTime)

        Assert.False(service.TrackRequest("1231230011").Shipments.Single().ShipmentProcessedSuccessfully)
    End Sub

    <Theory>
    <InlineData("PreDefinedTestRequest1", "1231230011")>
    <InlineData("PreDefinedTestRequest2", "2342340011")>
    <InlineData("PreDefinedTestRequest3", "5675670011")>
    <InlineData("PreDefinedTestRequest4", "7897890011")>
    <InlineData("PreDefinedTestRequest5", "8198190011")>
    Public Sub PreDefinedTestRequests_SendTheirFixedNumbers(ByVal method As String, ByVal number As String)
        ' CallByName invokes each parameterless method by name; each method must send exactly its
        ' one fixed number.
        Dim response As TrackingResponse = CallByName(BehindLicence(), method, CallType.Method)
        Assert.Equal(number, response.Shipments.Single().TrackingNumber)
        Assert.True(response.Shipments.Single().ShipmentProcessedSuccessfully)
    End Sub

    <Fact>
    Public Sub TrackRequest_WithWrongPassword_GivesTheServersFaultForEveryNumber()
        Dim response As TrackingResponse = BehindLicence("wrong").TrackRequest(New String() {"7771234560", "7779990001"})

        Assert.False(response.TransactionSuccessful)
        ' The fault's description "Invalid user ID or password" arrives upper-cased.
        Assert.Equal("INVALID USER ID OR PASSWORD", response.TransactionErrorMessage)
        Assert.Equal(1001, response.TransactionErrorCode)
        Assert.Equal(New String() {"7771234560", "7779990001"}, response.Shipments.Select(Function(s) s.TrackingNumber))
        Assert.All(response.Shipments, Sub(s) Assert.False(s.ShipmentProcessedSuccessfully))
        Assert.Contains("<Fault>", response.ResponseXMLDoc)
    End Sub

    <Fact>
    Public Sub TrackRequest_WithAnAccentedNumber_PostsTheWholeRequest()
        Dim response As TrackingResponse = BehindLicence().TrackRequest("Überweg-12")

        Assert.True(response.TransactionSuccessful)
        Assert.Equal("NO SHIPMENT FOUND FOR TRACKING NUMBER ÜBERWEG-12", response.Shipments.Single().ShipmentErrorMessage)
    End Sub

    <Fact>
    Public Sub TrackRequest_SendsOnlyTheFirst25Numbers()
        ' Thirty numbers, N1 to N30; only N1 to N25 are posted and mapped, and N26 to N30 get no
        ' Shipment at all.
        Dim numbers() As String = Enumerable.Range(1, 30).Select(Function(i) "N" & i).ToArray()

        Dim response As TrackingResponse = BehindLicence().TrackRequest(numbers)

        Assert.True(response.TransactionSuccessful)
        Assert.Equal(numbers.Take(25), response.Shipments.Select(Function(s) s.TrackingNumber))
        ' Splitting on the opening tag gives one piece more than the number of tags: 25 tags give
        ' 26 pieces.
        Assert.Equal(25, response.RequestXMLDoc.Split("<TrackingNbr>").Length - 1)
    End Sub

    <Fact>
    Public Sub TrackRequest_WithNoServerAtTheAddress_FailsToCommunicate()
        ' A port that was just freed has no listener, so the connection fails; Dispose clears this
        ' override.
        Environment.SetEnvironmentVariable("DHL_SERVER_URL", "http://127.0.0.1:" & FreePort())

        Dim response As TrackingResponse = BehindLicence().TrackRequest("7771234560")

        Assert.False(response.TransactionSuccessful)
        Assert.Equal("ERROR COMMUNICATING WITH DHL", response.TransactionErrorMessage)
        Assert.Equal("7771234560", response.Shipments.Single().TrackingNumber)
    End Sub

    <Fact>
    Public Sub TrackRequest_ToAServerThatNeverAnswers_EndsAfterTheConnectionTimeout()
        Dim service As DHLTrackingService = BehindLicence()
        ' Accepts the request but never answers, so only the connection timeout can end the call.
        Dim silent As Net.HttpListener = StartOneReplyServer(Nothing)
        Environment.SetEnvironmentVariable("DHL_SERVER_URL", silent.Prefixes.Single())
        service.ConnectionTimeout = 5
        Try
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Dim response As TrackingResponse = service.TrackRequest("7771234560")

            Assert.Equal("ERROR COMMUNICATING WITH DHL", response.TransactionErrorMessage)
            ' With a 5-second timeout, an elapsed time between 4.5 and 15 seconds shows the
            ' timeout is applied and is counted in seconds.
            Assert.InRange(clock.Elapsed.TotalSeconds, 4.5, 15)
        Finally
            ' Restores the timeout and stops the listener even when an assertion fails.
            service.ConnectionTimeout = 60
            silent.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TrackRequest_WithAReplyThatCannotBeMapped_FailsTheTransaction()
        ' The reply is well-formed XML, but "two" cannot be converted to a package count, so
        ' mapping it fails.
        Dim server As Net.HttpListener = StartOneReplyServer("<ECommerce><Track><Shipment><TrackingNbr>7771234560</TrackingNbr><Pieces>two</Pieces></Shipment></Track></ECommerce>")
        Environment.SetEnvironmentVariable("DHL_SERVER_URL", server.Prefixes.Single())
        Try
            Dim response As TrackingResponse = BehindLicence().TrackRequest("7771234560")

            Assert.False(response.TransactionSuccessful)
            Assert.Equal("ERROR EXTRACTING RESPONSE FROM DHL", response.TransactionErrorMessage)
            ' The number still gets a Shipment, marked as failed.
            Assert.False(response.Shipments.Single().ShipmentProcessedSuccessfully)
        Finally
            server.Close()
        End Try
    End Sub
End Class
