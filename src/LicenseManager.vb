' Decides whether the component may be used, either through a permanent key or through a 30-day
' window that starts at a date stored RSA-encrypted under a registry path in HKEY_LOCAL_MACHINE.
' UnlockWithKey sets two flags: IsValid, which IsDLLUnlocked reports, and DLLUnLocked, which is
' left True for the window path and False for the key path. RefreshLicenseState is meant to be
' called repeatedly and re-reads the stored date only for the window path, on every fifth call.
' DecryptString gets its RSA key through InitializeEncryptionKey, which reads an embedded
' resource.
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Friend Class LicenseManager
    Private DLLUnLocked As Boolean = True
    Private IsValid As Boolean = False
    Private CTR As Integer = 0
    Private m_UtilCS As System.Threading.Mutex = New System.Threading.Mutex
    Private m_strRegistryPath As String
    Private Const ENCRYPTION_KEY_FILE As String = "PR.xml"
    Private Const DECRYPTION_KEY_FILE As String = "PU.xml"
    Private m_HashAddition As String
    Public Sub New(ByVal HashAddition As String, ByVal RegistryPath As String)
        m_strRegistryPath = RegistryPath
        m_HashAddition = HashAddition
    End Sub
    Friend Sub RefreshLicenseState()
        ' The mutex is created unowned, so this blocks other threads already inside and must be
        ' paired with the release in Finally.
        Me.m_UtilCS.WaitOne()
        Try
            Dim objLicense As RegistryKey = Nothing
            If (IsValid) Then
                ' A key unlock sets DLLUnLocked False, so only window-based validity is ever
                ' re-checked here.
                If (DLLUnLocked) Then
                    CTR += 1
                    ' The counter runs 1 to 4 with no registry access, and on the fifth call it
                    ' resets to 0 and re-reads the date.
                    If ((CTR Mod 5) = 0) Then
                        CTR = 0
                        objLicense = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(m_strRegistryPath, False)
                        If (IsNothing(objLicense)) Then
                            DLLUnLocked = True
                            IsValid = False
                        Else
                            Dim strKey As String = CType(objLicense.GetValue("KEY"), String)
                            If (strKey = String.Empty) Then
                                DLLUnLocked = True
                                IsValid = False
                            ElseIf (DateTime.Now > Convert.ToDateTime(DecryptString(strKey)).AddDays(30)) Then
                                IsValid = False
                                DLLUnLocked = True
                            ElseIf (DateTime.Now < Convert.ToDateTime(DecryptString(strKey))) Then
                                IsValid = False
                                DLLUnLocked = True
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as a missing value, bad ciphertext or an unparsable date, ends
            ' validity.
            IsValid = False
            DLLUnLocked = True
        Finally
            Me.m_UtilCS.ReleaseMutex()
        End Try
    End Sub
    Private Sub InitializeEncryptionKey(ByRef EncryptionKey As String, ByVal AssemblyReference As String)
        Try
            Dim AName As String = [Assembly].GetExecutingAssembly.GetName.Name.ToString
            ' The resource name is the assembly name, a dot, then the file name. If the resource
            ' is missing, the exception is swallowed and EncryptionKey keeps its incoming value.
            Dim KeyStream As Stream = [Assembly].GetExecutingAssembly.GetManifestResourceStream(AName + "." + AssemblyReference)
            Dim KeyStreamReader As New StreamReader(KeyStream)
            EncryptionKey = KeyStreamReader.ReadToEnd
            KeyStreamReader.Close()
        Catch ex As Exception

        End Try
    End Sub
    Friend ReadOnly Property IsDLLUnlocked() As Boolean
        Get
            Return IsValid
        End Get
    End Property
    Friend Function UnlockWithKey(ByVal Key As String) As Boolean
        Dim hash As System.Security.Cryptography.SHA1CryptoServiceProvider = New System.Security.Cryptography.SHA1CryptoServiceProvider
        ' State is reset first, so every failed attempt leaves IsValid False.
        DLLUnLocked = True
        IsValid = False
        Try
            If (IsNothing(Key)) Then
                Return False
            Else
                Key = Key.Trim
                If (Key = String.Empty) Then
                    Return False
                Else
                    ' The key must split into exactly two parts on underscores. For "abc_xyz",
                    ' SHA-1 of the UTF-8 bytes of "abc" joined with the ASCII-decoded addition is
                    ' Base64-encoded and compared case-sensitively with "xyz".
                    Dim strParts() As String = Key.Split("_"c)
                    If ((strParts.Length = 2) AndAlso (Convert.ToBase64String(hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(strParts(0) + System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(m_HashAddition)))))) = strParts(1)) Then
                        DLLUnLocked = False
                        IsValid = True
                    Else
                        ' This is the fallback when the key does not match. It checks only that
                        ' the 30-day window has not ended and keeps DLLUnLocked True, so
                        ' RefreshLicenseState keeps re-checking it later.
                        Dim objLicense As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(m_strRegistryPath, False)
                        If Not IsNothing(objLicense) Then
                            Dim strKey As String = CType(objLicense.GetValue("KEY"), String)
                            If strKey <> String.Empty Then
                                If DateTime.Now < Convert.ToDateTime(DecryptString(strKey)).AddDays(30) Then
                                    IsValid = True
                                    DLLUnLocked = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            DLLUnLocked = True
            IsValid = False
        End Try
        Return IsValid
    End Function
    ''' <summary>
    ''' Decrypts Base64 input with PKCS#1 v1.5 padding (fOAEP False) and returns the plaintext as
    ''' ASCII, which callers parse as a date.
    ''' </summary>
    Private Function DecryptString(ByVal strIN As String) As String
        Dim RSA As New RSACryptoServiceProvider
        Dim XMLKey As String = Nothing
        InitializeEncryptionKey(XMLKey, "PR.xml")
        RSA.FromXmlString(XMLKey)
        Return Encoding.ASCII.GetString(RSA.Decrypt(Convert.FromBase64String(strIN), False))
    End Function
    Private Function EncryptString(ByVal strIN As String) As String
        Dim RSA As New RSACryptoServiceProvider
        Dim XMLKey As String = Nothing
        InitializeEncryptionKey(XMLKey, DECRYPTION_KEY_FILE)
        RSA.FromXmlString(XMLKey)
        Return Convert.ToBase64String(RSA.Encrypt(Encoding.ASCII.GetBytes(strIN), False))
    End Function
End Class
