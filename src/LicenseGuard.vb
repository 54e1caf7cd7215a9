' Decides whether the component is licensed, either by a permanent key checked against a salted
' SHA-1 hash or by a 30-day trial measured from an RSA-encrypted date stored under
' HKEY_LOCAL_MACHINE. ValidateUnlockKey sets the two state flags from a submitted key,
' IsDLLUnlocked reports them, and CheckLicenseExpiry periodically re-reads the registry to relock
' a lapsed trial. Both paths decrypt the registry value through DecryptValue, which loads its RSA
' key from an embedded resource via InitializeEncryptionKey.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography
Imports Microsoft.Win32

Friend Class LicenseGuard
    ''' <summary>
    ''' Trial starts True and unlocked False, so a new instance is locked until ValidateUnlockKey
    ''' succeeds; CheckLicenseExpiry only acts while both are True.
    ''' </summary>
    Private m_bIsTrial As Boolean = True
    Private m_bIsUnlocked As Boolean = False
    Private m_iCheckCounter As Integer = 0
    ''' <summary>
    ''' Only CheckLicenseExpiry takes this mutex, so concurrent expiry checks update the counter and
    ''' flags one at a time.
    ''' </summary>
    Private m_Mutex As New Mutex
    Private m_strRegistryPath As String
    Private Const PRIVATE_KEY_RESOURCE As String = "PR.xml"
    Private m_strHashAddition As String

    Public Sub New(ByVal HashAddition As String, ByVal RegistryPath As String)
        m_strRegistryPath = RegistryPath
        m_strHashAddition = HashAddition
    End Sub

    ''' <summary>
    ''' Every fifth call re-checks whether a trial unlock has expired.
    ''' </summary>
    Friend Sub CheckLicenseExpiry()
        m_Mutex.WaitOne()
        Try
            Dim regKey As RegistryKey
            Dim strKey As String
            Try
                ' Permanently unlocked and locked instances skip the check. Example: calls one to
                ' four only raise the counter; the fifth reads the registry and resets it to zero.
                If m_bIsUnlocked AndAlso m_bIsTrial Then
                    m_iCheckCounter += 1
                    If m_iCheckCounter Mod 5 = 0 Then
                        m_iCheckCounter = 0
                        regKey = Registry.LocalMachine.OpenSubKey(m_strRegistryPath, False)
                        If IsNothing(regKey) Then
                            m_bIsTrial = True
                            m_bIsUnlocked = False
                        Else
                            strKey = CStr(regKey.GetValue("KEY"))
                            If strKey = "" Then
                                m_bIsTrial = True
                                m_bIsUnlocked = False
                            ElseIf DateTime.Now > Convert.ToDateTime(DecryptValue(strKey)).AddDays(30) Then
                                m_bIsUnlocked = False
                                m_bIsTrial = True
                            ElseIf DateTime.Now < Convert.ToDateTime(DecryptValue(strKey)) Then
                                m_bIsUnlocked = False
                                m_bIsTrial = True
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                m_bIsUnlocked = False
                m_bIsTrial = True
            End Try
        Finally
            m_Mutex.ReleaseMutex()
        End Try
    End Sub

    Private Sub InitializeEncryptionKey(ByRef EncryptionKey As String, ByVal AssemblyReference As String)
        Try
            Dim strAssemblyName As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToString()
            ' The resource name is the assembly name, a dot and the given name; any failure is
            ' swallowed and leaves EncryptionKey as passed in, so DecryptValue's FromXmlString
            ' then throws into the callers' Catch blocks.
            Dim resStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strAssemblyName & "." & AssemblyReference)
            Dim reader As New StreamReader(resStream)
            EncryptionKey = reader.ReadToEnd()
            reader.Close()
        Catch ex As Exception
        End Try
    End Sub

    Friend ReadOnly Property IsDLLUnlocked() As Boolean
        Get
            Return m_bIsUnlocked
        End Get
    End Property

    ''' <summary>
    ''' Validates an unlock key, or falls back to the trial period stored in the registry.
    ''' </summary>
    Friend Function ValidateUnlockKey(ByVal strKey As String) As Boolean
        Dim sha As New SHA1CryptoServiceProvider
        ' Reset first so every early return or exception leaves the component locked.
        m_bIsTrial = True
        m_bIsUnlocked = False
        Dim strParts() As String
        Dim regKey As RegistryKey
        Dim strRegValue As String
        Try
            If IsNothing(strKey) Then Return False
            strKey = strKey.Trim()
            If strKey = "" Then Return False
            Dim dtInstalled As DateTime
            strParts = strKey.Split("_"c)
            ' A full key has exactly one underscore; its second part must equal the Base64 SHA-1
            ' of the UTF-8 first part followed by the salt decoded from Base64 as ASCII.
            If strParts.Length = 2 AndAlso Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(strParts(0) & Encoding.ASCII.GetString(Convert.FromBase64String(m_strHashAddition))))) = strParts(1) Then
                m_bIsTrial = False
                m_bIsUnlocked = True
            Else
                ' Otherwise a trial is granted only while now is before the stored date plus 30
                ' days; a missing key or empty value stays locked.
                regKey = Registry.LocalMachine.OpenSubKey(m_strRegistryPath, False)
                If Not IsNothing(regKey) Then
                    strRegValue = CStr(regKey.GetValue("KEY"))
                    If strRegValue <> "" Then
                        dtInstalled = Convert.ToDateTime(DecryptValue(strRegValue))
                        If DateTime.Now < dtInstalled.AddDays(30) Then
                            m_bIsUnlocked = True
                            m_bIsTrial = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            m_bIsTrial = True
            m_bIsUnlocked = False
        End Try
        Return m_bIsUnlocked
    End Function

    Private Function DecryptValue(ByVal strValue As String) As String
        Dim rsa As New RSACryptoServiceProvider
        Dim strKeyXml As String
        InitializeEncryptionKey(strKeyXml, PRIVATE_KEY_RESOURCE)
        rsa.FromXmlString(strKeyXml)
        ' The stored value is Base64 ciphertext decrypted with PKCS#1 v1.5 padding; the ASCII
        ' result is what both callers parse as a date.
        Return Encoding.ASCII.GetString(rsa.Decrypt(Convert.FromBase64String(strValue), False))
    End Function
End Class
