''' <summary>
''' Stand-in for the maker's Crypto module, which is not part of this program. By the project's rule on
''' hidden strings no decoder is written: both calls hand the text back unchanged, so Exceptions.ini
''' holds plain values on this machine, and ProdString and DevString stay as they are.
''' </summary>
Public Module Crypto
    Public Function Decrypt(Text As String, Key As String) As String
        Return Text
    End Function

    Public Function DecryptVB6(Text As String, Key As String) As String
        Return Text
    End Function
End Module
