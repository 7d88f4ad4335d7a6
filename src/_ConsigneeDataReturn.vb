' Read-only counterpart to _ConsigneeData, adding a residential flag that same-assembly code sets
' and that defaults to False.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _ConsigneeDataReturn
    Inherits _AddressBaseReturn
    Friend ResidentialFlagValue As Boolean = False

    Public ReadOnly Property ResidentialAddressFlag() As Boolean
        Get
            Return ResidentialFlagValue
        End Get
    End Property

End Class
