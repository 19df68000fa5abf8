Imports System
Imports System.Security.Cryptography
Imports System.Text

Public Module modSiMonUserPassword

    ''' <summary>
    ''' generates a random password
    ''' </summary>
    ''' <param name="passwordLength">specific length; -1 if you don't have one</param>
    ''' <param name="allowedChars">chars allowed in password</param>
    ''' <param name="RngObj">random generator to use; a cryptographically secure one is used if none is given</param>
    ''' <param name="RngLengthMinIfEmpty">MinValue for passwordLength if <paramref name="passwordLength"/> is <1 </param>
    ''' <param name="RngLengthMaxIfEmpty">MaxValue (excluded) for passwordLength if <paramref name="passwordLength"/> is <1</param>
    ''' <returns></returns>
    Public Function GenerateRandomPassword(Optional passwordLength As Integer = 15,
                                           Optional allowedChars As String = "ABCDEFGHIJKLMNOPQRSTUFWXYZabcdefghijklmnopqrstuvwxyz1234567890!?&%$-_.",
                                           Optional RngObj As System.Random = Nothing,
                                           Optional RngLengthMinIfEmpty As Integer = 15,
                                           Optional RngLengthMaxIfEmpty As Integer = 20) As String

        ' An empty allowedChars gives an empty password. Nothing is not handled and throws here.
        If allowedChars.Length <= 0 Then
            Return ""
        End If

        ' Without a caller-supplied generator, both length and characters come from
        ' RandomNumberGenerator through SecureRandom.
        If PortingFromFramework.IsNothing(RngObj) Then RngObj = New SecureRandom
        ' Non-positive bounds fall back to 15 and 20. The drawn length is min inclusive to max
        ' exclusive, 15 to 19 by default, and Next throws if min exceeds max.
        If RngLengthMinIfEmpty <= 0 Then RngLengthMinIfEmpty = 15
        If RngLengthMaxIfEmpty <= 0 Then RngLengthMaxIfEmpty = 20

        'Random value set, if not correct
        If passwordLength <= 0 Then passwordLength = RngObj.Next(RngLengthMinIfEmpty, RngLengthMaxIfEmpty)
        ' Each character is picked independently with equal chance, so repeats are possible.
        Dim builder As New StringBuilder()
        Dim c As Integer
        'Every single loop run define random letter, to set paramter length
        For c = 1 To passwordLength
            'Take random char out of range allowedChars
            builder.Append(allowedChars(RngObj.Next(0, allowedChars.Length)))
        Next
        'Return generated password
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Overriding Sample makes the Next(min, max) calls above draw from the cryptographic generator
    ''' instead of the default seeded sequence.
    ''' </summary>
    Private NotInheritable Class SecureRandom
        Inherits Random

        Private ReadOnly _rng As RandomNumberGenerator = RandomNumberGenerator.Create()

        Protected Overrides Function Sample() As Double
            Dim bytes(7) As Byte
            _rng.GetBytes(bytes)
            ' Keeping the top 53 of 64 random bits and dividing by 2^53 gives a double in [0, 1)
            ' with every value exact. All bits set gives (2^53 - 1) / 2^53, just below 1.
            Return (BitConverter.ToUInt64(bytes, 0) >> 11) / 9007199254740992.0
        End Function
    End Class
End Module
