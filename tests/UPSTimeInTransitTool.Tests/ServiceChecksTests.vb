''' <summary>
''' What the service answers before anything is sent: the licence, the checks on the record,
''' credentials and proxy, and the version.
''' </summary>
Public Class ServiceChecksTests

    <Fact>
    Public Sub LockedServiceRefusesKeysAndRequests()
        Dim service As UPSTimeInTransitService = NewService()
        ' An empty key and a key that does not validate both return False and leave IsUnlocked
        ' False.
        Assert.False(service.UnlockComponent(""))
        Assert.False(service.IsUnlocked)
        Assert.False(service.UnlockComponent("SOMETEXT_bm90IGEgaGFzaA=="))
        Assert.False(service.IsUnlocked)

        ' The record passes every other check, so the request stops at the licence check.
        Dim response As TimeInTransitResponse = service.TimeInTransitRequest(Record("US", "10001", "US", "90210", Monday))
        Assert.False(response.TransactionSuccessful)
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", response.TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub RecordChecksGiveTheirMessages()
        Dim service As UPSTimeInTransitService = NewService()
        ' A Nothing record is rejected before any other check.
        Assert.Equal("INVALID UPS TNT RECORD", service.TimeInTransitRequest(Nothing).TransactionErrorMessage)

        Dim heavy As TimeInTransitRecord = Record("US", "10001", "US", "90210", Monday)
        ' 151 lbs is over the 150 lb limit, and the weight is checked ahead of the licence.
        heavy.ShipmentWeight = 151
        Assert.Equal("MAXIMUM WEIGHT CONSTRAINT OF 150 LBS HAS BEEN EXCEEDED", service.TimeInTransitRequest(heavy).TransactionErrorMessage)

        ' Kilograms are converted first: 68 kg is under 150 lbs and reaches the licence check.
        Dim kilograms As TimeInTransitRecord = Record("US", "10001", "US", "90210", Monday)
        kilograms.ShipmentWeightUnitOfMeasure = UPSTimeInTransitService.WeightUnitOfMeasures.KGS
        kilograms.ShipmentWeight = 68
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", service.TimeInTransitRequest(kilograms).TransactionErrorMessage)
        ' 68.2 kg is about 150.4 lbs, just over the limit, while 68 kg is about 149.9 lbs. The
        ' limit therefore falls between these two weights.
        kilograms.ShipmentWeight = 68.2
        Assert.Equal("MAXIMUM WEIGHT CONSTRAINT OF 150 LBS HAS BEEN EXCEEDED", service.TimeInTransitRequest(kilograms).TransactionErrorMessage)

        ' An empty country code gives a message that names the side it is missing from.
        Assert.Equal("INVALID SHIP FROM COUNTRY CODE", service.TimeInTransitRequest(Record("", "10001", "US", "90210", Monday)).TransactionErrorMessage)
        Assert.Equal("INVALID CONSIGNEE COUNTRY CODE", service.TimeInTransitRequest(Record("US", "10001", "", "90210", Monday)).TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub MissingCredentialsAreNamedInOrder()
        ' A service with no credentials set. Each message appears only once the fields named
        ' before it are filled in: the user ID, then the access licence number, then the password.
        ' All of these checks come ahead of the licence check, since this service is never
        ' unlocked.
        Dim service As New UPSTimeInTransitService
        Dim shipment As TimeInTransitRecord = Record("US", "10001", "US", "90210", Monday)
        Assert.Equal("INVALID UPS USER ID IN LICENSE OBJECT", service.TimeInTransitRequest(shipment).TransactionErrorMessage)
        service.UPSUserID = ServerFixture.UserId
        Assert.Equal("INVALID UPS ACCESS LICENSE NUMBER IN LICENSE OBJECT", service.TimeInTransitRequest(shipment).TransactionErrorMessage)
        service.UPSAccessLicenseNumber = ServerFixture.AccessLicenseNumber
        Assert.Equal("INVALID UPS PASSWORD IN LICENSE OBJECT", service.TimeInTransitRequest(shipment).TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub EnabledProxyNeedsIdPasswordAndAddress()
        Dim service As UPSTimeInTransitService = NewService()
        Dim shipment As TimeInTransitRecord = Record("US", "10001", "US", "90210", Monday)
        Try
            ' With the proxy enabled, the ID, then the password, then the address are required,
            ' each checked only after the one before it is set.
            service.ProxyEnabled = True
            Assert.Equal("PROXY ID IS REQUIRED WHEN PROXY IS ENABLED", service.TimeInTransitRequest(shipment).TransactionErrorMessage)
            service.ProxyID = "proxyuser"
            Assert.Equal("PROXY PASSWORD IS REQUIRED WHEN PROXY IS ENABLED", service.TimeInTransitRequest(shipment).TransactionErrorMessage)
            service.ProxyPassword = "proxypass"
            Assert.Equal("PROXY ADDRESS IS REQUIRED", service.TimeInTransitRequest(shipment).TransactionErrorMessage)
        Finally
            ' The proxy settings are shared by every service. Finally puts them back even when an
            ' assertion fails, so later tests do not run with a proxy enabled.
            ResetProxy(service)
        End Try
    End Sub

    <Fact>
    Public Sub VersionIsTheAssemblysMajorAndMinor()
        Dim version As Version = GetType(UPSTimeInTransitService).Assembly.GetName().Version
        Assert.Equal(version.Major & "." & version.Minor, New UPSTimeInTransitService().Version)
    End Sub

End Class
