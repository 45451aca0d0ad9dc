' Replacement of the maker's DKIM selector keys: makes a selector's private key with openssl.
Namespace CylaTia
    Public Class DKIMSelectorKey
        Public Sub New(ByVal sKeyFile As String)
        End Sub

        Public Function GenerateNewPrivateKey(ByVal sKeySize As String) As Integer
            Throw New NotImplementedException("D: DKIM keys")
        End Function
    End Class
End Namespace
