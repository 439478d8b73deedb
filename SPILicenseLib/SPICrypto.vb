Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Symmetric, asymmetric and hash cryptography of the product, on System.Security.Cryptography.
''' Stored credentials are kept as "*8" followed by Base64 of IV, AES cipher text and an HMAC-SHA256
''' over the key slot, the IV and the cipher text. Each key slot (1 user ids, 2 passwords, 3 server
''' names ...) has its own key, so a value only comes back through the slot it went in with.
''' </summary>
Public Class SPICrypto

    ''' <summary>Which way a stored credential goes; callers pass it as the key slot (1 user id, 2 password).</summary>
    Public Enum TranslateDirection
        Decrypt = 1
        Encrypt = 2
    End Enum

    ''' <summary>Scope of a stored password; callers pass it as the key slot (1 database, 2 instance).</summary>
    Public Enum ProtectionScope
        CurrentUser = 1
        LocalMachine = 2
    End Enum

    ''' <summary>
    ''' Bytes handed to and from the providers, readable as bytes, Base64 or text (UTF-8).
    ''' </summary>
    Public Class Data
        Public Property Bytes As Byte()

        Public Sub New()
        End Sub

        Public Sub New(Bytes As Byte())
            Me.Bytes = Bytes
        End Sub

        Public Property Base64 As String
            Get
                If Bytes Is Nothing Then Return ""
                Return Convert.ToBase64String(Bytes)
            End Get
            Set(value As String)
                Bytes = Convert.FromBase64String(If(value, ""))
            End Set
        End Property

        Public Property Text As String
            Get
                If Bytes Is Nothing Then Return ""
                Return Encoding.UTF8.GetString(Bytes)
            End Get
            Set(value As String)
                Bytes = Encoding.UTF8.GetBytes(If(value, ""))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' AES with an HMAC-SHA256 seal. The shared TranslateTo/TranslateFrom keep credentials as text;
    ''' an instance encrypts and decrypts buffers (file blocks) with the library key.
    ''' </summary>
    Public Class Symmetric
        Implements IDisposable

        ''' <summary>The symmetric algorithm a key is made for.</summary>
        Public Enum Provider
            Crypto = 0
        End Enum

        ''' <summary>Key slots named by the credentials window (same slots as user id 1 and password 2).</summary>
        Public Enum Purpose
            CredentialsWindow_UserId = 1
            CredentialsWindow_Password = 2
        End Enum

        Private Const VersionPrefix As String = "*8"
        Private Const MacLength As Integer = 32
        Private Shared ReadOnly LibrarySecret As Byte() = Encoding.UTF8.GetBytes("SPICrypto.Symmetric library key material v8")
        Private Shared ReadOnly Keys As New ConcurrentDictionary(Of Integer, Byte())

        Private ReadOnly m_Provider As Provider
        Private ReadOnly m_UseLibraryKey As Boolean

        Public Sub New(KeyType As Provider, UseLibraryKey As Boolean)
            m_Provider = KeyType
            m_UseLibraryKey = UseLibraryKey
        End Sub

        ''' <summary>Encrypts a buffer with the library key (slot 0).</summary>
        Public Function Encrypt(Plain As Data) As Data
            CheckKey()
            Return New Data(Seal(Plain.Bytes, 0))
        End Function

        ''' <summary>Decrypts a buffer made by Encrypt; a changed or foreign buffer throws CryptographicException.</summary>
        Public Function Decrypt(Sealed As Data) As Data
            CheckKey()
            Return New Data(Open(Sealed.Bytes, 0))
        End Function

        Private Sub CheckKey()
            If Not m_UseLibraryKey Then Throw New CryptographicException("No key is set for this Symmetric provider.")
            If m_Provider <> Provider.Crypto Then Throw New CryptographicException(String.Format("Unknown symmetric provider {0}.", m_Provider))
        End Sub

        ''' <summary>
        ''' Encrypts Text under key slot KeySlot and returns "*8" and Base64. An empty text stays empty.
        ''' </summary>
        Public Shared Function TranslateTo(Text As String, Optional KeySlot As Integer = 0) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Return VersionPrefix & Convert.ToBase64String(Seal(Encoding.UTF8.GetBytes(Text), KeySlot))
        End Function

        ''' <summary>
        ''' Reads back a value made by TranslateTo with the same key slot. An empty value reads as empty;
        ''' any other form, or a value made under another slot, throws CryptographicException.
        ''' </summary>
        Public Shared Function TranslateFrom(Translated As String, Optional KeySlot As Integer = 0) As String
            If String.IsNullOrEmpty(Translated) Then Return ""
            If Not Translated.StartsWith(VersionPrefix, StringComparison.Ordinal) Then
                Throw New CryptographicException(String.Format("The value is not in a form this version translates (prefix ""{0}"").", Left(Translated, 2)))
            End If
            Dim Sealed As Byte()
            Try
                Sealed = Convert.FromBase64String(Translated.Substring(VersionPrefix.Length))
            Catch ex As FormatException
                Throw New CryptographicException("The translated value is damaged.", ex)
            End Try
            Return Encoding.UTF8.GetString(Open(Sealed, KeySlot))
        End Function

        Private Shared Function SlotKey(KeySlot As Integer) As Byte()
            Return Keys.GetOrAdd(KeySlot, Function(slot)
                                              Dim Salt As Byte() = Encoding.UTF8.GetBytes("SPICrypto.Symmetric.Slot." & slot.ToString(Globalization.CultureInfo.InvariantCulture))
                                              Using kdf As New Rfc2898DeriveBytes(LibrarySecret, Salt, 10000)
                                                  Return kdf.GetBytes(64) ' 32 bytes AES key, 32 bytes HMAC key
                                              End Using
                                          End Function)
        End Function

        Private Shared Function Mac(Key As Byte(), KeySlot As Integer, Buffer As Byte(), Count As Integer) As Byte()
            Using h As New HMACSHA256(Key.Skip(32).Take(32).ToArray())
                Dim SlotBytes As Byte() = BitConverter.GetBytes(KeySlot)
                h.TransformBlock(SlotBytes, 0, SlotBytes.Length, Nothing, 0)
                h.TransformFinalBlock(Buffer, 0, Count)
                Return h.Hash
            End Using
        End Function

        Private Shared Function Seal(Plain As Byte(), KeySlot As Integer) As Byte()
            Dim Key As Byte() = SlotKey(KeySlot)
            Using aes As Aes = Aes.Create()
                aes.Key = Key.Take(32).ToArray()
                aes.GenerateIV()
                Dim Cipher As Byte()
                Using enc = aes.CreateEncryptor()
                    Cipher = enc.TransformFinalBlock(If(Plain, New Byte() {}), 0, If(Plain, New Byte() {}).Length)
                End Using
                Dim Result(aes.IV.Length + Cipher.Length + MacLength - 1) As Byte
                Buffer.BlockCopy(aes.IV, 0, Result, 0, aes.IV.Length)
                Buffer.BlockCopy(Cipher, 0, Result, aes.IV.Length, Cipher.Length)
                Dim Tag As Byte() = Mac(Key, KeySlot, Result, aes.IV.Length + Cipher.Length)
                Buffer.BlockCopy(Tag, 0, Result, Result.Length - MacLength, MacLength)
                Return Result
            End Using
        End Function

        Private Shared Function Open(Sealed As Byte(), KeySlot As Integer) As Byte()
            If Sealed Is Nothing OrElse Sealed.Length < 16 + 16 + MacLength Then Throw New CryptographicException("The encrypted value is too short.")
            Dim Key As Byte() = SlotKey(KeySlot)
            Dim Body As Integer = Sealed.Length - MacLength
            Dim Tag As Byte() = Mac(Key, KeySlot, Sealed, Body)
            Dim Diff As Integer = 0
            For i As Integer = 0 To MacLength - 1
                Diff = Diff Or (Tag(i) Xor Sealed(Body + i))
            Next
            If Diff <> 0 Then Throw New CryptographicException("The value was not encrypted with this key.")
            Using aes As Aes = Aes.Create()
                aes.Key = Key.Take(32).ToArray()
                Dim IV(15) As Byte
                Buffer.BlockCopy(Sealed, 0, IV, 0, 16)
                aes.IV = IV
                Using dec = aes.CreateDecryptor()
                    Return dec.TransformFinalBlock(Sealed, 16, Body - 16)
                End Using
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' RSA decryption with a key given as the XML of RSA.ToXmlString(True) (OAEP padding).
    ''' </summary>
    Public Class Asymmetric
        Implements IDisposable

        Private m_Rsa As RSACryptoServiceProvider

        Public Function Decrypt(Encrypted As Data, KeyXml As String) As Data
            If m_Rsa IsNot Nothing Then m_Rsa.Dispose()
            m_Rsa = New RSACryptoServiceProvider()
            m_Rsa.PersistKeyInCsp = False
            m_Rsa.FromXmlString(KeyXml)
            Return New Data(m_Rsa.Decrypt(Encrypted.Bytes, True))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Rsa IsNot Nothing Then
                m_Rsa.Dispose()
                m_Rsa = Nothing
            End If
        End Sub
    End Class

    ''' <summary>
    ''' File hashing in blocks. Default and FIPS are SHA-256 (FIPS through the CSP class),
    ''' MD5CryptoServiceProvider is MD5, XXHash64 is xxHash64 (System.IO.Hashing).
    ''' </summary>
    Public Class Hash
        Implements IDisposable

        Public Enum Provider
            [Default] = 0
            MD5CryptoServiceProvider = 1
            FIPS = 2
            XXHash64 = 3
        End Enum

        Private m_Algorithm As HashAlgorithm

        Public Sub New(HashProvider As Provider)
            Select Case HashProvider
                Case Provider.Default
                    m_Algorithm = New SHA256Managed()
                Case Provider.FIPS
                    m_Algorithm = New SHA256CryptoServiceProvider()
                Case Provider.MD5CryptoServiceProvider
                    m_Algorithm = New MD5CryptoServiceProvider()
                Case Provider.XXHash64
                    m_Algorithm = New XxHash64Algorithm()
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(HashProvider), HashProvider, "Unknown hash provider.")
            End Select
        End Sub

        Public Sub CalculateBlock(Buffer As Byte(), Offset As Integer, Count As Integer)
            m_Algorithm.TransformBlock(Buffer, Offset, Count, Nothing, 0)
        End Sub

        Public Sub CalculateFinalBlock(Buffer As Byte(), Offset As Integer, Count As Integer)
            m_Algorithm.TransformFinalBlock(Buffer, Offset, Count)
        End Sub

        ''' <summary>The hash, once CalculateFinalBlock has run.</summary>
        Public ReadOnly Property Value As Data
            Get
                Return New Data(m_Algorithm.Hash)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Algorithm IsNot Nothing Then
                m_Algorithm.Dispose()
                m_Algorithm = Nothing
            End If
        End Sub

        Private NotInheritable Class XxHash64Algorithm
            Inherits HashAlgorithm

            Private ReadOnly m_Hash As New System.IO.Hashing.XxHash64()

            Public Sub New()
                HashSizeValue = 64
            End Sub

            Public Overrides Sub Initialize()
                m_Hash.Reset()
            End Sub

            Protected Overrides Sub HashCore(array As Byte(), ibStart As Integer, cbSize As Integer)
                Dim Part(cbSize - 1) As Byte
                System.Array.Copy(array, ibStart, Part, 0, cbSize)
                m_Hash.Append(Part)
            End Sub

            Protected Overrides Function HashFinal() As Byte()
                Return m_Hash.GetHashAndReset()
            End Function
        End Class
    End Class

End Class

Namespace Global.SPICryptoLib
    ''' <summary>
    ''' The same crypto classes under the namespace the C# callers use (038 FileTaskRequest, 032).
    ''' </summary>
    Public Class SPICrypto
        Inherits Global.SPILicenseLib.SPICrypto
    End Class
End Namespace
