''' <summary>
''' Class encapsulating UPS license key elements.  
''' </summary>
''' <remarks></remarks>
Friend Class UpsCredentials
    'UPS User ID
    Private _upsUserID As String = ""
    'UPS Access License Number
    Private _upsAccessLicenseNumber As String = ""
    'UPS Password
    Private _upsPassword As String = ""
    'Escapes the license elements for XML and checks that none of them is empty
    Friend Function ValidateCredentials(ByRef error_message As String) As Boolean

        ' The fields are escaped in place, so after this call the three properties return the
        ' XML-escaped form. For example, a password containing & reads back with &amp;.
        TransitHelpers.EscapeXml(_upsUserID)
        TransitHelpers.EscapeXml(_upsPassword)
        TransitHelpers.EscapeXml(_upsAccessLicenseNumber)

        ' Checks run in this order and only the first empty value is reported. error_message is
        ' left untouched when all three values are present.
        If _upsUserID = "" Then
            error_message = "INVALID UPS USER ID IN LICENSE OBJECT"
        ElseIf _upsAccessLicenseNumber = "" Then
            error_message = "INVALID UPS ACCESS LICENSE NUMBER IN LICENSE OBJECT"
        ElseIf _upsPassword = "" Then
            error_message = "INVALID UPS PASSWORD IN LICENSE OBJECT"
        Else
            Return True
        End If

        Return False
    End Function
    Public Property UPSPassword() As String
        Get
            Return _upsPassword
        End Get
        Set(ByVal Value As String)
            ' Nothing is ignored and the previous value is kept. Other values are stored trimmed,
            ' so a value of spaces only fails validation as empty.
            If Not IsNothing(Value) Then
                _upsPassword = Value.Trim
            End If
        End Set
    End Property
    ''' <summary>
    ''' UPS Access License Number for the UPS Shipper.  The account is located on ups.com and the license number can be obatined on the UPS Online Tools website.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>To properly create a UPS Access License Number, a shipping account must be created with UPS.</remarks>
    Public Property UPSAccessLicenseNumber() As String
        Get
            Return _upsAccessLicenseNumber
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _upsAccessLicenseNumber = Value.Trim
            End If
        End Set
    End Property
    ''' <summary>
    ''' UserID used to access to UPS Private and Public rates site, mytracking.ups.com and other UPS online tool sites.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>To properly create a UPS Access License Number, a shipping account must be created with UPS.  Then access should be requested to the UPS Online Tool sites.</remarks>
    Public Property UPSUserID() As String
        Get
            Return _upsUserID
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _upsUserID = Value.Trim
            End If
        End Set
    End Property
End Class
'Encapsulates the request and the response of a single XML transaction
Friend Class XmlTransaction
    'Hold the error string
    Private _transactionErrorMessage As String = ""
    'Shows that the transaction has failed
    Private _isError As Boolean = False
    'XML Response for the specific transaction
    Private _xmlResponse As Xml.XmlDocument = New Xml.XmlDocument()
    'Captures the error code for the transaction
    Private _transactionErrorCode As String = ""

    Public Property TransactionErrorCode() As String
        Get
            Return _transactionErrorCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                _transactionErrorCode = Value.Trim
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets a descriptive reason why a response may have failed for a request.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>Uses ToUpper() method of class System.String to convert the value set to all uppercase.</remarks>
    Public Property TransactionErrorMessage() As String
        Get
            Return _transactionErrorMessage
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' Stored trimmed and upper-cased, so callers comparing against a message must use
                ' the upper-case text.
                _transactionErrorMessage = Value.Trim.ToUpper
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the XML document returned by the server for the request.
    ''' </summary>
    ''' <value>XmlDocument</value>
    ''' <returns>XmlDocument</returns>
    ''' <remarks></remarks>
    Public Property XMLResponse() As Xml.XmlDocument
        Get
            Return _xmlResponse
        End Get
        Set(ByVal Value As System.Xml.XmlDocument)
            ' Nothing is ignored, so XMLResponse never returns Nothing and the send routines can
            ' load into it directly.
            If Not IsNothing(Value) Then
                _xmlResponse = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets a value indicating the the communication between the requester object and the online tools server failed.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>When set to true, a developer should capture a descriptive error reason in the TransactionErrorMessage property.</remarks>
    Public Property IsError() As Boolean
        Get
            Return _isError
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _isError = Value
            End If
        End Set
    End Property
    'Gets or sets XML Stringbuilder used to build the XML request
    Public Property RequestBuilder() As System.Text.StringBuilder
        Get
            Return _requestBuilder
        End Get
        Set(ByVal Value As System.Text.StringBuilder)
            ' Unlike the other setters this one accepts Nothing. A later send then fails inside
            ' its Try block and marks the transaction as an error.
            _requestBuilder = Value
        End Set
    End Property
    'Hold XML Stringbuilder that contains the XML Document to send
    Private _requestBuilder As System.Text.StringBuilder = New System.Text.StringBuilder()
End Class
