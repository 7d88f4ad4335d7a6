' A COM-visible facade for time-in-transit requests that bundles per-instance carrier credentials,
' a license manager and an XML processor, and hands all three to the processor on each request.
' Unlocking and the unlock state go straight to the license manager. Proxy and timeout settings
' are reached through the TransitHelpers type name, not through this instance, so every instance
' of this class shares them.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual generates a class interface for COM clients, so the order and signatures of public
''' members matter to early-bound callers.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class UPSTimeInTransitService

    Private Const REGISTRY_PATH As String = "SOFTWARE\UPSTimeInTransitTool\Settings"
    ''' <summary>
    ''' The license manager Base64-decodes this value and appends it to the hashed part of an unlock
    ''' key.
    ''' </summary>
    Private Const ADDITION As String = "VGlNdFJhTnM2NzgxMA=="

    Public Enum WeightUnitOfMeasures
        LBS = 0
        KGS = 1
    End Enum

    ''' <summary>
    ''' Members take implicit values from 0 in declaration order (USD = 0, DIN = 1), so inserting or
    ''' reordering members changes the numbers that callers hold.
    ''' </summary>
    Public Enum CurrencyCodes
        USD
        DIN
        ADP
        AUD
        ATS
        PTE
        BHD
        BEF
        XOF
        BAD
        BWP
        BND
        BIF
        RIE
        XAF
        CAD
        PES
        CVE
        DOL
        GBP
        NZD
        HRK
        CYP
        CSK
        ZRN
        DKK
        DJF
        EGP
        ETB
        FJD
        FIM
        FRF
        XPF
        GMD
        DEM
        GIP
        GRD
        GNF
        NLG
        HKD
        HUF
        ISK
        INR
        IRR
        ITL
        JPY
        JOD
        KWD
        LSL
        LRD
        CHF
        LUF
        MOP
        MGF
        MWK
        MYR
        MVR
        MTL
        MXP
        MAD
        MZM
        ZAR
        NGN
        KPW
        UKL
        NOK
        OMR
        PGK
        QAR
        IEP
        YER
        RWF
        SAR
        YUN
        SCR
        SLL
        SGD
        SBD
        ESP
        SDP
        SZL
        SEK
        SYP
        XWD
        XZS
        XHB
        XOP
        UGS
        AED
        VUV
        IXL
        WSX
        ZMK
    End Enum

    Private m_Credentials As UpsCredentials
    Private Validate As LicenseManager
    Private objTNTService As TimeInTransitXmlProcessor
    Private m_Version As String

    Public Sub New()
        m_Credentials = New UpsCredentials
        ' A new license manager starts with IsValid False, so IsUnlocked stays False until
        ' UnlockComponent succeeds.
        Validate = New LicenseManager(ADDITION, REGISTRY_PATH)
        objTNTService = New TimeInTransitXmlProcessor
        m_Version = TransitHelpers.GetAssemblyVersion
    End Sub

    Public Function TimeInTransitRequest(ByVal TNTRecord As TimeInTransitRecord) As TimeInTransitResponse
        ' Each call passes this instance's credentials and license manager along with the record.
        Return objTNTService.GetTimeInTransit(m_Credentials, TNTRecord, Validate)
    End Function

    Public ReadOnly Property Version() As String
        Get
            Return m_Version
        End Get
    End Property

    Public Function UnlockComponent(ByVal Key As String) As Boolean
        Return Validate.UnlockWithKey(Key)
    End Function

    Public ReadOnly Property IsUnlocked() As Boolean
        Get
            Return Validate.IsDLLUnlocked
        End Get
    End Property

    Property ProxyPort() As Integer
        Set(ByVal Value As Integer)
            ' Proxy values are set on the shared TransitHelpers state, so a change here applies to
            ' every instance.
            TransitHelpers._proxySettings.ProxyPort = Value
        End Set
        Get
            Return TransitHelpers._proxySettings.ProxyPort
        End Get
    End Property
    Property ProxyPassword() As String
        Set(ByVal Value As String)
            TransitHelpers._proxySettings.ProxyPassword = Value
        End Set
        Get
            Return TransitHelpers._proxySettings.ProxyPassword
        End Get
    End Property
    Property ProxyID() As String
        Set(ByVal Value As String)
            TransitHelpers._proxySettings.ProxyID = Value
        End Set
        Get
            Return TransitHelpers._proxySettings.ProxyID
        End Get
    End Property
    Property ProxyEnabled() As Boolean
        Set(ByVal Value As Boolean)
            TransitHelpers._proxySettings.ProxyEnabled = Value
        End Set
        Get
            Return TransitHelpers._proxySettings.ProxyEnabled
        End Get
    End Property
    Property ProxyDomain() As String
        Set(ByVal Value As String)
            TransitHelpers._proxySettings.ProxyDomain = Value
        End Set
        Get
            Return TransitHelpers._proxySettings.ProxyDomain
        End Get
    End Property
    Property ProxyAddress() As String
        Set(ByVal Value As String)
            TransitHelpers._proxySettings.ProxyAddress = Value
        End Set
        Get
            Return TransitHelpers._proxySettings.ProxyAddress
        End Get
    End Property
    Property ConnectionTimeout() As Integer
        Set(ByVal Value As Integer)
            If Not IsNothing(Value) Then
                ' Only 5 to 100 seconds is accepted and stored as milliseconds, so 30 becomes
                ' 30000. Values outside that range are ignored without error, and the previous
                ' timeout stays.
                If (Value >= 5 AndAlso Value <= 100) Then
                    TransitHelpers._requestTimeout = Value * 1000
                End If
            End If
        End Set
        Get
            ' The / operator yields a Double, and CInt rounds it to the nearest integer, with ties
            ' going to even, so 30000 reads back as 30.
            Return CInt(TransitHelpers._requestTimeout / 1000)
        End Get
    End Property

    Public Property UPSPassword() As String
        Set(ByVal Value As String)
            ' Credentials belong to this instance and go with every TimeInTransitRequest call.
            m_Credentials.UPSPassword = Value
        End Set
        Get
            Return m_Credentials.UPSPassword
        End Get
    End Property
    Public Property UPSUserID() As String
        Set(ByVal Value As String)
            m_Credentials.UPSUserID = Value
        End Set
        Get
            Return m_Credentials.UPSUserID
        End Get
    End Property
    Public Property UPSAccessLicenseNumber() As String
        Set(ByVal Value As String)
            m_Credentials.UPSAccessLicenseNumber = Value
        End Set
        Get
            Return m_Credentials.UPSAccessLicenseNumber
        End Get
    End Property

End Class
