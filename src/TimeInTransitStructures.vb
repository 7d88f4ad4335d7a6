''' <summary>
''' Class encapsulating UPS license key elements.  
''' </summary>
''' <remarks></remarks>
Friend Class UpsCredentials
    'UPS User ID
    Private format_UPSUserID As String = ""
    'UPS Access License Number
    Private format_UPSAccessLicenseNumber As String = ""
    'UPS Password
    Private format_UPSPassword As String = ""
    'Escapes the license elements for XML and checks that none of them is empty
    Friend Function ValidateCredentials(ByRef error_message As String) As Boolean

        ' The fields are escaped in place, so after this call the three properties return the
        ' XML-escaped form. For example, a password containing & reads back with &amp;.
        TransitHelpers.EscapeXml(format_UPSUserID)
        TransitHelpers.EscapeXml(format_UPSPassword)
        TransitHelpers.EscapeXml(format_UPSAccessLicenseNumber)

        ' Checks run in this order and only the first empty value is reported. error_message is
        ' left untouched when all three values are present.
        If format_UPSUserID = "" Then
            error_message = "INVALID UPS USER ID IN LICENSE OBJECT"
        ElseIf format_UPSAccessLicenseNumber = "" Then
            error_message = "INVALID UPS ACCESS LICENSE NUMBER IN LICENSE OBJECT"
        ElseIf format_UPSPassword = "" Then
            error_message = "INVALID UPS PASSWORD IN LICENSE OBJECT"
        Else
            Return True
        End If

        Return False
    End Function
    Public Property UPSPassword() As String
        Get
            Return format_UPSPassword
        End Get
        Set(ByVal Value As String)
            ' Nothing is ignored and the previous value is kept. Other values are stored trimmed,
            ' so a value of spaces only fails validation as empty.
            If Not IsNothing(Value) Then
                format_UPSPassword = Value.Trim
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
            Return format_UPSAccessLicenseNumber
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                format_UPSAccessLicenseNumber = Value.Trim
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
            Return format_UPSUserID
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                format_UPSUserID = Value.Trim
            End If
        End Set
    End Property
End Class
'Encapsulates the request and the response of a single XML transaction
Friend Class XmlTransaction
    'Hold the error string
    Private format_TransactionErrorMessage As String = ""
    'Shows that the transaction has failed
    Private format_IsError As Boolean = False
    'XML Response for the specific transaction
    Private format_XMLResponse As Xml.XmlDocument = New Xml.XmlDocument()
    'Captures the error code for the transaction
    Private format_TransactionErrorCode As String = ""

    Public Property TransactionErrorCode() As String
        Get
            Return format_TransactionErrorCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                format_TransactionErrorCode = Value.Trim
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
            Return format_TransactionErrorMessage
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' Stored trimmed and upper-cased, so callers comparing against a message must use
                ' the upper-case text.
                format_TransactionErrorMessage = Value.Trim.ToUpper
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
            Return format_XMLResponse
        End Get
        Set(ByVal Value As System.Xml.XmlDocument)
            ' Nothing is ignored, so XMLResponse never returns Nothing and the send routines can
            ' load into it directly.
            If Not IsNothing(Value) Then
                format_XMLResponse = Value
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
            Return format_IsError
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                format_IsError = Value
            End If
        End Set
    End Property
    'Gets or sets XML Stringbuilder used to build the XML request
    Public Property RequestBuilder() As System.Text.StringBuilder
        Get
            Return format_SB
        End Get
        Set(ByVal Value As System.Text.StringBuilder)
            ' Unlike the other setters this one accepts Nothing. A later send then fails inside
            ' its Try block and marks the transaction as an error.
            format_SB = Value
        End Set
    End Property
    'Hold XML Stringbuilder that contains the XML Document to send
    Private format_SB As System.Text.StringBuilder = New System.Text.StringBuilder()
End Class
