Namespace Global.CryptoLib

    ''' <summary>
    ''' Something that turns a text into its encrypted form (used for UDP payloads).
    ''' </summary>
    Public Interface ICrypt
        Function Encrypt(text As String) As String
    End Interface

End Namespace
