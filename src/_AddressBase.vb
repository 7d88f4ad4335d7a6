' Holds a caller-supplied address for COM and .NET clients; AutoDual exposes its members through a
' dual class interface. Each setter trims and uppercases the value, so " new york " is stored as
' "NEW YORK". Assigning Nothing is ignored and the previous value stays. Every field starts as ""
' and so never holds Nothing.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _AddressBase

    Private _city As String = ""
    Private _postalCode As String = ""
    Private _stateProvinceCode As String = ""
    Private _countryCode As String = ""
    Private _town As String = ""


    Public Property Town() As String
        Get
            Return _town
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _town = Value.Trim.ToUpper
            End If
        End Set
    End Property

    Public Property CountryCode() As String
        Get
            Return _countryCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _countryCode = Value.Trim.ToUpper
            End If
        End Set
    End Property

    Public Property StateProvinceCode() As String
        Get
            Return _stateProvinceCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _stateProvinceCode = Value.Trim.ToUpper
            End If
        End Set
    End Property

    Public Property City() As String
        Get
            Return _city
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _city = Value.Trim.ToUpper
            End If
        End Set
    End Property

    Public Property PostalCode() As String
        Get
            Return _postalCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _postalCode = Value.Trim.ToUpper
            End If
        End Set
    End Property


    ''' <summary>
    ''' Passes each of the five stored fields to TransitHelpers.EscapeXml. Only code in the same
    ''' assembly can call it, and it works on the stored values, which setters have already trimmed
    ''' and uppercased.
    ''' </summary>
    Friend Sub NormalizeFields()
        TransitHelpers.EscapeXml(_city)
        TransitHelpers.EscapeXml(_postalCode)
        TransitHelpers.EscapeXml(_stateProvinceCode)
        TransitHelpers.EscapeXml(_countryCode)
        TransitHelpers.EscapeXml(_town)
    End Sub


End Class
