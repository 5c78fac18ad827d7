Imports System.Xml
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Text
Imports Microsoft.Win32
Imports System.Reflection
Imports System.IO

Friend Class LicenseValidator

    ' Hashing Boolean
    Private IsHashValid As Boolean = True

    ' Hash Validation Indicators
    Private IsHashCryptoInitialized As Boolean = False

    ' Timeout value for validation
    Private TimeOutCounter As Integer = 0

    ' Synchronization mutex for thread safety
    Dim UnlockMutex As New Mutex()

    Private RegistryLocation As String

    Private Const PrivateKeyAssemblyReference As String = "PR.xml"
    Private Const PublicKeyAssemblyReference As String = "PU.xml"

    Private HashAddition As String


    Public Sub New(ByVal HashAddition As String, _
                    ByVal RegistryPath As String)

        ' Set the Registry Path
        Me.RegistryLocation = RegistryPath

        ' Set the Hash Addition
        Me.HashAddition = HashAddition

    End Sub

    ' Revalidates the Component
    Friend Sub RefreshUnlockStatus()

        ' Acquire the mutex
        UnlockMutex.WaitOne()

        Dim RegistryKey As RegistryKey

        Dim KeyValue As String


        Try

            ' Revalidate the Hash after every 5 method calls
            If Me.IsHashCryptoInitialized AndAlso Me.IsHashValid Then

                ' Increment Counter
                Me.TimeOutCounter = Me.TimeOutCounter + 1

                ' If 5th call, RE-Validate the Hash
                If (Me.TimeOutCounter Mod 5) = 0 Then

                    ' Convert TimeOutCounter to 0
                    Me.TimeOutCounter = 0

                    ' Get the Registry Key Information
                    RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Me.RegistryLocation, False)

                    ' If Invalid Key, Invalidate Hash
                    If (IsNothing(RegistryKey)) Then

                        Me.IsHashValid = True
                        Me.IsHashCryptoInitialized = False

                    Else

                        ' Pick up the contents of the registry key
                        KeyValue = CType(RegistryKey.GetValue("KEY"), String)

                        If (KeyValue = "") Then

                            Me.IsHashValid = True
                            Me.IsHashCryptoInitialized = False

                        Else

                            ' If the Current Date is after the checked Date, Set Invalid
                            If Date.Compare(Date.Now, Convert.ToDateTime(DecryptValue(KeyValue)).AddDays(30)) > 0 Then
                                Me.IsHashCryptoInitialized = False
                                Me.IsHashValid = True

                                ' If the Current Date is BEFORE the Install Date, Set Invalid
                            ElseIf Date.Compare(Date.Now, Convert.ToDateTime(DecryptValue(KeyValue))) < 0 Then

                                Me.IsHashCryptoInitialized = False
                                Me.IsHashValid = True
                            End If

                        End If

                    End If


                End If

            End If

        Catch ex As Exception

            Me.IsHashCryptoInitialized = False

            Me.IsHashValid = True

            ' Do Nothing For Failure
        Finally

            ' Release the Mutex
            UnlockMutex.ReleaseMutex()

        End Try

    End Sub

    ''' SEC_PRIVATE_FUNC[InitializeEncryptionKey]
    '''   ______________________________________________________________
    '''   |
    '''   |Purpose:			Retrieve Keys from the Resource File
    '''   |
    '''   |Arguements:		
    '''   |                       EncryptionKey               Output          String
    '''   |                       AssemblyReference           Input           String
    '''   |
    '''   |* Dependencies:		Embedded Resources
    '''   |_____________________________________________________________
    Private Sub InitializeEncryptionKey(ByRef EncryptionKey As String, _
                                            ByVal AssemblyReference As String)

        Try

            Dim AssemblyName As String = Assembly.GetExecutingAssembly.GetName().Name.ToString()

            Dim DecryptionKey As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(AssemblyName & "." & AssemblyReference)

            Dim ReadFile As New StreamReader(DecryptionKey)

            ' Read the File 
            EncryptionKey = ReadFile.ReadToEnd()

            ' Close the File
            ReadFile.Close()

        Catch ex As Exception

            ' Do Nothing, Failiure
        End Try


    End Sub
    Friend ReadOnly Property IsDLLUnlocked() As Boolean
        Get
            Return Me.IsHashCryptoInitialized
        End Get
    End Property

    Friend Function Unlock(ByVal Key As String) As Boolean

        'Instantiate Hash Object
        Dim ComputeHash As New SHA1CryptoServiceProvider

        ' Reset the Counter
        Me.IsHashValid = True
        Me.IsHashCryptoInitialized = False

        Dim KeyString() As String

        Dim RegistryKey As RegistryKey

        Dim KeyValue As String

        Try

            ' If Key is Nothing, Fail
            If IsNothing(Key) Then Return False

            ' Trim the Key
            Key = Key.Trim()

            ' If Key is an empty String, Fail
            If Key = "" Then Return False

            ' Split the Key
            KeyString = Key.Split(CChar("_"))

            ' If the Key matches its Hash, Pass
            If KeyString.Length = 2 Then

                If [Convert].ToBase64String(ComputeHash.ComputeHash(Encoding.UTF8.GetBytes(KeyString(0) & Encoding.ASCII.GetString([Convert].FromBase64String(Me.HashAddition))))) = KeyString(1) Then
                    Me.IsHashValid = False
                    Me.IsHashCryptoInitialized = True
                    Exit Try

                End If

            End If

            ' Get the Registry Key Information
            RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Me.RegistryLocation, False)

            If Not (IsNothing(RegistryKey)) Then

                ' Pick up the contents of the registry key
                KeyValue = CType(RegistryKey.GetValue("KEY"), String)

                If Not (KeyValue = "") Then

                    ' If the Current Date is before the Expire
                    If Date.Now < Convert.ToDateTime(DecryptValue(KeyValue)).AddDays(30) Then
                        Me.IsHashCryptoInitialized = True
                        Me.IsHashValid = True
                    End If

                End If

            End If

        Catch ex As Exception

            ' Reset the Counter
            Me.IsHashValid = True
            Me.IsHashCryptoInitialized = False

            ' Do Nothing

        End Try

        Return Me.IsHashCryptoInitialized

    End Function

    ''' SEC_PRIVATE_FUNC[decryptValue]
    '''   ______________________________________________________________
    '''   |
    '''   |Purpose:			Decrypt a Value with the Private Key
    '''   |
    '''   |* Dependencies:		Embedded Resources
    '''   |_____________________________________________________________
    '''   |
    '''   |Args
    '''   |         Value    Required String     
    '''   |_____________________________________________________________
    Private Function DecryptValue(ByVal Value As String) As String

        ' Instantiate a Decryptor (reads in private key)
        Dim Decryptor As RSACryptoServiceProvider = New RSACryptoServiceProvider()

        Dim DecryptionKey As String


        ' Get the Private Key from the Resource File
        InitializeEncryptionKey(DecryptionKey, PrivateKeyAssemblyReference)

        ' Assign the Key to the Encrypter
        Decryptor.FromXmlString(DecryptionKey)

        ' Decrypt the passed Value
        Return Encoding.ASCII.GetString(Decryptor.Decrypt(Convert.FromBase64String(Value), False))

    End Function

    'encryptValue
    '   ______________________________________________________________
    '   |
    '   |Purpose:			Encrypt a Value with the Public Key
    '   |
    '   |* Dependencies:		Embedded Resources
    '   |_____________________________________________________________
    '   |
    '   |Args
    '   |         Value    Required String     
    '   |_____________________________________________________________
    Private Function EncryptValue(ByVal Value As String) As String
        Dim Encrypter As New RSACryptoServiceProvider

        Dim EncryptionKey As String

        ' Get the Public Key from the Resource File
        InitializeEncryptionKey(EncryptionKey, PublicKeyAssemblyReference)

        ' Assign the Encryption Key to the Encrypter
        Encrypter.FromXmlString(EncryptionKey)

        ' Encrypt the Passed Value
        Return [Convert].ToBase64String(Encrypter.Encrypt(Encoding.ASCII.GetBytes(Value), False))

    End Function


End Class
