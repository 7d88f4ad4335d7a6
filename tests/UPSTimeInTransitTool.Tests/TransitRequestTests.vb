''' <summary>
''' Requests behind the licence, sent to the UPS stand-in through UPS_TIMEINTRANSIT_URL.
''' </summary>
<Collection("UPS server")>
Public Class TransitRequestTests

    ''' <summary>
    ''' The one ServerFixture shared by the whole "UPS server" collection. Its Url is used to
    ''' restore the environment variable after a test changes it.
    ''' </summary>
    Private ReadOnly server As ServerFixture

    ''' <summary>
    ''' xUnit passes the collection fixture in, so every test here talks to the same test server.
    ''' </summary>
    Public Sub New(ByVal server As ServerFixture)
        Me.server = server
    End Sub

    <Fact>
    Public Sub UsShipmentGivesEveryServiceWithItsArrival()
        ' A lowercase country code and a ZIP+4 code. The request carries only the five-digit ZIP,
        ' so the test server resolves it and returns no candidates.
        Dim shipment As TimeInTransitRecord = Record("US", "10001", "us", "90210-1234", Monday)
        shipment.ConsigneeInformation.Town = "Beverly Hills"
        shipment.ConsigneeInformation.ResidentialAddressFlag = True

        Dim response As TimeInTransitResponse = UnlockedService().TimeInTransitRequest(shipment)

        Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
        Assert.Contains("<PostcodePrimaryLow>90210</PostcodePrimaryLow>", response.RequestXMLDoc)
        Assert.DoesNotContain("PoliticalDivision3", response.RequestXMLDoc)
        ' A residential consignee in the US is sent as an empty ResidentialAddressIndicator
        ' element. The shipment to Germany below shows that it is left out there.
        Assert.Contains("<ResidentialAddressIndicator />", response.RequestXMLDoc)
        Assert.Equal("90210", response.ConsigneeInformation.PostalCode)
        ' The test server answers "United States". Text in the response comes back upper-cased, as
        ' do "MITTE" and the authentication error below.
        Assert.Equal("UNITED STATES", response.ConsigneeInformation.CountryName)
        Assert.True(response.ConsigneeInformation.ResidentialAddressFlag)
        Assert.Equal("10001", response.ShipFromInformation.PostalCode)
        Assert.Equal("MONDAY", response.PickupDayOfWeek)
        Assert.Equal(10.0, response.PackageWeight)

        ' ZIP codes starting 1 and 9 are eight steps apart: Ground takes its most, five days.
        Dim ground As TimeInTransitDetail = response(TimeInTransitResponse.Services.Ground)
        Assert.Equal("GND", ground.ServiceCode)
        Assert.Equal(5, ground.BusinessTransitDays)
        ' The first ZIP digits are 1 and 9, so Ground is min(5, 1 + 8) = 5 days. Counting from
        ' Monday 14 December, Tuesday 15 to Friday 18 make four days, the weekend is skipped, and
        ' Monday 21 is the fifth.
        Assert.Equal(New Date(2026, 12, 21).ToShortDateString(), ground.EstimatedArrivalDate)
        Assert.Equal("MONDAY", ground.EstimatedArrivalDayOfWeek)
        ' Ground is the only service the test server marks as not guaranteed.
        Assert.False(ground.ServiceGuaranteedFlag)
        Assert.True(response(TimeInTransitResponse.Services.NextDayAirEAM).ServiceGuaranteedFlag)

        Dim services As New List(Of TimeInTransitResponse.Services)
        Dim entries As IDictionaryEnumerator = response.TimeInTransitServiceEnumerator
        While entries.MoveNext()
            services.Add(CType(entries.Key, TimeInTransitResponse.Services))
        End While
        ' A shipment within the US gets the test server's six domestic services, each listed once
        ' by the enumerator.
        Assert.Equal(6, services.Count)
    End Sub

    <Fact>
    Public Sub ShipmentAbroadGivesNonUsDetails()
        ' A Friday pickup: three business days to Wednesday, over a weekend of rest days.
        Dim shipment As TimeInTransitRecord = Record("US", "10001", "DE", "10115", New Date(2026, 12, 18))
        shipment.ConsigneeInformation.Town = "Mitte"
        shipment.ConsigneeInformation.ResidentialAddressFlag = True
        shipment.ShipmentWeightUnitOfMeasure = UPSTimeInTransitService.WeightUnitOfMeasures.KGS
        shipment.InvoiceLineTotal = 250.5
        ' 12.5 kg is about 27.6 lbs, well under the limit.
        shipment.ShipmentWeight = 12.5

        ' A caller in a culture with a decimal comma: the XML still carries a decimal point.
        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
        System.Globalization.CultureInfo.CurrentCulture = New System.Globalization.CultureInfo("de-DE")
        Dim response As TimeInTransitResponse
        Try
            response = UnlockedService().TimeInTransitRequest(shipment)
        Finally
            ' Restores the culture even if the request throws, so later tests format numbers as
            ' before.
            System.Globalization.CultureInfo.CurrentCulture = culture
        End Try

        Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
        Assert.Contains("<Weight>12.5</Weight>", response.RequestXMLDoc)
        Assert.Contains("<MonetaryValue>250.5</MonetaryValue>", response.RequestXMLDoc)
        Assert.Equal(12.5, response.PackageWeight)
        Assert.DoesNotContain("ResidentialAddressIndicator", response.RequestXMLDoc)
        Assert.Equal("MITTE", response.ConsigneeInformation.Town)
        ' The countries differ and the shipment is not documents only, so the test server sends
        ' AutoDutyCode 01, which the service describes as DUTIABLE.
        Assert.Equal("01", response.AutoDutyCode)
        Assert.Equal("DUTIABLE", response.AutoDutyDescription)
        Assert.Equal(UPSTimeInTransitService.WeightUnitOfMeasures.KGS, response.PackageWeightUnitOfMeasure)
        Assert.Equal(250.5, response.InvoiceLineTotal)
        Dim express As TimeInTransitDetail = response(TimeInTransitResponse.Services.WorldWideExpress)
        Assert.Equal("01", express.ServiceCode)
        ' Two days for Worldwide Express plus one customs day make 3 business days. From Friday 18
        ' December, skipping the weekend, they are Monday 21, Tuesday 22 and Wednesday 23.
        Assert.Equal(3, express.BusinessTransitDays)
        Assert.Equal(New Date(2026, 12, 23).ToShortDateString(), express.EstimatedArrivalDate)
        ' The total is 23 minus 18 = 5 calendar days, and the rest days are 5 - 3 = 2.
        Assert.Equal(5, express.NonUSShipmentDetails.TotalTransitDays)
        Assert.Equal(2, express.NonUSShipmentDetails.RestDays)
        Assert.Equal(1, express.NonUSShipmentDetails.CustomsDelayDays)
        Assert.Equal("17:00:00", express.NonUSShipmentDetails.PickupTime)
        Assert.True(response(TimeInTransitResponse.Services.WorlWideExpressPlus).IsServiceAvailableFlag)
    End Sub

    <Fact>
    Public Sub PuertoRicoConsigneeMapsCodesToNextDayServices()
        ' PR is not US, so the test server treats the shipment as international and answers with
        ' codes 01, 05 and 21.
        Dim response As TimeInTransitResponse = UnlockedService().TimeInTransitRequest(Record("US", "10001", "PR", "00901", Monday))

        Assert.True(response.TransactionSuccessful, response.TransactionErrorMessage)
        ' For a Puerto Rico consignee the service files codes 01 and 21 under the next-day
        ' services instead of the worldwide ones. WorldWideExpress then has no entry that is
        ' available.
        Assert.Equal("01", response(TimeInTransitResponse.Services.NextDayAir).ServiceCode)
        Assert.Equal("21", response(TimeInTransitResponse.Services.NextDayAirEAM).ServiceCode)
        Assert.False(response(TimeInTransitResponse.Services.WorldWideExpress).IsServiceAvailableFlag)
    End Sub

    <Fact>
    Public Sub UnresolvedPostalCodesGiveCandidates()
        ' Neither code has five digits, so both sides get candidate lists, each cut to 3 entries.
        Dim shipment As TimeInTransitRecord = Record("US", "100", "US", "9021", Monday)
        shipment.MaximumCandidateListSize = 3

        Dim response As TimeInTransitResponse = UnlockedService().TimeInTransitRequest(shipment)

        Assert.False(response.TransactionSuccessful)
        ' Both messages are joined with no separator, the consignee's first.
        Assert.Equal("FAILED TO RESOLVE CONSIGNEE POSTAL CODEFAILED TO RESOLVE SHIP FROM POSTAL CODE", response.TransactionErrorMessage)
        Assert.True(response.ConsigneeCandidatesFlag)
        Assert.True(response.ShipFromCandidatesFlag)
        Assert.Equal(3, response.ConsigneeCandidates.Length)
        ' The consignee's known digits are "9021", and the third candidate adds the digit 2,
        ' giving "90212". On the ship-from side, "100" plus 0 is padded to "10000" and "10009".
        Assert.Equal("90212", response.ConsigneeCandidates(2).PostalCodeRangeLow)
        Assert.Equal("10000", response.ShipFromCandidates(0).PostalCodeRangeLow)
        Assert.Equal("10009", response.ShipFromCandidates(0).PostalCodeRangeHigh)
    End Sub

    <Fact>
    Public Sub ServerErrorAndWarningReachTheCaller()
        ' The test server rejects the wrong password with code 250002. Its description reaches the
        ' caller upper-cased, and its code is passed through unchanged.
        Dim refused As TimeInTransitResponse = UnlockedService("wrong").TimeInTransitRequest(Record("US", "10001", "US", "90210", Monday))
        Assert.False(refused.TransactionSuccessful)
        Assert.Equal("INVALID AUTHENTICATION INFORMATION.", refused.TransactionErrorMessage)
        Assert.Equal("250002", refused.TransactionErrorCode)

        ' A Saturday pickup is counted from Monday, with a warning on a successful answer.
        Dim saturday As TimeInTransitResponse = UnlockedService().TimeInTransitRequest(Record("US", "10001", "US", "10002", New Date(2026, 12, 12)))
        Assert.True(saturday.TransactionSuccessful, saturday.TransactionErrorMessage)
        Assert.Contains("WEEKEND", saturday.TransactionWarningMessage)
        ' The Saturday 12 December pickup is counted from Monday 14. ZIP codes 10001 and 10002
        ' share their first digit, so Ground takes 1 day and arrives Tuesday 15.
        Assert.Equal(New Date(2026, 12, 15).ToShortDateString(), saturday(TimeInTransitResponse.Services.Ground).EstimatedArrivalDate)
    End Sub

    <Fact>
    Public Sub RequestGoesThroughTheProxy()
        Dim service As UPSTimeInTransitService = UnlockedService()
        Try
            service.ProxyEnabled = True
            service.ProxyID = "proxyuser"
            service.ProxyPassword = "proxypass"
            service.ProxyAddress = "127.0.0.1"
            ' Nothing listens on this port, so the connection fails only if the request really
            ' goes through the proxy. The service reports that failure as a communication error.
            service.ProxyPort = ServerFixture.FreePort()
            Dim response As TimeInTransitResponse = service.TimeInTransitRequest(Record("US", "10001", "US", "90210", Monday))
            Assert.False(response.TransactionSuccessful)
            Assert.Equal("ERROR COMMUNICATING WITH UPS", response.TransactionErrorMessage)
        Finally
            ResetProxy(service)
        End Try
    End Sub

    <Fact>
    Public Sub UnreachableServerIsACommunicationError()
        Try
            ' The URL now names a port nothing listens on, and this request is sent to it, so the
            ' service gives its communication error.
            Environment.SetEnvironmentVariable("UPS_TIMEINTRANSIT_URL", "http://127.0.0.1:" & ServerFixture.FreePort() & "/ups.app/xml/TimeInTransit")
            Dim response As TimeInTransitResponse = UnlockedService().TimeInTransitRequest(Record("US", "10001", "US", "90210", Monday))
            Assert.False(response.TransactionSuccessful)
            Assert.Equal("ERROR COMMUNICATING WITH UPS", response.TransactionErrorMessage)
        Finally
            ' Puts the fixture's URL back so that later tests in the collection reach the test
            ' server again.
            Environment.SetEnvironmentVariable("UPS_TIMEINTRANSIT_URL", server.Url)
        End Try
    End Sub

End Class
