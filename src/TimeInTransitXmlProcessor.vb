' Builds a time-in-transit XML request for one shipment, posts it, and turns the XML reply into a
' response object. GetTimeInTransit drives the flow. It validates the record, credentials, proxy
' and license, then BuildRequest fills the transaction's request text, TransitHelpers posts it,
' and CheckResponseStatus and ExtractResponse run in that order. The XmlTransaction is the shared
' state: whichever step fails first sets its IsError flag and error message, and both parsing
' steps check that flag before doing any work. On an error, the partly filled response is swapped
' for a smaller one that carries the raw XML, the error details and any address candidates.
Imports System.Xml
Imports System.Security

Friend Class TimeInTransitXmlProcessor
	''' <summary>
	''' Default endpoint, used only when the environment variable read in GetTimeInTransit returns
	''' Nothing.
	''' </summary>
	Private Const UpsTimeInTransitUrl As String = "https://www.ups.com/ups.app/xml/TimeInTransit"
	Private Const ServiceName As String = "UPS TNT SERVICE"
	Public Sub New()

	End Sub

    ''' <summary>
    ''' Appends two XML documents back to back into the transaction's request builder: an access
    ''' request carrying the three credential values, then the time-in-transit request itself. Each
    ''' has its own XML declaration, so the combined text is not one single document. Every
    ''' free-text value from the record or credentials passes through SecurityElement.Escape, which
    ''' turns &lt;, &gt;, &amp;, quote and apostrophe into entities, so a value such as "A&amp;B"
    ''' cannot break the markup. The builder is appended to and never cleared, so it must be empty
    ''' on entry.
    ''' </summary>
    Private Sub BuildRequest(ByVal record As TimeInTransitRecord, ByVal credentials As UpsCredentials, ByVal transaction As XmlTransaction)
        transaction.RequestBuilder.Append("<?xml version=" & """" & "1.0" & """" & "?>")
        transaction.RequestBuilder.Append("<" & "AccessRequest xml:lang=" & """" & "en-US" & """" & ">" & "<" & "AccessLicenseNumber>")
        transaction.RequestBuilder.Append(SecurityElement.Escape(credentials.UPSAccessLicenseNumber))
        transaction.RequestBuilder.Append("<" & "/" & "AccessLicenseNumber>" & "<" & "UserId>")
        transaction.RequestBuilder.Append(SecurityElement.Escape(credentials.UPSUserID))
        transaction.RequestBuilder.Append("<" & "/" & "UserId>" & "<" & "Password>")
        transaction.RequestBuilder.Append(SecurityElement.Escape(credentials.UPSPassword))
        transaction.RequestBuilder.Append("<" & "/" & "Password>" & "<" & "/AccessRequest>")

        ' The second declaration starts the request proper; the XpciVersion and RequestAction
        ' values are sent as fixed text.
        transaction.RequestBuilder.Append("<" & "?xml version=" & """" & "1.0" & """" & "?>")
        transaction.RequestBuilder.Append("<" & "TimeInTransitRequest xml:lang=" & """" & "en-US" & """" & ">")
        transaction.RequestBuilder.Append("<" & "Request>")
        transaction.RequestBuilder.Append("<" & "TransactionReference>")
        transaction.RequestBuilder.Append("<" & "XpciVersion>" & "1.0002" & "<" & "/" & "XpciVersion>")
        transaction.RequestBuilder.Append("<" & "/" & "TransactionReference>")
        transaction.RequestBuilder.Append("<" & "RequestAction>" & "TimeInTransit" & "<" & "/" & "RequestAction>")
        transaction.RequestBuilder.Append("<" & "/" & "Request>")


        transaction.RequestBuilder.Append("<" & "TransitFrom>")

        ' Town, city and state elements are written only when the value is non-empty. In Visual
        ' Basic a Nothing string compares equal to "", so a missing value is skipped the same way.
        ' Country code and postal code are always written, even when empty.
        transaction.RequestBuilder.Append("<" & "AddressArtifactFormat" & ">")
        If (record.ShipFromInformation.Town <> "") Then
            transaction.RequestBuilder.Append("<" & "PoliticalDivision3>" & SecurityElement.Escape(record.ShipFromInformation.Town) & "<" & "/" & "PoliticalDivision3>")
        End If
        If (record.ShipFromInformation.City <> "") Then
            transaction.RequestBuilder.Append("<" & "PoliticalDivision2>" & SecurityElement.Escape(record.ShipFromInformation.City) & "<" & "/" & "PoliticalDivision2>")
        End If
        If (record.ShipFromInformation.StateProvinceCode <> "") Then
            transaction.RequestBuilder.Append("<" & "PoliticalDivision1>" & SecurityElement.Escape(record.ShipFromInformation.StateProvinceCode) & "<" & "/" & "PoliticalDivision1>")
        End If
        transaction.RequestBuilder.Append("<" & "CountryCode>" & SecurityElement.Escape(record.ShipFromInformation.CountryCode) & "<" & "/" & "CountryCode>")
        transaction.RequestBuilder.Append("<" & "PostcodePrimaryLow>" & SecurityElement.Escape(record.ShipFromInformation.PostalCode) & "<" & "/" & "PostcodePrimaryLow>")
        transaction.RequestBuilder.Append("<" & "/" & "AddressArtifactFormat>")
        transaction.RequestBuilder.Append("<" & "/" & "TransitFrom>")

        transaction.RequestBuilder.Append("<" & "TransitTo>")

        ' Same address layout as the origin, plus an empty ResidentialAddressIndicator element
        ' when the consignee's residential flag is True.
        transaction.RequestBuilder.Append("<" & "AddressArtifactFormat" & ">")
        If (record.ConsigneeInformation.Town <> "") Then
            transaction.RequestBuilder.Append("<" & "PoliticalDivision3>" & SecurityElement.Escape(record.ConsigneeInformation.Town) & "<" & "/" & "PoliticalDivision3>")
        End If
        If (record.ConsigneeInformation.City <> "") Then
            transaction.RequestBuilder.Append("<" & "PoliticalDivision2>" & SecurityElement.Escape(record.ConsigneeInformation.City) & "<" & "/" & "PoliticalDivision2>")
        End If
        If (record.ConsigneeInformation.StateProvinceCode <> "") Then
            transaction.RequestBuilder.Append("<" & "PoliticalDivision1>" & SecurityElement.Escape(record.ConsigneeInformation.StateProvinceCode) & "<" & "/" & "PoliticalDivision1>")
        End If
        transaction.RequestBuilder.Append("<" & "CountryCode>" & SecurityElement.Escape(record.ConsigneeInformation.CountryCode) & "<" & "/" & "CountryCode>")
        transaction.RequestBuilder.Append("<" & "PostcodePrimaryLow>" & SecurityElement.Escape(record.ConsigneeInformation.PostalCode) & "<" & "/" & "PostcodePrimaryLow>")
        If (record.ConsigneeInformation.ResidentialAddressFlag = True) Then
            transaction.RequestBuilder.Append("<" & "ResidentialAddressIndicator />")
        End If
        transaction.RequestBuilder.Append("<" & "/" & "AddressArtifactFormat>")
        transaction.RequestBuilder.Append("<" & "/" & "TransitTo>")

        ' A zero weight omits the whole ShipmentWeight block. The weight is formatted with the
        ' invariant culture, so the separator is always a dot: 12.5 is sent as "12.5" even on a
        ' machine whose culture would write "12,5".
        If (record.ShipmentWeight <> 0.0#) Then
            transaction.RequestBuilder.Append("<" & "ShipmentWeight>")
            transaction.RequestBuilder.Append("<" & "UnitOfMeasurement>")
            ' Code gets the ToString text of the record's unit. ExtractResponse later reads this
            ' element back from the reply and parses it as a WeightUnitOfMeasures name.
            transaction.RequestBuilder.Append("<" & "Code>" & record.ShipmentWeightUnitOfMeasure.ToString & "<" & "/" & "Code>")
            transaction.RequestBuilder.Append("<" & "/" & "UnitOfMeasurement>")
            transaction.RequestBuilder.Append("<" & "Weight>" & record.ShipmentWeight.ToString(System.Globalization.CultureInfo.InvariantCulture) & "<" & "/" & "Weight>")
            transaction.RequestBuilder.Append("<" & "/" & "ShipmentWeight>")
        End If
        ' The package count is always sent, including zero.
        transaction.RequestBuilder.Append("<" & "TotalPackagesInShipment" & ">" & record.TotalPackagesInShipment.ToString & "<" & "/" & "TotalPackagesInShipment" & ">")
        ' Like the weight, a zero invoice total omits the block, and the amount is written with
        ' the invariant culture.
        If (record.InvoiceLineTotal <> 0.0#) Then
            transaction.RequestBuilder.Append("<" & "InvoiceLineTotal" & ">")
            transaction.RequestBuilder.Append("<" & "CurrencyCode" & ">" & record.InvoiceLineTotalCurrencyCode.ToString & "<" & "/" & "CurrencyCode" & ">")
            transaction.RequestBuilder.Append("<" & "MonetaryValue" & ">" & record.InvoiceLineTotal.ToString(System.Globalization.CultureInfo.InvariantCulture) & "<" & "/" & "MonetaryValue" & ">")
            transaction.RequestBuilder.Append("<" & "/" & "InvoiceLineTotal" & ">")
        End If
        ' The pickup date text comes from the record's GetPickupDateString. The documents-only
        ' flag adds an empty indicator element only when it is True.
        transaction.RequestBuilder.Append("<" & "PickupDate" & ">" & record.GetPickupDateString() & "<" & "/" & "PickupDate" & ">")
        If (record.DocumentsOnlyFlag = True) Then
            transaction.RequestBuilder.Append("<" & "DocumentsOnlyIndicator/" & ">")
        End If
        ' MaximumCandidateListSize is always sent, and the closing tag ends the second document.
        transaction.RequestBuilder.Append("<" & "MaximumListSize" & ">" & record.MaximumCandidateListSize.ToString & "<" & "/" & "MaximumListSize" & ">")

        transaction.RequestBuilder.Append("<" & "/" & "TimeInTransitRequest" & ">")

    End Sub
	''' <summary>
	''' Runs one lookup end to end and returns a response object built either from the parsed reply
	''' or from the error path. The license state is refreshed first, so the unlock check below sees
	''' the current state. Checks run in a fixed order: null record, shipment, credentials, proxy,
	''' license. The first failure jumps to Finish, which skips the later checks and the network
	''' call. Only the null-record and license branches set message text here; the other checks are
	''' handed the transaction's message field as an argument.
	''' </summary>
	Public Function GetTimeInTransit(ByVal credentials As UpsCredentials, ByVal record As TimeInTransitRecord, ByVal license As LicenseManager) As TimeInTransitResponse
		Dim objTimeInTransitResponse As New TimeInTransitResponse
		Dim objTransactionResult As New XmlTransaction

		license.RefreshLicenseState()

        ' The null record must be caught here, before ValidateShipment is called on it.
        If IsNothing(record) Then
            objTransactionResult.IsError = True
            objTransactionResult.TransactionErrorMessage = "INVALID UPS TNT RECORD"
            GoTo Finish
        End If
        If Not record.ValidateShipment(objTransactionResult.TransactionErrorMessage) Then
            objTransactionResult.IsError = True
            GoTo Finish
        End If
        If Not credentials.ValidateCredentials(objTransactionResult.TransactionErrorMessage) Then
            objTransactionResult.IsError = True
            GoTo Finish
        End If
        If Not TransitHelpers._proxySettings.ValidateProxy(objTransactionResult.TransactionErrorMessage) Then
            objTransactionResult.IsError = True
            GoTo Finish
        End If
        If (license.IsDLLUnlocked = False) Then
            objTransactionResult.IsError = True
            objTransactionResult.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
            GoTo Finish
        End If
        'build request
        Me.BuildRequest(record, credentials, objTransactionResult)

        ' The endpoint comes from the UPS_TIMEINTRANSIT_URL environment variable when it is set.
        ' The two-argument If falls back to the constant only when the lookup returns Nothing.
        TransitHelpers.PostUpsRequest(objTransactionResult, If(Environment.GetEnvironmentVariable("UPS_TIMEINTRANSIT_URL"), UpsTimeInTransitUrl))

        ' Order matters here. CheckResponseStatus fills the candidate lists and sets IsError for a
        ' failed status or an unresolved postal code. ExtractResponse then returns at once, so
        ' services are parsed only from a reply that passed every status check.
        Me.CheckResponseStatus(objTransactionResult, objTimeInTransitResponse)

        ' The Puerto Rico flag uses an exact, case-sensitive comparison: a consignee country code
        ' of "PR" sets it, while "pr" or " PR" leaves it False. That changes how service codes 01
        ' and 21 are mapped.
        Me.ExtractResponse(objTransactionResult, objTimeInTransitResponse, record.ConsigneeInformation.CountryCode = "PR")


' On error, ExtractPartialResult replaces the local response through its ByRef parameter, so
' fields already parsed are dropped except those it copies. On success, the raw request and reply
' XML are stored and the response is marked successful.
Finish:
        If objTransactionResult.IsError = True Then
            'extract partial result
            Me.ExtractPartialResult(objTransactionResult, objTimeInTransitResponse)
        Else
            objTimeInTransitResponse._requestXml = objTransactionResult.RequestBuilder.ToString
            objTimeInTransitResponse._responseXml = objTransactionResult.XMLResponse.OuterXml
            objTimeInTransitResponse._successful = True
        End If

        Return (objTimeInTransitResponse)
    End Function
    ''' <summary>
    ''' Turns one ServiceSummary node into a detail object. Each optional element is read only when
    ''' present, so absent ones keep the object's defaults. Service/Code is read without that check:
    ''' if it is missing, SelectSingleNode gives Nothing and reading InnerText throws, which the
    ''' caller's Try turns into an extraction error. The CType conversions to Integer and Date also
    ''' throw on text they cannot convert, with the same result.
    ''' </summary>
    Private Function ExtractServiceDetail(ByVal serviceNode As XmlNode) As TimeInTransitDetail
        Dim objTimeInTransitDetail As New TimeInTransitDetail

        ' The disclaimer sits on the parent node, not on the service, so each service detail gets
        ' a copy of the same shared text.
        If serviceNode.ParentNode.SelectNodes("./Disclaimer").Count <> 0 Then
            objTimeInTransitDetail._disclaimerText = TransitHelpers.UnescapeXml(serviceNode.ParentNode.SelectSingleNode("./Disclaimer").InnerText.Trim.ToUpper)
        End If
        objTimeInTransitDetail._serviceCode = serviceNode.SelectSingleNode("./Service/Code").InnerText.Trim.ToUpper
        If serviceNode.SelectNodes("./Service/Description").Count <> 0 Then
            objTimeInTransitDetail._serviceDescription = serviceNode.SelectSingleNode("./Service/Description").InnerText.Trim.ToUpper
        End If

        ' Guaranteed is True only when the code reads Y after trimming and uppercasing, so "y"
        ' also counts. Any other text gives False, and a missing element leaves the default.
        If serviceNode.SelectNodes("./Guaranteed/Code").Count <> 0 Then
            objTimeInTransitDetail._serviceGuaranteed = (serviceNode.SelectSingleNode("./Guaranteed/Code").InnerText.Trim.ToUpper = "Y")
        End If
        If serviceNode.SelectNodes("./EstimatedArrival/BusinessTransitDays").Count <> 0 Then
            objTimeInTransitDetail._businessTransitDays = CType(serviceNode.SelectSingleNode("./EstimatedArrival/BusinessTransitDays").InnerText.Trim, Integer)
        End If
        If serviceNode.SelectNodes("./EstimatedArrival/Time").Count <> 0 Then
            objTimeInTransitDetail._estimatedArrivalTime = serviceNode.SelectSingleNode("./EstimatedArrival/Time").InnerText.Trim
        End If
        If serviceNode.SelectNodes("./EstimatedArrival/Date").Count <> 0 Then
            objTimeInTransitDetail._estimatedArrival = CType(serviceNode.SelectSingleNode("./EstimatedArrival/Date").InnerText.Trim, Date)
        End If

        ' These values go into _nonUsDetails, which this method uses without creating, so
        ' TimeInTransitDetail has to provide that instance itself.
        If serviceNode.SelectNodes("./EstimatedArrival/PickupTime").Count <> 0 Then
            objTimeInTransitDetail._nonUsDetails.PickupTimeText = serviceNode.SelectSingleNode("./EstimatedArrival/PickupTime").InnerText.Trim
        End If
        If serviceNode.SelectNodes("./EstimatedArrival/HolidayCount").Count <> 0 Then
            objTimeInTransitDetail._nonUsDetails.HolidayTally = CType(serviceNode.SelectSingleNode("./EstimatedArrival/HolidayCount").InnerText.Trim, Integer)
        End If
        If serviceNode.SelectNodes("./EstimatedArrival/CustomerCenterCutoff").Count <> 0 Then
            objTimeInTransitDetail._nonUsDetails.CutoffTimeText = serviceNode.SelectSingleNode("./EstimatedArrival/CustomerCenterCutoff").InnerText.Trim
        End If
        If serviceNode.SelectNodes("./EstimatedArrival/DelayCount").Count <> 0 Then
            objTimeInTransitDetail._nonUsDetails.CustomsDelayCounter = CType(serviceNode.SelectSingleNode("./EstimatedArrival/DelayCount").InnerText.Trim, Integer)
        End If
        If serviceNode.SelectNodes("./EstimatedArrival/RestDays").Count <> 0 Then
            objTimeInTransitDetail._nonUsDetails.RestDayCounter = CType(serviceNode.SelectSingleNode("./EstimatedArrival/RestDays").InnerText.Trim, Integer)
        End If
        If serviceNode.SelectNodes("./EstimatedArrival/TotalTransitDays").Count <> 0 Then
            objTimeInTransitDetail._nonUsDetails.TransitDayTotal = CType(serviceNode.SelectSingleNode("./EstimatedArrival/TotalTransitDays").InnerText.Trim, Integer)
        End If
        ' Every service node that reaches this line is marked available; a parse failure above
        ' throws before this point.
        objTimeInTransitDetail._serviceAvailable = True

        Return (objTimeInTransitDetail)
    End Function
    ''' <summary>
    ''' Copies the reply's echoed shipment data and per-service estimates into the response. It does
    ''' nothing when the transaction already carries an error, so it must run after
    ''' CheckResponseStatus. Any exception inside the Try, such as a missing Service/Code or a value
    ''' that fails to parse, becomes a generic extraction error on the transaction. GetTimeInTransit
    ''' then takes the error path, so values parsed before the exception are discarded.
    ''' </summary>
    Private Sub ExtractResponse(ByVal transaction As XmlTransaction, ByVal response As TimeInTransitResponse, ByVal isPuertoRico As Boolean)
        If transaction.IsError = True Then
            Exit Sub
        End If
        Try

            ' Paths starting with // match at any depth. Each read is guarded by a node count, so
            ' absent elements leave the response's defaults.
            If transaction.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitResponse/PickupDate").Count <> 0 Then
                response._pickupDateValue = CType(transaction.XMLResponse.SelectSingleNode("//TimeInTransitResponse/TransitResponse/PickupDate").InnerText.Trim.ToUpper, DateTime)
            End If

            '*SHIP FROM ADDRESS
            Dim objNode As XmlNode
            ' Each echoed address is read only when its AddressArtifactFormat node exists. Each
            ' part is trimmed, uppercased and passed through UnescapeXml.
            objNode = transaction.XMLResponse.SelectSingleNode("//TimeInTransitResponse/TransitResponse/TransitFrom/AddressArtifactFormat")
            If Not IsNothing(objNode) Then
                If objNode.SelectNodes("./PoliticalDivision3").Count <> 0 Then
                    response.ShipFromInformation.TownName = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./PoliticalDivision3").InnerText.Trim.ToUpper)
                End If
                If objNode.SelectNodes("./PoliticalDivision2").Count <> 0 Then
                    response.ShipFromInformation.CityName = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./PoliticalDivision2").InnerText.Trim.ToUpper)
                End If
                If objNode.SelectNodes("./PoliticalDivision1").Count <> 0 Then
                    response.ShipFromInformation.StateProvinceValue = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./PoliticalDivision1").InnerText.Trim.ToUpper)
                End If
                If objNode.SelectNodes("./Country").Count <> 0 Then
                    response.ShipFromInformation.CountryNameValue = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./Country").InnerText.Trim.ToUpper)
                End If
                If objNode.SelectNodes("./CountryCode").Count <> 0 Then
                    response.ShipFromInformation.CountryCodeValue = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./CountryCode").InnerText.Trim.ToUpper)
                End If
                If objNode.SelectNodes("./PostcodePrimaryLow").Count <> 0 Then
                    response.ShipFromInformation.PostalCodeValue = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./PostcodePrimaryLow").InnerText.Trim.ToUpper)
                End If
            End If
            '*CONSIGNEE ADDRESS
            objNode = transaction.XMLResponse.SelectSingleNode("//TimeInTransitResponse/TransitResponse/TransitTo/AddressArtifactFormat")
            If Not IsNothing(objNode) Then
                If objNode.SelectNodes("./PoliticalDivision3").Count <> 0 Then
                    response.ConsigneeInformation.TownName = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./PoliticalDivision3").InnerText.Trim.ToUpper)
                End If
                If objNode.SelectNodes("./PoliticalDivision2").Count <> 0 Then
                    response.ConsigneeInformation.CityName = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./PoliticalDivision2").InnerText.Trim.ToUpper)
                End If
                If objNode.SelectNodes("./PoliticalDivision1").Count <> 0 Then
                    response.ConsigneeInformation.StateProvinceValue = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./PoliticalDivision1").InnerText.Trim.ToUpper)
                End If
                If objNode.SelectNodes("./Country").Count <> 0 Then
                    response.ConsigneeInformation.CountryNameValue = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./Country").InnerText.Trim.ToUpper)
                End If
                If objNode.SelectNodes("./CountryCode").Count <> 0 Then
                    response.ConsigneeInformation.CountryCodeValue = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./CountryCode").InnerText.Trim.ToUpper)
                End If
                If objNode.SelectNodes("./PostcodePrimaryLow").Count <> 0 Then
                    response.ConsigneeInformation.PostalCodeValue = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./PostcodePrimaryLow").InnerText.Trim.ToUpper)
                End If
                ' The residential flag is set by the element's presence alone and is never
                ' cleared, which matches how BuildRequest writes it as an empty element.
                If objNode.SelectNodes("./ResidentialAddressIndicator").Count <> 0 Then
                    response.ConsigneeInformation.ResidentialFlagValue = True
                End If

            End If
            If transaction.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitResponse/DocumentsOnlyIndicator").Count <> 0 Then
                response._documentsOnly = True
            End If
            If transaction.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitResponse/AutoDutyCode").Count <> 0 Then
                response._autoDutyCode = transaction.XMLResponse.SelectSingleNode("//TimeInTransitResponse/TransitResponse/AutoDutyCode").InnerText.Trim.ToUpper
            End If
            If transaction.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitResponse/ShipmentWeight/UnitOfMeasurement/Code").Count <> 0 Then
                ' Enum.Parse is case-sensitive by default, and the text is uppercased first. So
                ' the reply's unit matches only a member whose name is written entirely in
                ' uppercase; any other text throws and ends in the extraction error. The target
                ' type is taken from the field's current value through GetType.
                response._weightUnit = CType([Enum].Parse(response._weightUnit.GetType, transaction.XMLResponse.SelectSingleNode("//TimeInTransitResponse/TransitResponse/ShipmentWeight/UnitOfMeasurement/Code").InnerText.Trim.ToUpper), UPSTimeInTransitService.WeightUnitOfMeasures)
            End If
            If transaction.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitResponse/ShipmentWeight/Weight").Count <> 0 Then
                ' The weight and the amount are parsed with the invariant culture, mirroring how
                ' BuildRequest wrote them, so "12.5" reads as 12.5 whatever the machine culture.
                response._packageWeight = Decimal.Parse(transaction.XMLResponse.SelectSingleNode("//TimeInTransitResponse/TransitResponse/ShipmentWeight/Weight").InnerText.Trim.ToUpper, System.Globalization.CultureInfo.InvariantCulture)
            End If
            If transaction.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitResponse/InvoiceLineTotal/CurrencyCode").Count <> 0 Then
                ' Same parse rule as the weight unit, applied against CurrencyCodes.
                response._currencyCode = CType([Enum].Parse(response._currencyCode.GetType, transaction.XMLResponse.SelectSingleNode("//TimeInTransitResponse/TransitResponse/InvoiceLineTotal/CurrencyCode").InnerText.Trim.ToUpper), UPSTimeInTransitService.CurrencyCodes)
            End If
            If transaction.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitResponse/InvoiceLineTotal/MonetaryValue").Count <> 0 Then
                response._invoiceLineTotal = Decimal.Parse(transaction.XMLResponse.SelectSingleNode("//TimeInTransitResponse/TransitResponse/InvoiceLineTotal/MonetaryValue").InnerText.Trim.ToUpper, System.Globalization.CultureInfo.InvariantCulture)
            End If
            If transaction.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitResponse/Disclaimer").Count <> 0 Then
                response._disclaimer = TransitHelpers.UnescapeXml(transaction.XMLResponse.SelectSingleNode("//TimeInTransitResponse/TransitResponse/Disclaimer").InnerText.Trim.ToUpper)
            End If
            '*SERVICES
            Dim objNodeList As XmlNodeList
            ' Each ServiceSummary is filed under a key chosen from its trimmed, uppercased code.
            ' Several codes share one key, for example 2DA and 02 both give SecondDayAir. A code
            ' with no matching Case is skipped silently, so a reply with an unknown code still
            ' succeeds without that service.
            objNodeList = transaction.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitResponse/ServiceSummary")
            Dim objServiceNode As XmlNode
            Dim strCode As String
            For Each objServiceNode In objNodeList
                strCode = objServiceNode.SelectSingleNode("./Service/Code").InnerText.Trim.ToUpper
                Select Case strCode
                    Case "1DMS"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.NextDayAirEamSaturday, Me.ExtractServiceDetail(objServiceNode))
                    Case "1DAS"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.NextDayAirSaturday, Me.ExtractServiceDetail(objServiceNode))
                    Case "1DM"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.NextDayAirEAM, Me.ExtractServiceDetail(objServiceNode))
                    Case "1DA"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.NextDayAir, Me.ExtractServiceDetail(objServiceNode))
                    Case "1DP"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.NextDayAirSaver, Me.ExtractServiceDetail(objServiceNode))
                    Case "2DM"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.SecondDayAirEAM, Me.ExtractServiceDetail(objServiceNode))
                    Case "2DA", "02"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.SecondDayAir, Me.ExtractServiceDetail(objServiceNode))
                    Case "2DAS"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.SecondDayAirSaturday, Me.ExtractServiceDetail(objServiceNode))
                    Case "3DS", "33"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.ThreeDaySelect, Me.ExtractServiceDetail(objServiceNode))
                    Case "GND"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.Ground, Me.ExtractServiceDetail(objServiceNode))
                    ' Code 01 depends on the destination: with a consignee country code of PR it
                    ' is stored as NextDayAir, otherwise as WorldWideExpress. Code 21 below
                    ' follows the same pattern, giving NextDayAirEAM for PR and
                    ' WorlWideExpressPlus elsewhere.
                    Case "01"
                        If isPuertoRico = True Then
                            response._serviceDetails.Add(TimeInTransitResponse.Services.NextDayAir, Me.ExtractServiceDetail(objServiceNode))
                        Else
                            response._serviceDetails.Add(TimeInTransitResponse.Services.WorldWideExpress, Me.ExtractServiceDetail(objServiceNode))
                        End If
                    Case "03", "08", "25"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.Standard, Me.ExtractServiceDetail(objServiceNode))
                    Case "05", "19"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.WorldWideExpedited, Me.ExtractServiceDetail(objServiceNode))
                    Case "06", "09"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.WorldWideExpress, Me.ExtractServiceDetail(objServiceNode))
                    Case "10", "24"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.Express, Me.ExtractServiceDetail(objServiceNode))
                    Case "18", "20", "26"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.ExpressSaver, Me.ExtractServiceDetail(objServiceNode))
                    Case "21"
                        If isPuertoRico = True Then
                            response._serviceDetails.Add(TimeInTransitResponse.Services.NextDayAirEAM, Me.ExtractServiceDetail(objServiceNode))
                        Else
                            response._serviceDetails.Add(TimeInTransitResponse.Services.WorlWideExpressPlus, Me.ExtractServiceDetail(objServiceNode))
                        End If
                    Case "22", "23"
                        response._serviceDetails.Add(TimeInTransitResponse.Services.ExpressPlus, Me.ExtractServiceDetail(objServiceNode))
                End Select
            Next

        Catch ex As Exception
            ' Every exception in the block yields this one message; the exception's own details
            ' are not kept.
            transaction.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM UPS"
            transaction.IsError = True
        End Try

    End Sub
    ''' <summary>
    ''' Builds a fresh response for the error path and swaps it into the caller's variable through
    ''' ByRef. It keeps only the raw request and reply XML, the error message and code, and the two
    ''' candidate lists that CheckResponseStatus may have filled. Anything else already written to
    ''' the old response, such as a warning message or parsed services, is lost.
    ''' </summary>
    Private Sub ExtractPartialResult(ByVal transaction As XmlTransaction, ByRef response As TimeInTransitResponse)
        Dim objTimeInTransitResponse As New TimeInTransitResponse

        objTimeInTransitResponse._requestXml = transaction.RequestBuilder.ToString
        objTimeInTransitResponse._responseXml = transaction.XMLResponse.OuterXml
        objTimeInTransitResponse._errorMessage = transaction.TransactionErrorMessage
        ' The candidate lists are read from the old response before the swap, which is why they
        ' survive an error while the other fields do not.
        objTimeInTransitResponse._consigneeCandidateList = response.ConsigneeCandidates
        objTimeInTransitResponse._shipFromCandidateList = response.ShipFromCandidates
        objTimeInTransitResponse._errorCode = transaction.TransactionErrorCode

        response = objTimeInTransitResponse
    End Sub
    ''' <summary>
    ''' Decides whether a reply counts as a success and records why it does not. It skips all work
    ''' when an earlier step already set IsError. It sets IsError when the status description is
    ''' missing, when it is not SUCCESS, or when the reply lists candidate addresses for either end.
    ''' The candidate lists and any warning go into the response passed in, where
    ''' ExtractPartialResult later reads the lists.
    ''' </summary>
    Private Sub CheckResponseStatus(ByVal transaction As XmlTransaction, ByVal response As TimeInTransitResponse)
        With transaction
            If .IsError = True Then
                GoTo Finish
            End If

            If .XMLResponse.SelectNodes("//TimeInTransitResponse/Response/ResponseStatusDescription").Count = 0 Then
                .IsError = True
                .TransactionErrorMessage = "RESPONSE STATUS DESCRIPTION NOT FOUND"
                GoTo Finish
            End If
            Dim objNode As XmlNode
            objNode = .XMLResponse.SelectSingleNode("//TimeInTransitResponse/Response/ResponseStatusDescription")
            ' The status text is uppercased but not trimmed, so "Success" passes while " Success"
            ' with padding does not. On failure, the error description and code are copied when
            ' present; without them, IsError is still set but the message stays as it was.
            If objNode.InnerText.ToUpper <> "SUCCESS" Then
                .IsError = True
                If .XMLResponse.SelectNodes("//TimeInTransitResponse/Response/Error/ErrorDescription").Count <> 0 Then
                    .TransactionErrorMessage = .XMLResponse.SelectSingleNode("//TimeInTransitResponse/Response/Error/ErrorDescription").InnerText.Trim.ToUpper
                End If
                If .XMLResponse.SelectNodes("//TimeInTransitResponse/Response/Error/ErrorCode").Count <> 0 Then
                    .TransactionErrorCode = .XMLResponse.SelectSingleNode("//TimeInTransitResponse/Response/Error/ErrorCode").InnerText.Trim
                End If
                GoTo Finish
            End If
            '*success: extract candidates
            If .XMLResponse.SelectNodes("//TimeInTransitResponse/TransitToList").Count <> 0 Then
                .IsError = True
                .TransactionErrorMessage = "FAILED TO RESOLVE CONSIGNEE POSTAL CODE"
                '*extract candidates
                Me.ExtractCandidates(.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitToList/Candidate"), response._consigneeCandidateList)
            End If
            If .XMLResponse.SelectNodes("//TimeInTransitResponse/TransitFromList").Count <> 0 Then
                .IsError = True
                ' The ship-from message is appended with &= rather than assigned. When both lists
                ' are present, the message holds the consignee text followed directly by the
                ' ship-from text.
                .TransactionErrorMessage &= "FAILED TO RESOLVE SHIP FROM POSTAL CODE"
                '*extract candidates
                Me.ExtractCandidates(.XMLResponse.SelectNodes("//TimeInTransitResponse/TransitFromList/Candidate"), response._shipFromCandidateList)
            End If
            ' A warning is kept only when both ErrorSeverity and ErrorDigest exist and the
            ' severity reads WARNING. It is still stored when candidates made this step fail, but
            ' ExtractPartialResult then drops it.
            If (.XMLResponse.SelectNodes("//TimeInTransitResponse/Response/Error/ErrorSeverity").Count <> 0) AndAlso (.XMLResponse.SelectNodes("//TimeInTransitResponse/Response/Error/ErrorDigest").Count <> 0) Then
                If .XMLResponse.SelectSingleNode("//TimeInTransitResponse/Response/Error/ErrorSeverity").InnerText.Trim.ToUpper = "WARNING" Then
                    response._warningMessage = .XMLResponse.SelectSingleNode("//TimeInTransitResponse/Response/Error/ErrorDigest").InnerText.Trim.ToUpper
                End If
            End If
        End With
Finish:
    End Sub
    ''' <summary>
    ''' Replaces the caller's array, passed ByRef, with one candidate per node. A Nothing or empty
    ''' node list leaves the caller's array untouched. ReDim without Preserve discards any earlier
    ''' contents: three nodes give a new array with indices 0 to 2, filled in node order.
    ''' </summary>
    Private Sub ExtractCandidates(ByVal nodes As XmlNodeList, ByRef candidates As TimeInTransitCandidate())
        If IsNothing(nodes) = True Then
            GoTo Finish
        End If
        If nodes.Count = 0 Then
            GoTo Finish
        End If

        ReDim candidates(nodes.Count - 1)

        Dim objTimeInTransitCandidate As TimeInTransitCandidate
        Dim objNode As XmlNode
        Dim i As Integer

        For i = 0 To (nodes.Count - 1)
            objNode = nodes(i)
            objTimeInTransitCandidate = New TimeInTransitCandidate
            '*extract ADDRESS ARTIFACT FORMAT
            If objNode.SelectNodes("./AddressArtifactFormat/PoliticalDivision3").Count <> 0 Then
                objTimeInTransitCandidate._town = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./AddressArtifactFormat/PoliticalDivision3").InnerText.Trim.ToUpper)
            End If
            If objNode.SelectNodes("./AddressArtifactFormat/PoliticalDivision2").Count <> 0 Then
                objTimeInTransitCandidate._city = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./AddressArtifactFormat/PoliticalDivision2").InnerText.Trim.ToUpper)
            End If
            If objNode.SelectNodes("./AddressArtifactFormat/PoliticalDivision1").Count <> 0 Then
                objTimeInTransitCandidate._stateProvince = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./AddressArtifactFormat/PoliticalDivision1").InnerText.Trim.ToUpper)
            End If
            If objNode.SelectNodes("./AddressArtifactFormat/PostcodePrimaryLow").Count <> 0 Then
                objTimeInTransitCandidate._postalCodeRangeLow = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./AddressArtifactFormat/PostcodePrimaryLow").InnerText.Trim.ToUpper)
            End If
            If objNode.SelectNodes("./AddressArtifactFormat/PostcodePrimaryHigh").Count <> 0 Then
                objTimeInTransitCandidate._postalCodeRangeHigh = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./AddressArtifactFormat/PostcodePrimaryHigh").InnerText.Trim.ToUpper)
            End If
            If objNode.SelectNodes("./AddressArtifactFormat/Country").Count <> 0 Then
                objTimeInTransitCandidate._countryName = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./AddressArtifactFormat/Country").InnerText.Trim.ToUpper)
            End If
            If objNode.SelectNodes("./AddressArtifactFormat/CountryCode").Count <> 0 Then
                objTimeInTransitCandidate._countryCode = TransitHelpers.UnescapeXml(objNode.SelectSingleNode("./AddressArtifactFormat/CountryCode").InnerText.Trim.ToUpper)
            End If

            candidates(i) = objTimeInTransitCandidate
        Next
Finish:
    End Sub
End Class
