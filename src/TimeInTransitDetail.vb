''' <summary>
''' Class which contains service information returned by the UPSTimeInTransit server during a UPS Time In Transit request.
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class TimeInTransitDetail
    ' Boolean value specifying whether the UPS service is
    ' guaranteed or not.
    Friend _serviceGuaranteed As Boolean = False
    ' Date the response was produced
    Friend _currentDate As DateTime
    ' UPS disclaimer text that is returned with the service details.
    Friend _disclaimerText As String = ""
    ' The number of business transit days
    Friend _businessTransitDays As Integer = 0
    ' UPS text service description
    Friend _serviceDescription As String = ""
    ' UPS specific time of arrival
    Friend _estimatedArrivalTime As String = ""
    ' UPS code that represents the service for which
    ' time in transit is returned.
    Friend _serviceCode As String = ""
    ' Estimated arrival date
    Friend _estimatedArrival As Date
    ''' <summary>
    ''' Stays False unless set. This is also the state of the empty detail that the response indexer
    ''' returns for a missing service.
    ''' </summary>
    Friend _serviceAvailable As Boolean = False
    ''' <summary>
    ''' Starts as a new object, so NonUSShipmentDetails does not return Nothing unless the field is
    ''' replaced.
    ''' </summary>
    Friend _nonUsDetails As _IntData = New _IntData

    Public ReadOnly Property NonUSShipmentDetails() As _IntData
        Get
            Return _nonUsDetails
        End Get
    End Property

    Public ReadOnly Property IsServiceAvailableFlag() As Boolean
        Get
            Return _serviceAvailable
        End Get
    End Property

    ''' <summary>
    ''' Gets the explicit time or range of time that delivery is expected
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EstimatedArrivalTime() As String
        Get
            Return _estimatedArrivalTime
        End Get
    End Property

    ''' <summary>
    ''' Gets the code which represents the service for which timeintransit days are being calculated
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ServiceCode() As String
        Get
            Return _serviceCode
        End Get
    End Property

    ''' <summary>
    ''' Gets a value describing the service for which timeintransit days are being calculated
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>None</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ServiceDescription() As String
        Get
            Return _serviceDescription
        End Get
    End Property

    ''' <summary>
    ''' Gets the number business days run times (does not include pick up and delivery time)
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BusinessTransitDays() As Integer
        Get
            Return _businessTransitDays
        End Get
    End Property

    ''' <summary>
    ''' Gets the disclaimer text that can be associated with how to interpret the timeintransit information and calculations that a user recieves from the UPS online tools servers.
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>String</returns>
    ''' <remarks>This disclaimer text typically includes information on how to interpret the timeintransit value, whether UPS guarentees the timeintransit value, etc.</remarks>
    Public ReadOnly Property Disclaimer() As String
        Get
            Return _disclaimerText
        End Get
    End Property

    ''' <summary>
    ''' Gets the day of the week that delivery is expected
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EstimatedArrivalDayOfWeek() As String
        Get
            ' Compared by calendar date. An arrival on the same date the response was produced
            ' returns an empty string. A detail that was never filled does too, because both
            ' fields keep the default date.
            If _estimatedArrival.ToShortDateString() = _currentDate.ToShortDateString() Then
                Return ""
            End If
            ' Enum names are English, so the result is for example "FRIDAY" regardless of culture.
            Return _estimatedArrival.DayOfWeek.ToString.ToUpper()
        End Get
    End Property
    ''' <summary>
    ''' Gets the date that delivery is expected
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>String</returns>
    ''' <remarks>String is in the short date format of the current culture</remarks>
    Public ReadOnly Property EstimatedArrivalDate() As String
        Get
            If _estimatedArrival.ToShortDateString() = _currentDate.ToShortDateString() Then
                Return ""
            End If
            Return _estimatedArrival.ToShortDateString()
        End Get
    End Property

    ''' <summary>
    ''' Gets a value that specifies whether the UPS service is guaranteed or not.
    ''' </summary>
    ''' <value>None</value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ServiceGuaranteedFlag() As Boolean
        Get
            Return _serviceGuaranteed
        End Get
    End Property

End Class
