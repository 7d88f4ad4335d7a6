' Read-only address data that code in the same assembly fills through the Friend fields; clients
' can only read it through the properties. Values are returned exactly as stored, without the
' trimming or uppercasing that the input class applies. It adds CountryName, which the input
' address does not carry. Every field starts as "", so a field that is never assigned reads as ""
' rather than Nothing.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _AddressBaseReturn

    Friend CityName As String = ""
    Friend PostalCodeValue As String = ""
    Friend StateProvinceValue As String = ""
    Friend CountryCodeValue As String = ""
    Friend TownName As String = ""
    Friend CountryNameValue As String = ""

    Public ReadOnly Property CountryName() As String
        Get
            Return CountryNameValue
        End Get
    End Property

    Public ReadOnly Property Town() As String
        Get
            Return TownName
        End Get
    End Property

    Public ReadOnly Property CountryCode() As String
        Get
            Return CountryCodeValue
        End Get
    End Property

    Public ReadOnly Property StateProvinceCode() As String
        Get
            Return StateProvinceValue
        End Get
    End Property

    Public ReadOnly Property City() As String
        Get
            Return CityName
        End Get
    End Property

    Public ReadOnly Property PostalCode() As String
        Get
            Return PostalCodeValue
        End Get

    End Property

End Class
