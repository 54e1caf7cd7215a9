Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual generates a class interface that exposes every public member to COM clients for both
''' early and late binding; each class in this file carries the same attribute.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class ActivityDetail
    ''' <summary>
    ''' Taken from the Status node's sequence_nbr attribute; it stays 0 when the attribute is
    ''' absent, so a real 0 cannot be told apart from a missing value.
    ''' </summary>
    Friend _sequenceNumber As Integer = 0
    ''' <summary>
    ''' Set, like the flag below, from an attribute (final_delivery, usps) through CBool after
    ''' upper-casing, so true becomes TRUE and converts; an absent attribute leaves False.
    ''' </summary>
    Friend _finalDelivery As Boolean = False
    Friend _activityGeneratedByUsps As Boolean = False
    Friend _dispositionCode As String = ""
    ''' <summary>
    ''' Read from the id attribute on the StatusDesc child, not from the Status node itself, and
    ''' only looked for when StatusDesc exists.
    ''' </summary>
    Friend _activityId As Integer = 0
    Friend _activityDescription As String = ""
    Friend _comment As String = ""
    Friend _activityDate As String = ""
    Friend _activityTime As String = ""
    ''' <summary>
    ''' Comes from the abf_station_id attribute of the Location child, while the city, state and
    ''' country fields below come from Location's child elements.
    ''' </summary>
    Friend _activityStationCode As String = ""
    Friend _activityCity As String = ""
    Friend _activityState As String = ""
    Friend _activityCountry As String = ""
    Friend _entryStation As String = ""
    ''' <summary>
    ''' Filled from a separate StatusLocation element, independently of the Location fields above,
    ''' so both, one or neither may be set.
    ''' </summary>
    Friend _activityLocation As String = ""

    ''' <summary>
    ''' A public parameterless constructor lets COM clients create the class, although the parser is
    ''' what populates it.
    ''' </summary>
    Public Sub New()
    End Sub

    Public ReadOnly Property EntryStation() As String
        Get
            Return Me._entryStation
        End Get
    End Property

    Public ReadOnly Property ActivityLocation() As String
        Get
            Return Me._activityLocation
        End Get
    End Property

    Public ReadOnly Property ActivityCountry() As String
        Get
            Return Me._activityCountry
        End Get
    End Property

    Public ReadOnly Property ActivityState() As String
        Get
            Return Me._activityState
        End Get
    End Property

    Public ReadOnly Property ActivityCity() As String
        Get
            Return Me._activityCity
        End Get
    End Property

    Public ReadOnly Property ActivityStationCode() As String
        Get
            Return Me._activityStationCode
        End Get
    End Property

    Public ReadOnly Property ActivityTime() As String
        Get
            Return Me._activityTime
        End Get
    End Property

    Public ReadOnly Property ActivityDate() As String
        Get
            Return Me._activityDate
        End Get
    End Property

    Public ReadOnly Property Comment() As String
        Get
            Return Me._comment
        End Get
    End Property

    Public ReadOnly Property ActivityDescription() As String
        Get
            Return Me._activityDescription
        End Get
    End Property

    Public ReadOnly Property ActivityID() As Integer
        Get
            Return Me._activityId
        End Get
    End Property

    Public ReadOnly Property DispositionCode() As String
        Get
            Return Me._dispositionCode
        End Get
    End Property

    Public ReadOnly Property ActivityGeneratedByUSPS() As Boolean
        Get
            Return Me._activityGeneratedByUsps
        End Get
    End Property

    Public ReadOnly Property FinalDelivery() As Boolean
        Get
            Return Me._finalDelivery
        End Get
    End Property

    Public ReadOnly Property SequenceNumber() As Integer
        Get
            Return Me._sequenceNumber
        End Get
    End Property

End Class

''' <summary>
''' Pickup facts for one shipment: date and time, location code and description from
''' Pickup/Location, and the estimated delivery date, which the parser also reads from under Pickup.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _PickupData
    Friend _pickupTime As String = ""
    Friend _pickupDate As String = ""
    Friend _pickupCode As String = ""
    Friend _pickupDescription As String = ""
    Friend _estimatedDeliveryDate As String = ""

    Public Sub New()
    End Sub

    Public ReadOnly Property EstimatedDeliveryDate() As String
        Get
            Return Me._estimatedDeliveryDate
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return Me._pickupDescription
        End Get
    End Property

    Public ReadOnly Property Code() As String
        Get
            Return Me._pickupCode
        End Get
    End Property

    Public ReadOnly Property Time() As String
        Get
            Return Me._pickupTime
        End Get
    End Property

    Public ReadOnly Property PickupDate() As String
        Get
            Return Me._pickupDate
        End Get
    End Property

