Imports System.Security.Cryptography
Imports System.Text

Public Class CryptoTests

    <Fact>
    Public Sub TranslateFrom_gives_back_what_TranslateTo_stored_under_the_same_slot()
        Dim Stored As String = SPICrypto.Symmetric.TranslateTo("p@ss wörd", 2)
        Assert.StartsWith("*8", Stored)
        Assert.DoesNotContain("p@ss", Stored)
        Assert.Equal("p@ss wörd", SPICrypto.Symmetric.TranslateFrom(Stored, 2))
        Assert.Equal("", SPICrypto.Symmetric.TranslateFrom(SPICrypto.Symmetric.TranslateTo("", 1), 1))
    End Sub

    <Fact>
    Public Sub TranslateFrom_refuses_another_slot_a_changed_value_and_an_unknown_form()
        Dim Stored As String = SPICrypto.Symmetric.TranslateTo("admin", 1)
        Assert.ThrowsAny(Of CryptographicException)(Function() SPICrypto.Symmetric.TranslateFrom(Stored, 2))
        Dim Raw As Byte() = Convert.FromBase64String(Stored.Substring(2))
        Raw(20) = Raw(20) Xor CByte(1)
        Assert.ThrowsAny(Of CryptographicException)(Function() SPICrypto.Symmetric.TranslateFrom("*8" & Convert.ToBase64String(Raw), 1))
        Assert.ThrowsAny(Of CryptographicException)(Function() SPICrypto.Symmetric.TranslateFrom("*5AAAA", 1))
    End Sub

    <Fact>
    Public Sub A_file_block_encrypted_by_one_provider_is_decrypted_by_another_but_not_as_a_stored_value()
        Dim Block As Byte() = Encoding.ASCII.GetBytes("block of file data")
        Dim Sealed As SPICrypto.Data
        Using Sender As New SPICryptoLib.SPICrypto.Symmetric(SPICryptoLib.SPICrypto.Symmetric.Provider.Crypto, True)
            Sealed = Sender.Encrypt(New SPICrypto.Data(Block))
        End Using
        Using Receiver As New SPICrypto.Symmetric(SPICrypto.Symmetric.Provider.Crypto, True)
            Assert.Equal(Block, Receiver.Decrypt(Sealed).Bytes)
        End Using
        Assert.ThrowsAny(Of CryptographicException)(Function() SPICrypto.Symmetric.TranslateFrom("*8" & Sealed.Base64, 1))
    End Sub

    <Theory>
    <InlineData(SPICrypto.Hash.Provider.MD5CryptoServiceProvider, "900150983CD24FB0D6963F7D28E17F72")>
    <InlineData(SPICrypto.Hash.Provider.FIPS, "BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD")>
    <InlineData(SPICrypto.Hash.Provider.XXHash64, "44BC2CF5AD770999")>
    Public Sub A_hash_computed_in_blocks_is_the_hash_of_the_whole(HashProvider As SPICrypto.Hash.Provider, Expected As String)
        Dim Buffer As Byte() = Encoding.ASCII.GetBytes("xabcx")
        Using h As New SPICrypto.Hash(HashProvider)
            h.CalculateBlock(Buffer, 1, 1)
            h.CalculateFinalBlock(Buffer, 2, 2)
            Assert.Equal(Expected, BitConverter.ToString(h.Value.Bytes).Replace("-", ""))
        End Using
    End Sub

    <Fact>
    Public Sub Asymmetric_decrypts_with_the_private_key_xml_of_a_certificate_key()
        Using Rsa As New RSACryptoServiceProvider(1024)
            Dim Cipher As Byte() = Rsa.Encrypt(Encoding.UTF8.GetBytes("sa"), True)
            Using oasy As New SPICrypto.Asymmetric
                Assert.Equal("sa", oasy.Decrypt(New SPICrypto.Data With {.Base64 = Convert.ToBase64String(Cipher)}, Rsa.ToXmlString(True)).Text)
            End Using
        End Using
    End Sub

End Class
