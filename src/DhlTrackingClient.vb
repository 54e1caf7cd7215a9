' Sends one batch tracking request to the remote tracking service and turns the XML reply into a
' TrackingResponse. TrackShipments is the entry point: it cleans and caps the tracking numbers,
' checks the login, proxy and unlock state, builds the request body on a ServiceTransaction and
' posts it. It then checks for a transaction-wide fault before parsing each Shipment node. The
' ServiceTransaction is the shared state: whichever step fails first sets its IsError flag and
' error message, and later steps test that flag and skip their work. When IsError ends up set, one
' failed Shipment per requested number replaces any partly parsed response.
Imports System.Text.RegularExpressions
Imports System.Xml
Friend Class DhlTrackingClient
    ''' <summary>
    ''' Cap on numbers per request; entries beyond it are dropped without being reported, so 30
    ''' inputs send only indices 0 to 24.
    ''' </summary>
    Private Const cintMaximumAllowedTrackingNumbers As Integer = 25

    ''' <summary>
    ''' Live endpoint, chosen when testonly is False; ServerURL can redirect it.
    ''' </summary>
    Private Const cstrDHLURL As String = "https://eCommerce.Airborne.com/APILanding.asp"
    ''' <summary>
    ''' Test endpoint, chosen when testonly is True; ServerURL can redirect it in the same way.
    ''' </summary>
    Private Const cstrDHLURLTest As String = "https://eCommerce.Airborne.com/APILandingTest.asp"
    ''' <summary>
    ''' When the environment variable DHL_SERVER_URL is set, for example to http://127.0.0.1:8089,
    ''' requests go to that server at the path of the fixed address.
    ''' </summary>
    Private Function ServerURL(ByVal strFixedURL As String) As String
        ' Read on every call, so changing the variable affects the next request without a restart.
        Dim strServer As String = Environment.GetEnvironmentVariable("DHL_SERVER_URL")
        If String.IsNullOrEmpty(strServer) Then Return strFixedURL
        ' Trailing slashes are trimmed from the variable and the fixed address's path, such as
        ' /APILanding.asp, is appended; the fixed address's scheme and host are discarded.
        Return strServer.TrimEnd("/"c) & New Uri(strFixedURL).AbsolutePath
    End Function
    ''' <summary>
    ''' Captures the text between CDATA[ and the last ]] in a value; processvalue upper-cases first,
    ''' so the literal CDATA only has to match in capitals.
    ''' </summary>
    Private Const cstrRegExFindMessage As String = "(?<=(?:CDATA\[)).*(?=(?:\]\]))"

    ''' <summary>
    ''' Normalises one entry in place through ByRef: Nothing becomes empty, letters are upper-cased
    ''' and every space is removed, so ' 1z 99 ' becomes '1Z99'. The string then goes through
    ''' StripXmlDelimiters, and the function returns False only when nothing is left.
    ''' </summary>
    Private Function TrackingNumberIsValid(ByRef strTracking As String) As Boolean
        If IsNothing(strTracking) Then strTracking = ""
        strTracking = strTracking.ToUpper().Replace(" ", "")
        ServiceUtilities.StripXmlDelimiters(strTracking)
        Return strTracking <> ""
    End Function

    ''' <summary>
    ''' Replaces the array reference with a new array: the first 25 entries when the input is
    ''' longer, otherwise a clone. Either way, later in-place edits by TrackingNumberIsValid touch
    ''' the copy, not the array the caller passed to TrackShipments.
    ''' </summary>
    Private Sub VerifyNumberOfTrackingRequests(ByRef aryTrackingNumbers() As String)
        Dim aryClean() As String
        If aryTrackingNumbers.Length > cintMaximumAllowedTrackingNumbers Then
            ReDim aryClean(cintMaximumAllowedTrackingNumbers - 1)
            For I = 0 To aryClean.Length - 1
                aryClean(I) = aryTrackingNumbers(I)
            Next
        Else
            aryClean = aryTrackingNumbers.Clone()
        End If
        aryTrackingNumbers = aryClean
    End Sub

    ''' <summary>
    ''' Returns False for Nothing, for a zero-length array and when every entry is empty after
    ''' cleaning. One usable number is enough for True, and blank entries stay in the array and
    ''' reach the request as empty TrackingNbr elements.
    ''' </summary>
    Private Function VerifyTrackingNumbers(ByRef aryTrackingNumbers() As String) As Boolean
        Dim NumberOfEmptyValues As Integer = 0
        If IsNothing(aryTrackingNumbers) Then
            ' ReDim to -1 yields a zero-length array, so the error path later builds a response
            ' with no shipments instead of failing on Nothing.
            ReDim aryTrackingNumbers(-1)
            Return False
        End If

        VerifyNumberOfTrackingRequests(aryTrackingNumbers)

        For I = 0 To aryTrackingNumbers.Length - 1
            If Not TrackingNumberIsValid(aryTrackingNumbers(I)) Then NumberOfEmptyValues += 1
        Next

        ' With zero entries both sides are 0, so an empty array also fails here.
        If NumberOfEmptyValues = aryTrackingNumbers.Length Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes the XML into RequestBody in a fixed shape: the login inside Requestor, then one
    ''' Shipment/TrackingNbr per array entry, in array order.
    ''' </summary>
    Private Sub AssembleRequestXML(ByVal TransactionResults As ServiceTransaction, ByVal aryTrackingNumbers() As String, ByVal objDHLCredentials As DhlCredentials, testonly As Boolean)
        TransactionResults.RequestBody.Append("<?xml version='1.0'?>")
        TransactionResults.RequestBody.Append("<ECommerce action='Request' version='1.1'>")
        TransactionResults.RequestBody.Append("<Requestor>")
        TransactionResults.RequestBody.Append("<ID>" & objDHLCredentials.DHLUserID & "</ID>")
        TransactionResults.RequestBody.Append("<Password>" & objDHLCredentials.DHLPassword & "</Password>")
        TransactionResults.RequestBody.Append("</Requestor>")
        TransactionResults.RequestBody.Append("<Track action='Get' version='1.0'>")

        For I = 0 To aryTrackingNumbers.Length - 1
            TransactionResults.RequestBody.Append("<Shipment>")
            TransactionResults.RequestBody.Append("<TrackingNbr>" & aryTrackingNumbers(I) & "</TrackingNbr>")
            TransactionResults.RequestBody.Append("</Shipment>")
        Next

        TransactionResults.RequestBody.Append("</Track>")
        TransactionResults.RequestBody.Append("</ECommerce>")
    End Sub

    ''' <summary>
    ''' Builds a fresh response for a failed transaction and discards anything
    ''' AssembleTrackingResponseObject produced. The error code goes through Val, so a non-numeric
    ''' code gives 0 and '12A' gives 12.
    ''' </summary>
    Private Sub AssembleErrorTrackingResponseObject(ByVal TransactionResults As ServiceTransaction, ByRef TrackingResponse As TrackingResponse, ByVal aryTrackingNumbers() As String)
        TrackingResponse = New TrackingResponse()
        TrackingResponse._errorMessage = TransactionResults.TransactionErrorMessage
        TrackingResponse._errorCode = Val(TransactionResults.TransactionErrorCode)
        ' With no numbers, the shipments array is left as the new TrackingResponse initialised it.
        If aryTrackingNumbers.Length = 0 Then Exit Sub
        ' One failed Shipment per requested number, in request order, each carrying only the
        ' cleaned tracking number, so callers can match results to their inputs.
        ReDim TrackingResponse._shipments(0 To aryTrackingNumbers.Length - 1)
        For I = 0 To aryTrackingNumbers.Length - 1
            TrackingResponse._shipments(I) = New Shipment()
            TrackingResponse._shipments(I)._trackingNumber = aryTrackingNumbers(I)
            TrackingResponse._shipments(I)._processedSuccessfully = False
        Next
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: the numbers, then the courier login, then the proxy settings,
    ''' then the unlock. The first one that fails supplies the error message.
    ''' </summary>
    Friend Function TrackShipments(ByVal aryTrackingNumbers() As String, ByVal objDHLCredentials As DhlCredentials, ByVal DLLCredentials As LicenseGuard, testonly As Boolean) As TrackingResponse
        ' The Do...Loop runs at most once; Exit Do serves as a jump to the shared result-building
        ' code after it, so each failed check skips every later step.
        Dim TransactionResults As New ServiceTransaction()
        Dim TrackingResponse As TrackingResponse
        ' Runs before any check and outside the loop, so it happens even for requests that fail
        ' validation.
        DLLCredentials.CheckLicenseExpiry()

        Do
            ' aryTrackingNumbers is replaced here with the capped, cleaned copy, which both the
            ' request and the error response use from now on.
            If Not VerifyTrackingNumbers(aryTrackingNumbers) Then
                TransactionResults.IsError = True
                TransactionResults.TransactionErrorMessage = "INVALID TRACKING NUMBER(S) DETECTED"
                Exit Do
            End If

            ' VB copies a property passed ByRef back after the call, so a message written by
            ' ValidateCredentials lands on the transaction; the proxy check below relies on the
            ' same copy-back.
            If Not objDHLCredentials.ValidateCredentials(TransactionResults.TransactionErrorMessage) Then
                TransactionResults.IsError = True
                Exit Do
            End If

            If Not SharedProxy.ValidateProxy(TransactionResults.TransactionErrorMessage) Then
                TransactionResults.IsError = True
                Exit Do
            End If

            If Not DLLCredentials.IsDLLUnlocked Then
                TransactionResults.IsError = True
                TransactionResults.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
                Exit Do
            End If

            ' testonly only chooses between the two endpoints below.
            AssembleRequestXML(TransactionResults, aryTrackingNumbers, objDHLCredentials, testonly)
            If testonly Then
                ServiceUtilities.PostDhlRequest(TransactionResults, ServerURL(cstrDHLURLTest))
            Else
                ServiceUtilities.PostDhlRequest(TransactionResults, ServerURL(cstrDHLURL))
            End If
            ' Checks for a transaction-wide fault before parsing; if it sets IsError,
            ' AssembleTrackingResponseObject returns at once and the error branch below builds the
            ' result.
            CheckForDHLProcessingError(TransactionResults)
            ' TrackingResponse is passed ByRef so the parser's new object reaches this function; a
            ' parse exception sets IsError instead of propagating.
            AssembleTrackingResponseObject(TransactionResults, TrackingResponse)
            Exit Do
        Loop

        ' Whichever step above set IsError, every failure ends in the same error response built
        ' from the transaction's message and code.
        If TransactionResults.IsError Then
            AssembleErrorTrackingResponseObject(TransactionResults, TrackingResponse, aryTrackingNumbers)
        Else
            TrackingResponse._transactionSuccessful = True
        End If

        ' The request text and raw response are attached in both branches, so a failed result
        ' still shows what was sent and received.
        TrackingResponse._requestXml = TransactionResults.RequestBody.ToString()
        TrackingResponse._responseXml = TransactionResults.XMLResponse.OuterXml
        Return TrackingResponse
    End Function

    ''' <summary>
    ''' Walks each Track/Shipment node in response order and fills one Shipment per node, so the
    ''' result count follows the reply, not the request. Each optional field is read only when its
    ''' element or attribute exists; otherwise the default stays. All text goes through
    ''' processvalue, so Seattle comes back as SEATTLE. SelectSingleNode takes the first match, so
    ''' with several SpecialService entries only the first code and description are kept.
    ''' </summary>
    Private Sub AssembleTrackingResponseObject(ByVal TransactionResults As ServiceTransaction, ByRef TrackingResponse As TrackingResponse)
        Dim xnRecord As XmlNode
        Dim xnNodeList As XmlNodeList
        Dim xnSubRecord As XmlNode
        Dim xnSubNodeList As XmlNodeList
        Dim I As Integer
        Dim J As Integer
        Dim xaAttribute As XmlAttribute

        ' Nothing is built when a fault or an earlier failure is already flagged, because the
        ' caller replaces the response in that case anyway.
        If TransactionResults.IsError Then Exit Sub

        TrackingResponse = New TrackingResponse()

        Try
            xnNodeList = TransactionResults.XMLResponse.SelectNodes("//Track/Shipment")
            ' With no Shipment nodes the array is not resized and the response carries no
            ' shipments, yet the transaction still counts as successful.
            If xnNodeList.Count <> 0 Then ReDim TrackingResponse._shipments(0 To xnNodeList.Count - 1)

            For I = 0 To xnNodeList.Count - 1
                xnRecord = xnNodeList(I)
                TrackingResponse._shipments(I) = New Shipment()

                ' A Fault child marks only this shipment as failed; the rest of the batch is still
                ' parsed.
                If xnRecord.SelectNodes("./Fault").Count <> 0 Then
                    TrackingResponse._shipments(I)._processedSuccessfully = False

                    If xnRecord.SelectNodes("./Fault/Description").Count = 0 Then
                        TrackingResponse._shipments(I)._shipmentErrorMessage = "ERROR DESCRIPTION NOT FOUND"
                    Else
                        TrackingResponse._shipments(I)._shipmentErrorMessage = processvalue(xnRecord.SelectSingleNode("./Fault/Description").InnerText)
                    End If

                    ' CInt, CBool and CDec in this method throw on text they cannot convert, such
                    ' as a Code of ABC or a flag of Y. The Catch below then fails the whole
                    ' transaction, not only this shipment.
                    If xnRecord.SelectNodes("./Fault/Code").Count <> 0 Then TrackingResponse._shipments(I)._shipmentErrorCode = CInt(processvalue(xnRecord.SelectSingleNode("./Fault/Code").InnerText))
                    If xnRecord.SelectNodes("./TrackingNbr").Count <> 0 Then TrackingResponse._shipments(I)._trackingNumber = processvalue(xnRecord.SelectSingleNode("./TrackingNbr").InnerText)
                    If xnRecord.SelectNodes("./Fault/Source").Count <> 0 Then TrackingResponse._shipments(I)._shipmentErrorSource = processvalue(xnRecord.SelectSingleNode("./Fault/Source").InnerText)

                Else 'valid tracking number
                    TrackingResponse._shipments(I)._processedSuccessfully = True

                    ' at_home and international are attributes on the Shipment element, unlike the
                    ' child elements read below.
                    xaAttribute = xnRecord.Attributes("at_home")
                    If Not IsNothing(xaAttribute) Then TrackingResponse._shipments(I)._isAtHome = CBool(processvalue(xaAttribute.InnerText))

                    xaAttribute = xnRecord.Attributes("international")
                    If Not IsNothing(xaAttribute) Then TrackingResponse._shipments(I)._isInternational = CBool(processvalue(xaAttribute.InnerText))

                    If xnRecord.SelectNodes("./ReturnTrackingNbr").Count <> 0 Then TrackingResponse._shipments(I)._returnTrackingNumber = processvalue(xnRecord.SelectSingleNode("./ReturnTrackingNbr").InnerText)
                    If xnRecord.SelectNodes("./TrackingNbr").Count <> 0 Then TrackingResponse._shipments(I)._trackingNumber = processvalue(xnRecord.SelectSingleNode("./TrackingNbr").InnerText)
                    If xnRecord.SelectNodes("./Result/Code").Count <> 0 Then TrackingResponse._shipments(I)._resultCode = CInt(processvalue(xnRecord.SelectSingleNode("./Result/Code").InnerText))
                    If xnRecord.SelectNodes("./Result/Desc").Count <> 0 Then TrackingResponse._shipments(I)._resultDescription = processvalue(xnRecord.SelectSingleNode("./Result/Desc").InnerText)
                    If xnRecord.SelectNodes("./ShipmentType/Code").Count <> 0 Then TrackingResponse._shipments(I)._shipmentTypeCode = processvalue(xnRecord.SelectSingleNode("./ShipmentType/Code").InnerText)
                    If xnRecord.SelectNodes("./ShipmentType/Desc").Count <> 0 Then TrackingResponse._shipments(I)._shipmentTypeDescription = processvalue(xnRecord.SelectSingleNode("./ShipmentType/Desc").InnerText)
                    If xnRecord.SelectNodes("./Service/Code").Count <> 0 Then TrackingResponse._shipments(I)._serviceCode = processvalue(xnRecord.SelectSingleNode("./Service/Code").InnerText)
                    If xnRecord.SelectNodes("./Service/Desc").Count <> 0 Then TrackingResponse._shipments(I)._serviceDescription = processvalue(xnRecord.SelectSingleNode("./Service/Desc").InnerText)
                    If xnRecord.SelectNodes("./Origin/Station").Count <> 0 Then TrackingResponse._shipments(I)._stationOrigin = processvalue(xnRecord.SelectSingleNode("./Origin/Station").InnerText)
                    If xnRecord.SelectNodes("./Destination/Station").Count <> 0 Then TrackingResponse._shipments(I)._stationDestination = processvalue(xnRecord.SelectSingleNode("./Destination/Station").InnerText)
                    If xnRecord.SelectNodes("./Pieces").Count <> 0 Then TrackingResponse._shipments(I)._totalPackages = CInt(processvalue(xnRecord.SelectSingleNode("./Pieces").InnerText))
                    If xnRecord.SelectNodes("./Weight").Count <> 0 Then TrackingResponse._shipments(I)._weight = CDec(processvalue(xnRecord.SelectSingleNode("./Weight").InnerText))
                    If xnRecord.SelectNodes("./ShipperReference").Count <> 0 Then TrackingResponse._shipments(I)._shipperReference = processvalue(xnRecord.SelectSingleNode("./ShipperReference").InnerText)
                    ' AttnTo sits directly under Shipment, not under Receiver, yet it is stored on
                    ' the consignee.
                    If xnRecord.SelectNodes("./AttnTo").Count <> 0 Then TrackingResponse._shipments(I)._consignee._attentionTo = processvalue(xnRecord.SelectSingleNode("./AttnTo").InnerText)
                    If xnRecord.SelectNodes("./SpecialServices/SpecialService/Code").Count <> 0 Then TrackingResponse._shipments(I)._specialServiceCode = processvalue(xnRecord.SelectSingleNode("./SpecialServices/SpecialService/Code").InnerText)
                    If xnRecord.SelectNodes("./SpecialServices/SpecialService/Desc").Count <> 0 Then TrackingResponse._shipments(I)._specialServiceDescription = processvalue(xnRecord.SelectSingleNode("./SpecialServices/SpecialService/Desc").InnerText)
                    If xnRecord.SelectNodes("./ContentsDesc").Count <> 0 Then TrackingResponse._shipments(I)._contentsDescription = processvalue(xnRecord.SelectSingleNode("./ContentsDesc").InnerText)
                    If xnRecord.SelectNodes("./Sender/CompanyName").Count <> 0 Then TrackingResponse._shipments(I)._shipFrom._companyOrName = processvalue(xnRecord.SelectSingleNode("./Sender/CompanyName").InnerText)
                    If xnRecord.SelectNodes("./Sender/City").Count <> 0 Then TrackingResponse._shipments(I)._shipFrom._city = processvalue(xnRecord.SelectSingleNode("./Sender/City").InnerText)
                    If xnRecord.SelectNodes("./Sender/State").Count <> 0 Then TrackingResponse._shipments(I)._shipFrom._state = processvalue(xnRecord.SelectSingleNode("./Sender/State").InnerText)
                    If xnRecord.SelectNodes("./Sender/PostalCode").Count <> 0 Then TrackingResponse._shipments(I)._shipFrom._postalCode = processvalue(xnRecord.SelectSingleNode("./Sender/PostalCode").InnerText)
                    If xnRecord.SelectNodes("./Sender/Country").Count <> 0 Then TrackingResponse._shipments(I)._shipFrom._country = processvalue(xnRecord.SelectSingleNode("./Sender/Country").InnerText)
                    If xnRecord.SelectNodes("./Receiver/CompanyName").Count <> 0 Then TrackingResponse._shipments(I)._consignee._companyOrName = processvalue(xnRecord.SelectSingleNode("./Receiver/CompanyName").InnerText)
                    If xnRecord.SelectNodes("./Receiver/City").Count <> 0 Then TrackingResponse._shipments(I)._consignee._city = processvalue(xnRecord.SelectSingleNode("./Receiver/City").InnerText)
                    If xnRecord.SelectNodes("./Receiver/State").Count <> 0 Then TrackingResponse._shipments(I)._consignee._state = processvalue(xnRecord.SelectSingleNode("./Receiver/State").InnerText)
                    If xnRecord.SelectNodes("./Receiver/PostalCode").Count <> 0 Then TrackingResponse._shipments(I)._consignee._postalCode = processvalue(xnRecord.SelectSingleNode("./Receiver/PostalCode").InnerText)
                    If xnRecord.SelectNodes("./Receiver/Country").Count <> 0 Then TrackingResponse._shipments(I)._consignee._country = processvalue(xnRecord.SelectSingleNode("./Receiver/Country").InnerText)
                    If xnRecord.SelectNodes("./Pickup/Date").Count <> 0 Then TrackingResponse._shipments(I)._pickup._pickupDate = processvalue(xnRecord.SelectSingleNode("./Pickup/Date").InnerText)
                    If xnRecord.SelectNodes("./Pickup/Time").Count <> 0 Then TrackingResponse._shipments(I)._pickup._pickupTime = processvalue(xnRecord.SelectSingleNode("./Pickup/Time").InnerText)
                    If xnRecord.SelectNodes("./Pickup/Location/Code").Count <> 0 Then TrackingResponse._shipments(I)._pickup._pickupCode = processvalue(xnRecord.SelectSingleNode("./Pickup/Location/Code").InnerText)
                    If xnRecord.SelectNodes("./Pickup/Location/Desc").Count <> 0 Then TrackingResponse._shipments(I)._pickup._pickupDescription = processvalue(xnRecord.SelectSingleNode("./Pickup/Location/Desc").InnerText)
                    If xnRecord.SelectNodes("./Pickup/EstDeliveryDate").Count <> 0 Then TrackingResponse._shipments(I)._pickup._estimatedDeliveryDate = processvalue(xnRecord.SelectSingleNode("./Pickup/EstDeliveryDate").InnerText)
                    If xnRecord.SelectNodes("./Delivery/Date").Count <> 0 Then TrackingResponse._shipments(I)._delivery._deliveryDate = processvalue(xnRecord.SelectSingleNode("./Delivery/Date").InnerText)
                    If xnRecord.SelectNodes("./Delivery/Time").Count <> 0 Then TrackingResponse._shipments(I)._delivery._deliveryTime = processvalue(xnRecord.SelectSingleNode("./Delivery/Time").InnerText)
                    If xnRecord.SelectNodes("./Delivery/Signatory").Count <> 0 Then TrackingResponse._shipments(I)._delivery._signatory = processvalue(xnRecord.SelectSingleNode("./Delivery/Signatory").InnerText)
                    If xnRecord.SelectNodes("./Delivery/Location/Desc").Count <> 0 Then TrackingResponse._shipments(I)._delivery._locationDescription = processvalue(xnRecord.SelectSingleNode("./Delivery/Location/Desc").InnerText)
                    If xnRecord.SelectNodes("./Delivery/Location/Code").Count <> 0 Then TrackingResponse._shipments(I)._delivery._locationCode = processvalue(xnRecord.SelectSingleNode("./Delivery/Location/Code").InnerText)
                    If xnRecord.SelectNodes("./ShipmentAcknowledged/Date").Count <> 0 Then TrackingResponse._shipments(I)._atHome._shipmentAcknowledgedDate = processvalue(xnRecord.SelectSingleNode("./ShipmentAcknowledged/Date").InnerText)
                    If xnRecord.SelectNodes("./ShipmentAcknowledged/Time").Count <> 0 Then TrackingResponse._shipments(I)._atHome._shipmentAcknowledgedTime = processvalue(xnRecord.SelectSingleNode("./ShipmentAcknowledged/Time").InnerText)
                    If xnRecord.SelectNodes("./TenderedUSPS/Date").Count <> 0 Then TrackingResponse._shipments(I)._atHome._tenderedByUspsDate = processvalue(xnRecord.SelectSingleNode("./TenderedUSPS/Date").InnerText)
                    If xnRecord.SelectNodes("./TenderedUSPS/Time").Count <> 0 Then TrackingResponse._shipments(I)._atHome._tenderedByUspsTime = processvalue(xnRecord.SelectSingleNode("./TenderedUSPS/Time").InnerText)

                    ' Each Status under TrackingHistory becomes one ActivityDetail in document
                    ' order; sequence_nbr is stored but is not used to reorder them.
                    xnSubNodeList = xnRecord.SelectNodes("./TrackingHistory/Status")
                    ' Without Status nodes, the activity array keeps whatever the new Shipment
                    ' gave it.
                    If xnSubNodeList.Count <> 0 Then ReDim TrackingResponse._shipments(I)._activityDetails(0 To xnSubNodeList.Count - 1)

                    For J = 0 To xnSubNodeList.Count - 1
                        xnSubRecord = xnSubNodeList(J)
                        TrackingResponse._shipments(I)._activityDetails(J) = New ActivityDetail()

                        xaAttribute = xnSubRecord.Attributes("sequence_nbr")
                        If Not IsNothing(xaAttribute) Then TrackingResponse._shipments(I)._activityDetails(J)._sequenceNumber = CInt(processvalue(xaAttribute.InnerText))

                        xaAttribute = xnSubRecord.Attributes("final_delivery")
                        If Not IsNothing(xaAttribute) Then TrackingResponse._shipments(I)._activityDetails(J)._finalDelivery = CBool(processvalue(xaAttribute.InnerText))

                        xaAttribute = xnSubRecord.Attributes("usps")
                        If Not IsNothing(xaAttribute) Then TrackingResponse._shipments(I)._activityDetails(J)._activityGeneratedByUsps = CBool(processvalue(xaAttribute.InnerText))

                        If xnSubRecord.SelectNodes("./Disposition").Count <> 0 Then TrackingResponse._shipments(I)._activityDetails(J)._dispositionCode = processvalue(xnSubRecord.SelectSingleNode("./Disposition").InnerText)
                        If xnSubRecord.SelectNodes("./StatusDesc").Count <> 0 Then
                            'careful - xnSubRecord is actually the 'status' node, which contains a 'status desc' node
                            TrackingResponse._shipments(I)._activityDetails(J)._activityDescription = processvalue(xnSubRecord.SelectSingleNode("./StatusDesc").InnerText)
                            xaAttribute = xnSubRecord.SelectSingleNode("./StatusDesc").Attributes("id")
                            If Not IsNothing(xaAttribute) Then TrackingResponse._shipments(I)._activityDetails(J)._activityId = CInt(processvalue(xaAttribute.InnerText))
                        End If
                        If xnSubRecord.SelectNodes("./Comment").Count <> 0 Then TrackingResponse._shipments(I)._activityDetails(J)._comment = processvalue(xnSubRecord.SelectSingleNode("./Comment").InnerText)
                        If xnSubRecord.SelectNodes("./Date").Count <> 0 Then TrackingResponse._shipments(I)._activityDetails(J)._activityDate = processvalue(xnSubRecord.SelectSingleNode("./Date").InnerText)
                        If xnSubRecord.SelectNodes("./Time").Count <> 0 Then TrackingResponse._shipments(I)._activityDetails(J)._activityTime = processvalue(xnSubRecord.SelectSingleNode("./Time").InnerText)
                        If xnSubRecord.SelectNodes("./StatusLocation").Count <> 0 Then TrackingResponse._shipments(I)._activityDetails(J)._activityLocation = processvalue(xnSubRecord.SelectSingleNode("./StatusLocation").InnerText)

                        ' Location is tested before its abf_station_id attribute is read, because
                        ' SelectSingleNode returns Nothing when the element is absent.
                        If xnSubRecord.SelectNodes("./Location").Count <> 0 Then
                            xaAttribute = xnSubRecord.SelectSingleNode("./Location").Attributes("abf_station_id")
                            If Not IsNothing(xaAttribute) Then TrackingResponse._shipments(I)._activityDetails(J)._activityStationCode = processvalue(xaAttribute.InnerText)
                        End If

                        If xnSubRecord.SelectNodes("./Location/City").Count <> 0 Then TrackingResponse._shipments(I)._activityDetails(J)._activityCity = processvalue(xnSubRecord.SelectSingleNode("./Location/City").InnerText)
                        If xnSubRecord.SelectNodes("./Location/State").Count <> 0 Then TrackingResponse._shipments(I)._activityDetails(J)._activityState = processvalue(xnSubRecord.SelectSingleNode("./Location/State").InnerText)
                        If xnSubRecord.SelectNodes("./Location/Country").Count <> 0 Then TrackingResponse._shipments(I)._activityDetails(J)._activityCountry = processvalue(xnSubRecord.SelectSingleNode("./Location/Country").InnerText)
                        If xnSubRecord.SelectNodes("./EntryStation").Count <> 0 Then TrackingResponse._shipments(I)._activityDetails(J)._entryStation = processvalue(xnSubRecord.SelectSingleNode("./EntryStation").InnerText)
                    Next
                End If
            Next I
        Catch ex As Exception
            ' Any XPath or conversion exception lands here. The partly filled TrackingResponse is
            ' left as it is, and TrackShipments then replaces it with the error response.
            TransactionResults.IsError = True
            TransactionResults.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM DHL"
        End Try
    End Sub

    ''' <summary>
    ''' Looks only for a Fault directly under Track, which rejects the whole request; per-shipment
    ''' faults sit under Shipment and are left to the parser. Does nothing if IsError is already
    ''' set.
    ''' </summary>
    Private Sub CheckForDHLProcessingError(ByVal TransactionResults As ServiceTransaction)
        If TransactionResults.IsError Then Exit Sub
        If TransactionResults.XMLResponse.SelectNodes("//Track/Fault").Count <> 0 Then
            TransactionResults.IsError = True
            ' A Fault without a Description still fails the transaction, with a fixed message.
            If TransactionResults.XMLResponse.SelectNodes("//Track/Fault/Description").Count = 0 Then
                TransactionResults.TransactionErrorMessage = "ERROR DESCRIPTION NOT FOUND"
            Else
                TransactionResults.TransactionErrorMessage = processvalue(TransactionResults.XMLResponse.SelectSingleNode("//Track/Fault/Description").InnerText)
            End If

            ' The code is kept as text here; AssembleErrorTrackingResponseObject later converts it
            ' with Val.
            If TransactionResults.XMLResponse.SelectNodes("//Track/Fault/Code").Count <> 0 Then TransactionResults.TransactionErrorCode = processvalue(TransactionResults.XMLResponse.SelectSingleNode("//Track/Fault/Code").InnerText)
        End If
    End Sub

    ''' <summary>
    ''' Normalises every value read from the reply: Nothing gives an empty string; anything else is
    ''' trimmed and upper-cased, and if CDATA[...]] appears, only the inner text is kept. So
    ''' &lt;![cdata[ ok ]]&gt; becomes ' OK ', because the inner spaces are not trimmed again.
    ''' </summary>
    Private Function processvalue(value As String) As String
        Dim retVal As String
        If IsNothing(value) Then Return ""

        value = value.Trim().ToUpper()

        If Regex.IsMatch(value, cstrRegExFindMessage) Then
            Dim mtc As Match = Regex.Match(value, cstrRegExFindMessage, RegexOptions.IgnoreCase)
            retVal = mtc.ToString()
        Else
            retVal = value
        End If

        Return retVal

    End Function
End Class