End Class

''' <summary>
''' Delivery facts from the shipment's Delivery element, including the location code and description
''' taken from Delivery/Location.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _DeliveryData
    Friend _signatory As String = ""
    Friend _deliveryTime As String = ""
    Friend _locationDescription As String = ""
    Friend _locationCode As String = ""
    Friend _deliveryDate As String = ""

    Public Sub New()
    End Sub

    Public ReadOnly Property DeliveryDate() As String
        Get
            Return Me._deliveryDate
        End Get
    End Property

    Public ReadOnly Property Time() As String
        Get
            Return Me._deliveryTime
        End Get
    End Property

    Public ReadOnly Property LocationDescription() As String
        Get
            Return Me._locationDescription
        End Get
    End Property

    Public ReadOnly Property LocationCode() As String
        Get
            Return Me._locationCode
        End Get
    End Property

    Public ReadOnly Property Signatory() As String
        Get
            Return Me._signatory
        End Get
    End Property
End Class

''' <summary>
''' Receiver address: it inherits the five address fields and adds the attention line, which the
''' parser reads from the shipment's AttnTo element rather than from inside Receiver.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _ConsigneeData
    Inherits _AddressBase
    Friend _attentionTo As String = ""

    Public Sub New()
    End Sub

    Public ReadOnly Property AttentionTo() As String
        Get
            Return Me._attentionTo
        End Get
    End Property
End Class

''' <summary>
''' Acknowledgement and hand-over timestamps read from ShipmentAcknowledged and TenderedUSPS; the
''' parser fills these for every shipment without a Fault, whatever the at_home attribute says.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _AtHomeData
    Friend _shipmentAcknowledgedTime As String = ""
    Friend _shipmentAcknowledgedDate As String = ""
    Friend _tenderedByUspsDate As String = ""
    Friend _tenderedByUspsTime As String = ""

    Public Sub New()
    End Sub

    Public ReadOnly Property TenderedByUSPSTime() As String
        Get
            Return Me._tenderedByUspsTime
        End Get
    End Property

    Public ReadOnly Property TenderedByUSPSDate() As String
        Get
            Return Me._tenderedByUspsDate
        End Get
    End Property

    Public ReadOnly Property ShipmentAcknowledgedTime() As String
        Get
            Return Me._shipmentAcknowledgedTime
        End Get
    End Property

    Public ReadOnly Property ShipmentAcknowledgedDate() As String
        Get
            Return Me._shipmentAcknowledgedDate
        End Get
    End Property
End Class

''' <summary>
''' The parser writes these five fields from both the Sender and the Receiver elements;
''' CompanyOrName holds the CompanyName element's text.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _AddressBase
    Friend _companyOrName As String = ""
    Friend _city As String = ""
    Friend _state As String = ""
    Friend _postalCode As String = ""
    Friend _country As String = ""

    Public Sub New()
    End Sub

    Public ReadOnly Property Country() As String
        Get
            Return Me._country
        End Get
    End Property

    Public ReadOnly Property PostalCode() As String
        Get
            Return Me._postalCode
        End Get
    End Property

    Public ReadOnly Property State() As String
        Get
            Return Me._state
        End Get
    End Property

    Public ReadOnly Property City() As String
        Get
            Return Me._city
        End Get
    End Property

    Public ReadOnly Property CompanyOrName() As String
        Get
            Return Me._companyOrName
        End Get
    End Property
End Class
