Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' Class that contains the Proxy server information.  If Enabled is 
''' set to false, then the UPS WebTools server will connect directly
''' </summary>
''' <remarks></remarks>
Friend Class ProxySettings
    Private _proxyEnabled As Boolean = False
    Private _proxyID As String = ""
    Private _proxyPassword As String = ""
    Private _proxyDomain As String = ""
    Private _proxyAddress As String = ""
    Private _proxyPort As Integer = 0
    ''' <exclude/>
    Friend Function ValidateProxy(ByRef ErrorMessage As String) As Boolean
        ' A disabled proxy always validates. Domain and port are never required.
        If _proxyEnabled = False Then
            Return True
        End If
        If _proxyID = "" Then
            ErrorMessage = "Proxy ID is required when proxy is enabled"
        ElseIf _proxyPassword = "" Then
            ErrorMessage = "Proxy Password is required when proxy is enabled"
        ElseIf _proxyAddress = "" Then
            ErrorMessage = "Proxy Address is required"
        Else
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Sets the port of the proxy server.  If ProxyPort is 0, 
    ''' then the default port of the proxy address is used.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Property ProxyPort() As Integer
        Get
            Return _proxyPort
        End Get
        Set(ByVal Value As Integer)

            ' Negative ports are ignored and the previous value is kept.
            If Not IsNothing(Value) AndAlso Value >= 0 Then
                _proxyPort = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sets the proxy address of the proxy server.  If ProxyAddress is 
    ''' not set, then the Proxy object has no effect.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property ProxyAddress() As String
        Get
            Return _proxyAddress
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _proxyAddress = Value.Trim
            End If

        End Set
    End Property
    ''' <summary>
    ''' Sets the Windows NT Domain that publishes the proxy server.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>If the proxy server is not published in a Windows Domain, then this value can safely be set to "".</remarks>
    Public Property ProxyDomain() As String
        Get
            Return _proxyDomain
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _proxyDomain = Value.Trim
            End If

        End Set
    End Property
    ''' <summary>
    ''' Sets the password of the proxy server is proxy control is enabled.
    ''' </summary>
    ''' <value>String.</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property ProxyPassword() As String
        Get
            Return _proxyPassword
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _proxyPassword = Value.Trim
            End If

        End Set
    End Property
    ''' <summary>
    ''' Set the username required to log into the proxy server if proxy control is enabled.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>Contactyour system administrator to determine whether the proxy server requires a username and password for access.</remarks>
    Public Property ProxyID() As String
        Get
            Return _proxyID
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _proxyID = Value.Trim
            End If
        End Set
    End Property
    ''' <summary>
    ''' Determines whether IP traffic will be routed through a proxy server.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>When proxy control is enabled, the server passes all IP communication through the specified proxy server.  This is required for many company's whose internal networks are not visible to the external internet.</remarks>
    Public Property ProxyEnabled() As Boolean
        Get
            Return _proxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _proxyEnabled = Value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Module-level fields are shared by every request in the process, so changing _proxySettings or
