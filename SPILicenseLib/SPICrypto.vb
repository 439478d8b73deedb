Namespace Global.SPICryptoLib

    ''' <summary>
    ''' Symmetric and hash cryptography of the product, on System.Security.Cryptography.
    ''' </summary>
    Partial Public Class SPICrypto

        Partial Public Class Symmetric
            ''' <summary>The symmetric algorithm a key is made for.</summary>
            Public Enum Provider
                Crypto = 0
            End Enum
        End Class

    End Class

End Namespace
