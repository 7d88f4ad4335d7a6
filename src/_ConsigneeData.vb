' Adds a residential flag to the input address, while the trimmed, uppercased text fields come
' from _AddressBase.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _ConsigneeData
    Inherits _AddressBase
    ''' <summary>
    ''' Addresses count as non-residential unless a caller sets this to True.
    ''' </summary>
    Private _residentialAddressFlag As Boolean = False


    Public Property ResidentialAddressFlag() As Boolean
        Get
            Return _residentialAddressFlag
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _residentialAddressFlag = Value
            End If
        End Set
    End Property



End Class
