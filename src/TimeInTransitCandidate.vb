''' <summary>
''' Encapsulates the data representing a ship from and consignee address candidate that are returned when an ambiguous ship from or consignee address is passed to the UPS Server
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class TimeInTransitCandidate
    ''' <summary>
    ''' All fields default to empty strings, so the properties never return Nothing unless a field
    ''' is set to Nothing.
    ''' </summary>
    Friend _city As String = ""
    Friend _stateProvince As String = ""
    '''<exclude/>
    Friend _postalCodeRangeLow As String = ""
    '''<exclude/>
    Friend _postalCodeRangeHigh As String = ""
    '''<exclude/>
    Friend _countryCode As String = ""
    '''<exclude/>
    Friend _countryName As String = ""
    '''<exclude/>
    Friend _town As String = ""

    ''' <summary>
    ''' A public parameterless constructor lets COM clients create the class. The fields are filled
    ''' by code in this assembly through the Friend members.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Gets the town for the postal candidate.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Town() As String
        Get
            Return _town
        End Get
    End Property

    ''' <summary>
    ''' Gets the country name for the postal candidate.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CountryName() As String
        Get
            Return _countryName
        End Get
    End Property

    ''' <summary>
    ''' Gets the two letter country code for the postal candidate.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CountryCode() As String
        Get
            Return _countryCode
        End Get
    End Property

    ''' <summary>
    ''' Gets the high postal code range for a foreign postal code.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks>Returns the low postal code range when no high range was returned.</remarks>
    Public ReadOnly Property PostalCodeRangeHigh() As String
        Get
            ' An empty high value means a single postal code, so the low value is returned and the
            ' range covers just that one code.
            If _postalCodeRangeHigh = "" Then
                Return _postalCodeRangeLow
            End If
            Return _postalCodeRangeHigh
        End Get
    End Property

    ''' <summary>
    ''' Gets the low postal code range for a foreign postal code.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks>This value is returned by the UPSTimeInTransit server and corresponds the postal code value.</remarks>
    Public ReadOnly Property PostalCodeRangeLow() As String
        Get
            Return _postalCodeRangeLow
        End Get
    End Property

    ''' <summary>
    ''' Gets the providence/state code the candidate address.
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property StateProvince() As String
        Get
            Return _stateProvince
        End Get
    End Property

    ''' <summary>
    ''' Specifies the city for a particular candidate
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property City() As String
        Get
            Return _city
        End Get
    End Property
End Class
