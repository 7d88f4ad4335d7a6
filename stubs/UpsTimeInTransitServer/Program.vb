' A stand-in for the UPS time-in-transit server, which can't be had here; the carrier's server is
' not rebuilt. It listens on a loopback prefix, accepts only the account it was started with, and
' computes each answer from the request it is sent: postal code candidates for US codes that are
' not five digits, transit days and arrival dates counted over business days, and a warning for a
' pickup on a weekend.
Public Module Server

    Sub Main(ByVal args As String())
        If args.Length < 4 Then
            Console.WriteLine("usage: UpsTimeInTransitServer <prefix, e.g. http://127.0.0.1:8765/> <access license number> <user id> <password>")
            Return
        End If
        Start(args(0), args(1), args(2), args(3))
        Console.WriteLine("UPS time-in-transit stand-in listening on " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts answering on the prefix in the background; stop the listener that it returns to end.
    ''' </summary>
    Public Function Start(ByVal prefix As String, ByVal accessLicenseNumber As String, ByVal userId As String, ByVal password As String) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim worker As New Threading.Thread(Sub() Serve(listener, {accessLicenseNumber, userId, password}))
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Sub Serve(ByVal listener As HttpListener, ByVal account As String())
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim body As String
            Using reader As New IO.StreamReader(context.Request.InputStream)
                body = reader.ReadToEnd()
            End Using
            Dim reply As Byte() = Encoding.UTF8.GetBytes(Answer(body, account).ToString())
            context.Response.ContentType = "text/xml"
            context.Response.OutputStream.Write(reply, 0, reply.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Answer(ByVal body As String, ByVal account As String()) As XElement
        Dim access, request As XElement
        Try
            ' The body is the access document and the request document back to back.
            Dim second As Integer = body.IndexOf("<?xml", 1)
            access = XElement.Parse(body.Substring(0, second))
            request = XElement.Parse(body.Substring(second))
        Catch ex As Exception
            Return Failure("10001", "The XML document is not well formed.")
        End Try
        If access.<AccessLicenseNumber>.Value <> account(0) OrElse access.<UserId>.Value <> account(1) OrElse access.<Password>.Value <> account(2) Then
            Return Failure("250002", "Invalid Authentication Information.")
        End If

        Dim from As XElement = request.<TransitFrom>.<AddressArtifactFormat>.Single()
        Dim [to] As XElement = request.<TransitTo>.<AddressArtifactFormat>.Single()
        Dim fromRegion, toRegion As RegionInfo
        Try
            fromRegion = New RegionInfo(from.<CountryCode>.Value)
            toRegion = New RegionInfo([to].<CountryCode>.Value)
        Catch ex As ArgumentException
            Return Failure("270011", "Invalid country code.")
        End Try

        Dim maximum As Integer = CInt(request.<MaximumListSize>.Value)
        Dim toList As XElement = Candidates([to], toRegion, "TransitToList", maximum)
        Dim fromList As XElement = Candidates(from, fromRegion, "TransitFromList", maximum)
        If toList IsNot Nothing OrElse fromList IsNot Nothing Then
            Return Success(Nothing, toList, fromList)
        End If

        Dim pickup As Date = Date.ParseExact(request.<PickupDate>.Value, "yyyyMMdd", CultureInfo.InvariantCulture)
        Dim start As Date = pickup
        While IsWeekend(start)
            start = start.AddDays(1)
        End While
        Dim warning As XElement = Nothing
        If start <> pickup Then
            warning = <Error>
                          <ErrorSeverity>Warning</ErrorSeverity>
                          <ErrorDigest>The pickup date falls on a weekend; transit is counted from <%= start.ToString("yyyy-MM-dd") %>.</ErrorDigest>
                      </Error>
        End If

        Dim international As Boolean = Not (fromRegion.Name = "US" AndAlso toRegion.Name = "US")
        Dim documentsOnly As Boolean = request.<DocumentsOnlyIndicator>.Any()
        ' Goods that cross a border wait a day in customs; documents do not.
        Dim customsDays As Integer = If(international AndAlso Not documentsOnly, 1, 0)
        Dim services As (Code As String, Description As String, Days As Integer, Time As String)()
        If international Then
            services = {("01", "UPS Worldwide Express", 2 + customsDays, "10:30:00"),
                        ("05", "UPS Worldwide Expedited", 5 + customsDays, "23:00:00"),
                        ("21", "UPS Worldwide Express Plus", 2 + customsDays, "08:00:00")}
        Else
            ' Ground takes a day more for each step between the first digits of the two ZIP codes.
            Dim distance As Integer = Math.Abs(CInt(from.<PostcodePrimaryLow>.Value.Substring(0, 1)) - CInt([to].<PostcodePrimaryLow>.Value.Substring(0, 1)))
            services = {("GND", "UPS Ground", Math.Min(5, 1 + distance), "23:00:00"),
                        ("3DS", "UPS Three-Day Select", 3, "23:00:00"),
                        ("2DA", "UPS Second Day Air", 2, "23:00:00"),
                        ("1DA", "UPS Next Day Air", 1, "10:30:00"),
                        ("1DP", "UPS Next Day Air Saver", 1, "15:00:00"),
                        ("1DM", "UPS Next Day Air Early A.M.", 1, "08:00:00")}
        End If

        Dim transit As XElement = <TransitResponse>
                                      <PickupDate><%= pickup.ToString("yyyy-MM-dd") %></PickupDate>
                                      <TransitFrom><%= Echo(from, fromRegion) %></TransitFrom>
                                      <TransitTo><%= Echo([to], toRegion) %></TransitTo>
                                      <%= request.<ShipmentWeight> %>
                                      <%= request.<InvoiceLineTotal> %>
                                      <%= request.<DocumentsOnlyIndicator> %>
                                      <Disclaimer>Guaranteed services are guaranteed for the transportation charges only.</Disclaimer>
                                  </TransitResponse>
        If fromRegion.Name <> toRegion.Name Then
            transit.Add(<AutoDutyCode><%= If(documentsOnly, "02", "01") %></AutoDutyCode>)
        End If
        For Each service In services
            Dim arrival As Date = start
            For day As Integer = 1 To service.Days
                Do
                    arrival = arrival.AddDays(1)
                Loop While IsWeekend(arrival)
            Next
            Dim estimate As XElement = <EstimatedArrival>
                                           <BusinessTransitDays><%= service.Days %></BusinessTransitDays>
                                           <Time><%= service.Time %></Time>
                                           <Date><%= arrival.ToString("yyyy-MM-dd") %></Date>
                                       </EstimatedArrival>
            If international Then
                Dim total As Integer = (arrival - start).Days
                ' HolidayCount is always 0 here, and IsWeekend skips only Saturdays and Sundays.
                ' This server therefore never counts holidays in transit days or arrival dates,
                ' whereas the UPS service reports the holidays it counted in this element.
                estimate.Add(<TotalTransitDays><%= total %></TotalTransitDays>,
                             <RestDays><%= total - service.Days %></RestDays>,
                             <HolidayCount>0</HolidayCount>,
                             <DelayCount><%= customsDays %></DelayCount>,
                             <PickupTime>17:00:00</PickupTime>,
                             <CustomerCenterCutoff>19:00:00</CustomerCenterCutoff>)
            End If
            transit.Add(<ServiceSummary>
                            <Service><Code><%= service.Code %></Code><Description><%= service.Description %></Description></Service>
                            <Guaranteed><Code><%= If(service.Code = "GND", "N", "Y") %></Code></Guaranteed>
                            <%= estimate %>
                        </ServiceSummary>)
        Next
        Return Success(warning, transit)
    End Function

    ''' <summary>
    ''' A US postal code that is not five digits can't be resolved: one candidate range for each
    ''' digit that may follow the digits given, at most maximum of them. Other codes give Nothing.
    ''' </summary>
    Private Function Candidates(ByVal address As XElement, ByVal region As RegionInfo, ByVal listName As String, ByVal maximum As Integer) As XElement
        Dim code As String = address.<PostcodePrimaryLow>.Value
        If region.Name <> "US" OrElse Text.RegularExpressions.Regex.IsMatch(code, "^\d{5}$") Then
            Return Nothing
        End If
        Dim known As New String(code.Where(Function(c) Char.IsDigit(c)).Take(4).ToArray())
        Dim list As New XElement(listName)
        For digit As Integer = 0 To Math.Min(9, maximum - 1)
            list.Add(<Candidate>
                         <AddressArtifactFormat>
                             <%= address.<PoliticalDivision2> %>
                             <%= address.<PoliticalDivision1> %>
                             <Country><%= region.EnglishName %></Country>
                             <CountryCode><%= region.Name %></CountryCode>
                             <PostcodePrimaryLow><%= (known & digit).PadRight(5, "0"c) %></PostcodePrimaryLow>
                             <PostcodePrimaryHigh><%= (known & digit).PadRight(5, "9"c) %></PostcodePrimaryHigh>
                         </AddressArtifactFormat>
                     </Candidate>)
        Next
        Return list
    End Function

    ''' <summary>
    ''' The address as it was sent, with the country's name added.
    ''' </summary>
    Private Function Echo(ByVal address As XElement, ByVal region As RegionInfo) As XElement
        Dim copy As New XElement(address)
        copy.Add(<Country><%= region.EnglishName %></Country>)
        Return copy
    End Function

    Private Function IsWeekend(ByVal day As Date) As Boolean
        Return day.DayOfWeek = DayOfWeek.Saturday OrElse day.DayOfWeek = DayOfWeek.Sunday
    End Function

    Private Function Success(ByVal warning As XElement, ByVal ParamArray content As XElement()) As XElement
        Return <TimeInTransitResponse>
                   <Response>
                       <ResponseStatusCode>1</ResponseStatusCode>
                       <ResponseStatusDescription>Success</ResponseStatusDescription>
                       <%= warning %>
                   </Response>
                   <%= content %>
               </TimeInTransitResponse>
    End Function

    Private Function Failure(ByVal code As String, ByVal description As String) As XElement
        Return <TimeInTransitResponse>
                   <Response>
                       <ResponseStatusCode>0</ResponseStatusCode>
                       <ResponseStatusDescription>Failure</ResponseStatusDescription>
                       <Error>
                           <ErrorSeverity>Hard</ErrorSeverity>
                           <ErrorCode><%= code %></ErrorCode>
                           <ErrorDescription><%= description %></ErrorDescription>
                       </Error>
                   </Response>
               </TimeInTransitResponse>
    End Function

End Module
