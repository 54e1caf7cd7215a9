''' <summary>
''' The Shipment Class encapsulates information for a shipment.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class Shipment
    ''' <summary>
    ''' The fields are Friend so code in this assembly can fill them; COM clients see only the
    ''' read-only properties. AutoDual gives COM a class interface whose layout follows member
    ''' order, so adding or reordering public members changes it for compiled clients.
    ''' </summary>
    Friend _isInternational As Boolean = False
    Friend _isAtHome As Boolean = False
    Friend _trackingNumber As String = ""
    Friend _resultCode As Integer = 0
    Friend _resultDescription As String = ""
    Friend _shipmentTypeCode As String = ""
    Friend _shipmentTypeDescription As String = ""
    Friend _serviceCode As String = ""
    Friend _serviceDescription As String = ""
    Friend _stationOrigin As String = ""
    Friend _stationDestination As String = ""
    ''' <summary>
    ''' A shipment counts as one package unless something else is set.
    ''' </summary>
    Friend _totalPackages As Integer = 1
    ''' <summary>
    ''' Held as Decimal but handed out as Double by the Weight property.
    ''' </summary>
    Friend _weight As Decimal = 0.0
    Friend _shipperReference As String = ""
    Friend _specialServiceCode As String = ""
    Friend _specialServiceDescription As String = ""
    Friend _contentsDescription As String = ""
    ''' <summary>
    ''' The sub-objects start as new empty instances, so their properties can be read even when no
    ''' data was set for them.
    ''' </summary>
    Friend _shipFrom As New _AddressBase
    Friend _consignee As New _ConsigneeData
    Friend _pickup As New _PickupData
    Friend _delivery As New _DeliveryData
    Friend _atHome As New _AtHomeData
    Friend _returnTrackingNumber As String = ""
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so a client can loop over it without a null
    ''' check.
    ''' </summary>
    Friend _activityDetails() As ActivityDetail = New ActivityDetail() {}
    ''' <summary>
    ''' False until set. The error fields below stay empty or zero unless something sets them.
    ''' </summary>
    Friend _processedSuccessfully As Boolean = False
    Friend _shipmentErrorMessage As String = ""
    Friend _shipmentErrorCode As Integer = 0
    Friend _shipmentErrorSource As String = ""

    ''' <summary>
    ''' Returns the Shipment Error Source from the web tier when a shipment cannot be processed.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.ShipmentErrorSource</returns>
    Public ReadOnly Property ShipmentErrorSource() As String
        Get
            Return _shipmentErrorSource
        End Get
    End Property
    ''' <summary>
    ''' Returns the Shipment Error Code from the web tier when a shipment cannot be processed.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Shipment.ShipmentErrorCode</returns>
    Public ReadOnly Property ShipmentErrorCode() As Integer
        Get
            ' 0 when no error code was set.
            Return _shipmentErrorCode
        End Get
    End Property
    ''' <summary>
    ''' Returns the Shipment Error Message from the web tier when a shipment cannot be processed.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.ShipmentErrorMessage</returns>
    Public ReadOnly Property ShipmentErrorMessage() As String
        Get
            Return _shipmentErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' Returns True/False based on whether the shipment was processed successfully by the web tier.
    ''' </summary>
    ''' <value>Bool</value>
    ''' <returns>Shipment.ShipmentProcessedSuccessfully</returns>
    Public ReadOnly Property ShipmentProcessedSuccessfully() As Boolean
        Get
            Return _processedSuccessfully
        End Get
    End Property

    ''' <summary>
    ''' Returns an array of Activity Detail Objects
    ''' </summary>
    ''' <value>Array of ActivityDetail Objects</value>
    ''' <returns>Shipment.ActivityDetails</returns>
    Public ReadOnly Property ActivityDetails() As ActivityDetail()
        Get
            ' Returns the same array instance, so changes a caller makes to its elements show up
            ' in this shipment.
            Return _activityDetails
        End Get
    End Property
    ''' <summary>
    ''' Get the Tracking Number for a Return Shipment.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.ReturnTrackingNumber</returns>
    Public ReadOnly Property ReturnTrackingNumber() As String
        Get
            Return _returnTrackingNumber
        End Get
    End Property

    ''' <summary>
    ''' Information for @Door and @Work shipments.
    ''' </summary>
    ''' <value>Objects of _AtHomeData Class.</value>
    ''' <returns>Shipment.AtHomeInformation</returns>
    Public ReadOnly Property AtHomeInformation() As _AtHomeData
        Get
            ' The same instance is returned on every call, so changes made through it stay on this
            ' shipment.
            Return _atHome
        End Get
    End Property
    ''' <summary>
    ''' Information for an existing Delivery.
    ''' </summary>
    ''' <value>Objects of _DeliveryData Class.</value>
    ''' <returns>Shipment.DeliveryInformation</returns>
    Public ReadOnly Property DeliveryInformation() As _DeliveryData
        Get
            Return _delivery
        End Get
    End Property
    ''' <summary>
    ''' Information about an existing Pickup
    ''' </summary>
    ''' <value>Objects of _PickupData Class</value>
    ''' <returns>Shipment.PickupInformation</returns>
    Public ReadOnly Property PickupInformation() As _PickupData
        Get
            Return _pickup
        End Get
    End Property
    ''' <summary>
    ''' Information about the Consignee of a shipment.
    ''' </summary>
    ''' <value>Objects of _ConsigneeData Class</value>
    ''' <returns>Shipment.ConsigneeInformation</returns>
    Public ReadOnly Property ConsigneeInformation() As _ConsigneeData
        Get
            Return _consignee
        End Get
    End Property
    ''' <summary>
    ''' Information about the Ship From of a shipment.
    ''' </summary>
    ''' <value>Objects of _AddressBase Class</value>
    ''' <returns>Shipment.ShipFromInformation</returns>
    Public ReadOnly Property ShipFromInformation() As _AddressBase
        Get
            Return _shipFrom
        End Get
    End Property
    ''' <summary>
    ''' Get the Shipment Contents Description.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.ContentsDescription</returns>
    Public ReadOnly Property ContentsDescription() As String
        Get
            Return _contentsDescription
        End Get
    End Property
    ''' <summary>
    ''' Get a description of the Special Service.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.SpecialServiceDescription</returns>
    Public ReadOnly Property SpecialServiceDescription() As String
        Get
            Return _specialServiceDescription
        End Get
    End Property
    ''' <summary>
    ''' Get a code representing the Special Service.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.SpecialServiceCode</returns>
    Public ReadOnly Property SpecialServiceCode() As String
        Get
            Return _specialServiceCode
        End Get
    End Property
    ''' <summary>
    ''' Return the information in the Shipper Field for the shipment.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.ShipperReferenceField</returns>
    Public ReadOnly Property ShipperReferenceField() As String
        Get
            Return _shipperReference
        End Get
    End Property
    ''' <summary>
    ''' Get the Weight of the Shipment.
    ''' </summary>
    ''' <value>Double</value>
    ''' <returns>Shipment.Weight</returns>
    Public ReadOnly Property Weight() As Double
        Get
            ' The Decimal field widens to Double, which cannot hold every Decimal value exactly;
            ' 0.1, for example, becomes the nearest binary fraction.
            Return _weight
        End Get
    End Property
    ''' <summary>
    ''' Get the Total Number of Packages in the Shipment.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Shipment.TotalPackagesInShipment</returns>
    Public ReadOnly Property TotalPackagesInShipment() As Integer
        Get
            ' Reads 1 unless it was set otherwise.
            Return _totalPackages
        End Get
    End Property
    ''' <summary>
    ''' Get the Station Destination.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.StationDestination</returns>
    Public ReadOnly Property StationDestination() As String
        Get
            Return _stationDestination
        End Get
    End Property
    ''' <summary>
    ''' Get the Station Origin.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.StationOrigin</returns>
    Public ReadOnly Property StationOrigin() As String
        Get
            Return _stationOrigin
        End Get
    End Property
    ''' <summary>
    ''' Get the Service Description.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.ServiceDescription</returns>
    Public ReadOnly Property ServiceDescription() As String
        Get
            Return _serviceDescription
        End Get
    End Property
    ''' <summary>
    ''' Get the Service Code.
    ''' </summary>
    ''' <value>String, The Service Code</value>
    ''' <returns>Shipment.ServiceCode</returns>
    Public ReadOnly Property ServiceCode() As String
        Get
            Return _serviceCode
        End Get
    End Property
    ''' <summary>
    ''' Get the Shipment Type Description.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.ShipmentTypeDescription</returns>
    Public ReadOnly Property ShipmentTypeDescription() As String
        Get
            Return _shipmentTypeDescription
        End Get
    End Property
    ''' <summary>
    ''' Get the Shipment Type Code
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.ShipmentTypeCode</returns>
    Public ReadOnly Property ShipmentTypeCode() As String
        Get
            Return _shipmentTypeCode
        End Get
    End Property
    ''' <summary>
    ''' Get the Shipment Result Description.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.ResultDescription</returns>
    Public ReadOnly Property ResultDescription() As String
        Get
            Return _resultDescription
        End Get
    End Property
    ''' <summary>
    ''' Get the Shipment Result Code.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Shipment.ResultCode</returns>
    Public ReadOnly Property ResultCode() As Integer
        Get
            ' Reads 0 until set.
            Return _resultCode
        End Get
    End Property

    ''' <summary>
    ''' Get the Shipment Tracking Number.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>Shipment.TrackingNumber</returns>
    Public ReadOnly Property TrackingNumber() As String
        Get
            Return _trackingNumber
        End Get
    End Property
    ''' <summary>
    ''' Returns True if the Shipment is an At Door or At Work Shipment.
    ''' </summary>
    ''' <value>Bool</value>
    ''' <returns>Shipment.IsAtHomeShipment</returns>
    Public ReadOnly Property IsAtHomeShipment() As Boolean
        Get
            Return _isAtHome
        End Get
    End Property
    ''' <summary>
    ''' Returns True if the Shipment is International.
    ''' </summary>
    ''' <value>Bool</value>
    ''' <returns>Shipment.IsInternationalShipment</returns>
    Public ReadOnly Property IsInternationalShipment() As Boolean
        Get
            ' False unless set.
            Return _isInternational
        End Get
    End Property

End Class 'End of Shipment Class
