' Does a COM caller's part: unlocks the service, sets the UPS account, asks for the time in
' transit of one shipment and prints the answer. The server is the one UPS_TIMEINTRANSIT_URL names.
Module Program

    Sub Main(ByVal args As String())
        ' Eight arguments are required. The ninth, the weight, is optional and is set on the
        ' record only when it is given.
        If args.Length < 8 Then
            Console.WriteLine("usage: Example <unlock key> <user id> <password> <access license number> <ship-from country> <ship-from postal code> <consignee country> <consignee postal code> [weight in lbs]")
            Return
        End If
        Dim service As New UPSTimeInTransitService
        ' The result of UnlockComponent is only printed, and the request below is sent either way.
        ' With a refused key the response carries the failure instead, as the tests show with "DLL
        ' HAS NOT BEEN UNLOCKED".
        Console.WriteLine("Unlocked: " & service.UnlockComponent(args(0)))
        service.UPSUserID = args(1)
        service.UPSPassword = args(2)
        service.UPSAccessLicenseNumber = args(3)

        Dim record As New TimeInTransitRecord
        record.ShipFromInformation.CountryCode = args(4)
        record.ShipFromInformation.PostalCode = args(5)
        record.ConsigneeInformation.CountryCode = args(6)
        record.ConsigneeInformation.PostalCode = args(7)
        If args.Length > 8 Then
            ' CDbl reads the text in the current culture, so the decimal separator the user must
            ' type depends on it. Text that is not a number throws here.
            record.ShipmentWeight = CDbl(args(8))
        End If

        Dim response As TimeInTransitResponse = service.TimeInTransitRequest(record)
        Console.WriteLine("Successful: " & response.TransactionSuccessful)
        Console.WriteLine("Error: " & response.TransactionErrorMessage & " " & response.TransactionErrorCode)
        Console.WriteLine("Warning: " & response.TransactionWarningMessage)
        ' Each entry is one service from the answer, keyed by a TimeInTransitResponse.Services
        ' value with a TimeInTransitDetail as its value, which the cast below depends on.
        Dim services As IDictionaryEnumerator = response.TimeInTransitServiceEnumerator
        While services.MoveNext()
            Dim detail As TimeInTransitDetail = CType(services.Value, TimeInTransitDetail)
            Console.WriteLine(services.Key.ToString() & " (" & detail.ServiceDescription & "): " & detail.BusinessTransitDays & " business days, arrives " &
                              detail.EstimatedArrivalDate & " " & detail.EstimatedArrivalDayOfWeek & If(detail.ServiceGuaranteedFlag, ", guaranteed", ""))
        End While
        ' Candidate lists come back when a postal code could not be resolved. The transaction is
        ' then not successful and the enumerator above has nothing to list.
        If response.ConsigneeCandidatesFlag Then
            PrintCandidates("Consignee", response.ConsigneeCandidates)
        End If
        If response.ShipFromCandidatesFlag Then
            PrintCandidates("Ship-from", response.ShipFromCandidates)
        End If
    End Sub

    ''' <summary>
    ''' Prints each candidate as its city, state, country and the low-to-high postal code range it
    ''' stands for.
    ''' </summary>
    Private Sub PrintCandidates(ByVal side As String, ByVal candidates As TimeInTransitCandidate())
        For Each candidate As TimeInTransitCandidate In candidates
            Console.WriteLine(side & " candidate: " & candidate.City & " " & candidate.StateProvince & " " & candidate.CountryCode & " " &
                              candidate.PostalCodeRangeLow & "-" & candidate.PostalCodeRangeHigh)
        Next
    End Sub

End Module
