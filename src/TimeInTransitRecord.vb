''' <summary>
''' Class which holds the ship from and consignee addresses and the shipment details for a time in transit request.
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class TimeInTransitRecord
    ' Stores the ship from address
    Private _shipFromInformation As _AddressBase = New _AddressBase
    ' Stores the consignee address
    Private _consigneeInformation As _ConsigneeData = New _ConsigneeData
    ' Scheduled pickup date
    Private _pickupDate As DateTime
    Private _documentsOnlyFlag As Boolean = False
    Private _packageWeight As Decimal = 0.00
    Private _packageWeightUnitOfMeasure As WeightUnitOfMeasures = WeightUnitOfMeasures.LBS
    Private _invoiceLineTotal As Decimal = 0.00
    Private _invoiceLineTotalCurrencyCode As CurrencyCodes = CurrencyCodes.USD
    ' Unset date value used to detect a pickup date that was never assigned
    Private Shared _unsetDate As DateTime
    '''<exclude/>
    Private maxListSize As Integer = 35
    Private _totalPackages As Integer = 1

    Public Sub New()

    End Sub

    ''' <exclude/>
    Friend Function ValidateShipment(ByRef error_message As String) As Boolean

        ' Normalization runs first, so every check below reads the values as NormalizeFields
        ' leaves them.
        _consigneeInformation.NormalizeFields()
        _shipFromInformation.NormalizeFields()
        ' US postal codes are reduced to their five digit zip code
        If _consigneeInformation.CountryCode = "US" Then
            ' A postal code that does not start with five digits is left as it is. "12345-6789" is
            ' cut to "12345".
            If TransitHelpers.IsValidZip5(_consigneeInformation.PostalCode) Then
                _consigneeInformation.PostalCode = TransitHelpers.GetValidZip5(_consigneeInformation.PostalCode)

            End If
        End If
        If _shipFromInformation.CountryCode = "US" Then
            If TransitHelpers.IsValidZip5(_shipFromInformation.PostalCode) Then
                _shipFromInformation.PostalCode = TransitHelpers.GetValidZip5(_shipFromInformation.PostalCode)

            End If
        End If
        'Sets the pickup date to the current date when it was never set

        If _unsetDate.ToShortDateString = _pickupDate.ToShortDateString Then
            ' _unsetDate is never assigned and holds the default DateTime. A pickup date on
            ' that default day is replaced with Now, including the current time of day.
            _pickupDate = Now
        End If

        ' The limit is inclusive, so 150 passes. KGS weights are converted first, so 68 kg (149.6
        ' lbs) passes and 68.2 kg (150.04 lbs) fails.
        If GetShipmentWeightInPounds() > 150 Then
            error_message = "MAXIMUM WEIGHT CONSTRAINT OF 150 LBS HAS BEEN EXCEEDED"
            ' The postal code and pickup date changes above stay on the record even when
            ' validation fails here or below.
            Return False
        End If
        If _shipFromInformation.CountryCode = "" Then
            error_message = "INVALID SHIP FROM COUNTRY CODE"
            Return False
        End If
        If _consigneeInformation.CountryCode = "" Then
            error_message = "INVALID CONSIGNEE COUNTRY CODE"
            Return False
        End If
        If _consigneeInformation.ResidentialAddressFlag = True Then
            ' residential flag only applies to US consignees
            If Not _consigneeInformation.CountryCode = "US" Then
                _consigneeInformation.ResidentialAddressFlag = False
            End If
        End If


        ' drop TOWN when destination is in the US
        If _consigneeInformation.CountryCode = "US" Then
            _consigneeInformation.Town = ""
        End If
        ' drop TOWN when origin is in the US
        If _shipFromInformation.CountryCode = "US" Then
            _shipFromInformation.Town = ""
        End If

        Return True
    End Function
    ''' <summary>
    ''' Gets or sets the maxcandidate list that specifies the maximum number of suggested candidates that should be returned by the server for any particular address.
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>None</returns>
    ''' <remarks>Defaults to 35.  The range of values is from 1 to 50.</remarks>
    Public Property MaximumCandidateListSize() As Integer
        Get
            Return maxListSize
        End Get
        Set(ByVal Value As Integer)
            If Not IsNothing(Value) Then
                ' Values outside 1 to 50 are ignored and the previous value is kept.
                If Value > 0 AndAlso Value <= 50 Then
                    maxListSize = Value

                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Specifies the number of packages that are part of this shipment.
    ''' </summary>
    ''' <value></value>
    ''' <returns>None</returns>
    ''' <remarks>Defaults to 1 if not set; values less than 1 are ignored</remarks>
    Public Property TotalPackagesInShipment() As Integer
        Get
            Return _totalPackages
        End Get
        Set(ByVal Value As Integer)
            If Not IsNothing(Value) Then
                If Value >= 1 Then
                    _totalPackages = Value

                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Gets the object which represents the consignee addres information.  All address information passed to the UPS server
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>_ConsigneeData Object</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ConsigneeInformation() As _ConsigneeData
        Get
            Return _consigneeInformation
        End Get
    End Property


    ''' <summary>
    ''' Returns an object of the _AddressBase type which contains information about the ship from address sent to the UPS server.
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>_AddressBase object</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ShipFromInformation() As _AddressBase
        Get
            Return _shipFromInformation
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the currency code of the invoice total.
    ''' </summary>
    ''' <value>CurrencyCodes Enumeration Value</value>
    ''' <returns>CurrencyCodes Enumerated Value</returns>
    ''' <remarks>If value is not set, value defaults to CurrencyCodes.USD.
    ''' </remarks>
    Public Property InvoiceLineTotalCurrencyCode() As CurrencyCodes
        Get
            Return _invoiceLineTotalCurrencyCode
        End Get
        Set(ByVal Value As CurrencyCodes)
            If Not IsNothing(Value) Then
                _invoiceLineTotalCurrencyCode = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns value of the invoice line total is currency specified by the InvoiceLineTotalCurrencyCode property
    ''' </summary>
    ''' <value>Double</value>
    ''' <returns>Double</returns>
    ''' <remarks></remarks>
    Public Property InvoiceLineTotal() As Double
        Get
            Return _invoiceLineTotal

        End Get
        Set(ByVal Value As Double)
            If IsNothing(Value) OrElse Value <= 0.00 Then
                _invoiceLineTotal = Decimal.Zero
            Else
                ' Decimal.Round uses banker's rounding, so 10.125 becomes 10.12 and 10.375 becomes
                ' 10.38. CDec throws OverflowException for NaN, infinity or values beyond the
                ' Decimal range.
                Me._invoiceLineTotal = Decimal.Round(CDec(Value), 2)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Specifies whether the shipment is documents only.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Property DocumentsOnlyFlag() As Boolean
        Get
            Return _documentsOnlyFlag
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _documentsOnlyFlag = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the overall shipment weight.  Negative values are stored as 0.
    ''' </summary>
    ''' <value>Double</value>
    ''' <returns>Double</returns>
    ''' <remarks>The weight is in LBS or KGS depending on the value of ShipmentWeightUnitOfMeasure.</remarks>
    Public Property ShipmentWeight() As Double
        Get
            Return _packageWeight

        End Get
        Set(ByVal Value As Double)
            ' NaN fails the < test and reaches CDec, which throws OverflowException, as it does
            ' for values beyond the Decimal range.
            If IsNothing(Value) OrElse Value < 0.00 Then
                _packageWeight = Decimal.Zero
            Else
                Me._packageWeight = CDec(Value)

            End If
        End Set

    End Property

    ''' <summary>
    ''' Returns value of the package weight in lbs.
    ''' </summary>
    ''' <value>No values set.</value>
    ''' <returns>Decimal</returns>
    ''' <remarks></remarks>
    Friend Function GetShipmentWeightInPounds() As Decimal
        If _packageWeightUnitOfMeasure = WeightUnitOfMeasures.KGS Then
            ' The conversion goes through Double with a factor of 2.2, so 10 kg gives 22 lbs. LBS
            ' values are returned unchanged.
            Return CDec(CDbl(_packageWeight) * 2.2)
        End If
        Return _packageWeight
    End Function

    Public Property ShipmentWeightUnitOfMeasure() As WeightUnitOfMeasures
        Get
            Return _packageWeightUnitOfMeasure
        End Get
        Set(ByVal Value As WeightUnitOfMeasures)
            If Not IsNothing(Value) Then
                _packageWeightUnitOfMeasure = Value
            End If
        End Set
    End Property

    Public Property PickupDate() As System.DateTime
        Get
            Return _pickupDate
        End Get
        Set(ByVal Value As System.DateTime)
            If Not IsNothing(Value) Then
                _pickupDate = Value
            End If
        End Set
    End Property

    Friend Function GetPickupDateString() As String
        Dim FormattedPickupDate As String = ""
        FormattedPickupDate = _pickupDate.Year.ToString
        ' Month and day are zero-padded to two digits, giving yyyyMMdd. For example, month 3 and
        ' day 7 end in "0307". The year is not padded.
        FormattedPickupDate += _pickupDate.Month.ToString.PadLeft(2, "0"c)
        FormattedPickupDate += _pickupDate.Day.ToString.PadLeft(2, "0"c)
        Return FormattedPickupDate

    End Function


End Class
