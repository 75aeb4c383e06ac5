''' <summary>
''' Holds a shared pass phrase and salt as public, writable fields.
''' </summary>
Public Class CryptoVar
    Public Shared passPhrase As String = "<passphrase>"
    Public Shared saltValue As String = "<salt>"
End Class