''' _requestTimeout affects all later sends.
''' </summary>
Friend Module TransitHelpers
    'Private Constants containing the regular expressions
    'used to verify the data elements.
    Private Const Zip5TotalCharRegEx As String = "^(\d{5})(?x)"
    ''' <summary>
    ''' Anchored at both ends, so only a string of exactly nine digits matches. "123-45-6789" does
    ''' not.
    ''' </summary>
    Private Const tin_RegEx As String = "^(\d{9})(?x)$"
    Private Const Zip4TotalCharRegEx As String = "^(\d{4})(?x)$"
    Private Const Zip5Zip4TotalCharRegEx As String = "^(\d{5})-(\d{4})(?x)$"
    ''' <summary>
    ''' Not anchored, so the pattern can match inside a longer string. The Get helper returns the
    ''' first address-like part, and the Is helper accepts any string that contains one.
    ''' </summary>
    Private Const Email_RegEx As String = "[A-Z0-9._%-]+@[A-Z0-9._%-]+\.[A-Z]{2,4}"
    Private Const Tel_RegEx As String = "^(\d{10})(?x)$"

    Private mRegEx As Regex

    Friend _proxySettings As ProxySettings = New ProxySettings
    '''<exclude/>
    Friend _requestTimeout As Integer = 60000
    'Formats a date as MMyyyy
    Friend Function FormatMonthYear(ByVal ExprDate As DateTime) As String
        If IsNothing(ExprDate) Then
            Return ""
        End If
        ' VB Format with a custom pattern: month 3 gives "03" followed by the four-digit year.
        Return Format(ExprDate, "MMyyyy")
    End Function

    'Formats a date as yyyyMMdd
    Friend Function FormatCompactDate(ByVal RateDate As Date) As String
        If IsNothing(RateDate) Then
            Return ""
        End If
        Return Format(RateDate, "yyyyMMdd")
    End Function

    Friend Function ExtractDigits(ByVal TelephoneNumber As String) As String
        'Strips non numerical characters from a string.  This function
        'is an internal function which helps to process user input.
        'Telephone numbers are very often input with dashes,
        'periods, etc.  This removes all non numerical characters in the string.
        Dim count As Integer
        Dim cleaneddata As String = ""
        If IsNothing(TelephoneNumber) Then
            Return ""
        End If
        ' Keeps only characters that Char.IsDigit accepts, so "(555) 123-4567" becomes
        ' "5551234567". Char.IsDigit also accepts non-Latin decimal digits.
        For count = 0 To TelephoneNumber.Length - 1
            If Char.IsDigit(TelephoneNumber.Chars(count)) Then
                cleaneddata = cleaneddata & TelephoneNumber.Chars(count)
            End If
        Next
        Return cleaneddata
    End Function

    'Verifies if the value is a ten digit number
    Friend Function IsTenDigitNumber(ByVal TelephoneNumber As String) As Boolean
        ' Requires exactly ten digits with nothing else, so run ExtractDigits first on formatted
        ' input. Regex throws ArgumentNullException for Nothing, as it does in the other pattern
        ' helpers here.
        Return Regex.IsMatch(TelephoneNumber, Tel_RegEx)
    End Function

    'Gets the email address matched by the regular expression.
    ''' <exclude/>
    Friend Function GetValidEmailAddress(ByVal EmailAddress As String) As String
        Dim match As Capture

        match = Regex.Match(EmailAddress, Email_RegEx, RegexOptions.IgnoreCase)

        Return match.ToString
    End Function

    'Verifies if the email address is in a valid format.
    Friend Function IsValidEmailAddress(ByVal EmailAddress As String) As Boolean
        Return Regex.IsMatch(EmailAddress, Email_RegEx, RegexOptions.IgnoreCase)
    End Function

    'Gets the nine digit number matched by the regular expression.
    Friend Function GetValidSSNZip(ByVal SSN9_Zip As String) As String
        Dim match As Capture

        match = Regex.Match(SSN9_Zip, tin_RegEx)

        Return match.ToString
    End Function

    'Verifies if the value is a nine digit number.
    Friend Function IsValidSSNZip(ByVal SSN9_Zip As String) As Boolean
        Return Regex.IsMatch(SSN9_Zip, tin_RegEx)
    End Function

    'Gets the zip+4 matched by the regular expression.
    Friend Function GetValidZip5Zip4(ByVal Zip5_Zip4 As String) As String
        Dim match As Capture

        match = Regex.Match(Zip5_Zip4, Zip5Zip4TotalCharRegEx)

        Return match.ToString
    End Function

    'Verifies if the zip+4 is in a valid format.
    Friend Function IsValidZip5Zip4(ByVal Zip5_Zip4 As String) As Boolean
        Return Regex.IsMatch(Zip5_Zip4, Zip5Zip4TotalCharRegEx)
    End Function

    'Verifies if the value starts with a five digit zip code.
    ''' <exclude/>
    Friend Function IsValidZip5(ByVal Zip5 As String) As Boolean
        ' The five-digit pattern has no end anchor, so "12345-6789" and "12345abc" both match.
        ' GetValidZip5 then returns just "12345".
        Return Regex.IsMatch(Zip5, Zip5TotalCharRegEx)
    End Function

    'Gets the five digit zip code at the start of the value.
    ''' <exclude/>
    Friend Function GetValidZip5(ByVal Zip5 As String) As String
        Dim match As Capture

        match = Regex.Match(Zip5, Zip5TotalCharRegEx)

        Return match.ToString
    End Function

    'Gets the four digit zip extension matched by the regular expression.
    Friend Function GetValidZip4(ByVal Zip4 As String) As String
        Dim match As Capture

        match = Regex.Match(Zip4, Zip4TotalCharRegEx)
        Return match.ToString
    End Function

    'Verifies if a ZIP4 only value is in a valid format.
    Friend Function IsValidZip4(ByVal Zip4 As String) As Boolean
        Return Regex.IsMatch(Zip4, Zip4TotalCharRegEx)
    End Function

    'Sends the request URL in the request builder with GET and loads the XML response
    Friend Sub SendGetRequest(ByVal transaction As XmlTransaction)
        ' A transaction already marked as an error is passed through without a request, so an
        ' earlier failure is kept along with its message.
        If Not transaction.IsError Then
            Try
                Dim credentials As NetworkCredential
                Dim request As WebRequest = WebRequest.Create(transaction.RequestBuilder.ToString())
                request.Timeout = _requestTimeout
                Dim proxyServer As WebProxy
                If _proxySettings.ProxyEnabled Then
                    ' The domain is passed only when it is set. A blank ProxyDomain uses the
                    ' two-argument credential.
                    If _proxySettings.ProxyDomain <> "" Then
                        credentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword, _proxySettings.ProxyDomain)
                    Else
                        credentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword)
                    End If
                    ' Port 0 means no port is given, and WebProxy uses the address as written.
                    If _proxySettings.ProxyPort <> 0 Then
                        proxyServer = New WebProxy(_proxySettings.ProxyAddress, _proxySettings.ProxyPort)
                    Else
                        proxyServer = New WebProxy(_proxySettings.ProxyAddress)
                    End If
                    proxyServer.Credentials = credentials
                    request.Proxy = proxyServer
                End If
                Dim reader As StreamReader = New StreamReader(request.GetResponse().GetResponseStream())
                Dim responseText As String = reader.ReadToEnd()
                reader.Close()
                ' Clearing the resolver keeps LoadXml from fetching external DTDs or entities
                ' named in the response.
                transaction.XMLResponse.XmlResolver = Nothing
                transaction.XMLResponse.LoadXml(responseText)
            Catch ex As Exception
                ' Any failure, including a timeout or malformed XML, sets IsError and leaves an
                ' empty document, so callers never see a partly loaded response.
                transaction.IsError = True
                transaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH USPS"
                transaction.XMLResponse = New XmlDocument()
            End Try
        End If
    End Sub

    'Posts the XML in the request builder to the UPS server and loads the XML response
    Friend Sub PostUpsRequest(ByVal transaction As XmlTransaction, ByVal url As String)
        If Not transaction.IsError Then
            Try
                Dim credentials As NetworkCredential
                Dim request As WebRequest = WebRequest.Create(url)
                request.Timeout = _requestTimeout
                request.Method = "POST"
                ' A StreamWriter over a stream writes UTF-8 without a byte order mark, so this
                ' byte count matches what is written. A different writer encoding would make
                ' ContentLength wrong.
                request.ContentLength = System.Text.Encoding.UTF8.GetByteCount(transaction.RequestBuilder.ToString())
                request.ContentType = "application/x-www-form-urlencoded"
                Dim writer As StreamWriter
                Dim proxyServer As WebProxy
                If _proxySettings.ProxyEnabled Then
                    If _proxySettings.ProxyDomain <> "" Then
                        credentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword, _proxySettings.ProxyDomain)
                    Else
                        credentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword)
                    End If
                    If _proxySettings.ProxyPort <> 0 Then
                        proxyServer = New WebProxy(_proxySettings.ProxyAddress, _proxySettings.ProxyPort)
                    Else
                        proxyServer = New WebProxy(_proxySettings.ProxyAddress)
                    End If
                    proxyServer.Credentials = credentials
                    request.Proxy = proxyServer
                End If
                ' ContentLength and the proxy must be set before GetRequestStream opens the
                ' connection.
                writer = New StreamWriter(request.GetRequestStream())
                writer.Write(transaction.RequestBuilder.ToString())
                writer.Close()
                Dim reader As StreamReader = New StreamReader(request.GetResponse().GetResponseStream())
                Dim responseText As String = reader.ReadToEnd()
                reader.Close()
                transaction.XMLResponse.XmlResolver = Nothing
                transaction.XMLResponse.LoadXml(responseText)
            Catch ex As Exception
                transaction.IsError = True
                transaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH UPS"
                transaction.XMLResponse = New XmlDocument()
            End Try
        End If
    End Sub

    'Posts the XML in the request builder to the DHL server and loads the XML response
    Friend Sub PostDhlRequest(ByVal transaction As XmlTransaction, ByVal url As String)
        If Not transaction.IsError Then
            Try
                Dim credentials As NetworkCredential
                Dim request As WebRequest = WebRequest.Create(url)
                request.Timeout = _requestTimeout
                request.Method = "POST"
                request.ContentLength = System.Text.Encoding.UTF8.GetByteCount(transaction.RequestBuilder.ToString())
                request.ContentType = "application/x-www-form-urlencoded"
                Dim writer As StreamWriter
                Dim proxyServer As WebProxy
                If _proxySettings.ProxyEnabled Then
                    If _proxySettings.ProxyDomain <> "" Then
                        credentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword, _proxySettings.ProxyDomain)
                    Else
                        credentials = New NetworkCredential(_proxySettings.ProxyID, _proxySettings.ProxyPassword)
                    End If
                    If _proxySettings.ProxyPort <> 0 Then
                        proxyServer = New WebProxy(_proxySettings.ProxyAddress, _proxySettings.ProxyPort)
                    Else
                        proxyServer = New WebProxy(_proxySettings.ProxyAddress)
                    End If
                    proxyServer.Credentials = credentials
                    request.Proxy = proxyServer
                End If
                writer = New StreamWriter(request.GetRequestStream())
                writer.Write(transaction.RequestBuilder.ToString())
                writer.Close()
                Dim reader As StreamReader = New StreamReader(request.GetResponse().GetResponseStream())
                Dim responseText As String = reader.ReadToEnd()
                reader.Close()
                transaction.XMLResponse.XmlResolver = Nothing
                transaction.XMLResponse.LoadXml(responseText)
            Catch ex As Exception
                transaction.IsError = True
                transaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH DHL"
                transaction.XMLResponse = New XmlDocument()
            End Try
        End If
    End Sub

    'Returns the major and minor product version of this assembly
    Friend Function GetAssemblyVersion() As String
        Dim verinfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' Only the first two parts of the product version are used, joined with a dot.
        Return verinfo.ProductMajorPart & "." & verinfo.ProductMinorPart

    End Function

    'Converts an XML encoded string back to plain text.
    ''' <exclude/>
    Friend Function UnescapeXml(ByVal convert As String) As String
        If IsNothing(convert) Then
            Return ""
        End If
        ' Only the five predefined entities are decoded, and numeric character references are left
        ' as they are. Nothing gives an empty string.
        convert = convert.Replace("&lt;", "<")
        convert = convert.Replace("&gt;", ">")
        convert = convert.Replace("&apos;", "'")
        convert = convert.Replace("&quot;", """")
        convert = convert.Replace("&amp;", "&")
        Return convert


    End Function

    Friend Sub SanitizeText(ByRef text As String)
        'Cleans either user entry or response value of special chars
        'so that the relevant fields can be passed to the server or passed
        'back to the user in a response cleanly.
        If Not IsNothing(text) Then
            ' & becomes a space rather than vanishing, so the words it joined stay apart. For
            ' example, "A&B<c>" becomes "A Bc".
            text = text.Replace("&", " ")
            text = text.Replace("<", "")
            text = text.Replace(">", "")
        End If
    End Sub

    ''' <exclude/>
    Friend Sub SanitizeTextValue(ByRef text As String)
        'Cleans either user entry or response value of special chars
        'so that the relevant fields can be passed to the server or passed
        'back to the user in a response cleanly.
        If Not IsNothing(text) Then
            text = text.Replace("&", " ")
            text = text.Replace("<", "")
            text = text.Replace(">", "")
        End If

    End Sub

    Friend Sub EscapeXml(ByRef text As String)
        'Encodes the XML special characters of a value
        'so that it can be placed in an XML request.
        If Not IsNothing(text) Then
            ' & must be replaced first. Doing it later would turn the &lt; and similar entities
            ' produced below into &amp;lt;.
            text = text.Replace("&", "&amp;")
            text = text.Replace("<", "&lt;")
            text = text.Replace(">", "&gt;")
            text = text.Replace("'", "&apos;")
            text = text.Replace("""", "&quot;")

        End If

    End Sub
End Module
