Imports System.Reflection

' Proxy and timeout settings are shared by every service in the process, and the server's URL is
' an environment variable, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the UPS stand-in on a free loopback port and points UPS_TIMEINTRANSIT_URL at it.
''' </summary>
Public Class ServerFixture
    Implements IDisposable

    Public Const AccessLicenseNumber As String = "ACCESS1"
    Public Const UserId As String = "user1"
    Public Const Password As String = "secret1"
    Public ReadOnly Url As String
    Private ReadOnly listener As Net.HttpListener

    Public Sub New()
        Dim prefix As String = "http://127.0.0.1:" & FreePort() & "/"
        listener = UpsTimeInTransitServer.Server.Start(prefix, AccessLicenseNumber, UserId, Password)
        Url = prefix & "ups.app/xml/TimeInTransit"
        Environment.SetEnvironmentVariable("UPS_TIMEINTRANSIT_URL", Url)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("UPS_TIMEINTRANSIT_URL", Nothing)
        listener.Stop()
    End Sub

    ''' <summary>
    ''' A loopback port that nothing listens on once this returns.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Return port
    End Function
End Class

<CollectionDefinition("UPS server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of ServerFixture)
End Class

Friend Module TestSupport

    Friend ReadOnly Monday As New Date(2026, 12, 14)

    Friend Function NewService(Optional ByVal password As String = ServerFixture.Password) As UPSTimeInTransitService
        Dim service As New UPSTimeInTransitService
        service.UPSAccessLicenseNumber = ServerFixture.AccessLicenseNumber
        service.UPSUserID = ServerFixture.UserId
        service.UPSPassword = password
        Return service
    End Function

    ''' <summary>
    ''' Puts the service's licence into the state that a valid key leaves. No key is made.
    ''' </summary>
    Friend Function UnlockedService(Optional ByVal password As String = ServerFixture.Password) As UPSTimeInTransitService
        Dim service As UPSTimeInTransitService = NewService(password)
        Dim hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim license As Object = GetType(UPSTimeInTransitService).GetField("Validate", hidden).GetValue(service)
        license.GetType().GetField("IsValid", hidden).SetValue(license, True)
        license.GetType().GetField("DLLUnLocked", hidden).SetValue(license, False)
        Return service
    End Function

    ''' <summary>
    ''' The proxy settings are shared by every service: each test that sets them puts them back.
    ''' </summary>
    Friend Sub ResetProxy(ByVal service As UPSTimeInTransitService)
        service.ProxyEnabled = False
        service.ProxyID = ""
        service.ProxyPassword = ""
        service.ProxyAddress = ""
        service.ProxyPort = 0
    End Sub

    Friend Function Record(ByVal fromCountry As String, ByVal fromPostalCode As String, ByVal toCountry As String, ByVal toPostalCode As String, ByVal pickup As Date) As TimeInTransitRecord
        Dim result As New TimeInTransitRecord
        result.ShipFromInformation.CountryCode = fromCountry
        result.ShipFromInformation.PostalCode = fromPostalCode
        result.ConsigneeInformation.CountryCode = toCountry
        result.ConsigneeInformation.PostalCode = toPostalCode
        result.PickupDate = pickup
        result.ShipmentWeight = 10
        Return result
    End Function

End Module
