''' <summary>
''' Generates random one-time codes made of digits and upper-case letters, drawing from one shared
''' cryptographic generator that is locked so concurrent callers can use it. SecureRnd rejects any
''' byte at or above 256 - (256 Mod Range) so that results stay uniform: for Range 43 the Limit is
''' 215, so bytes 0-214 map evenly onto 0-42. Adding 48 gives codes 48-90, and the seven codes
''' between 57 and 65 are redrawn, leaving 36 equally likely characters. GeneraOTP always yields 16
''' characters, and GeneraOTPWithLenght yields as many as asked.
''' </summary>
Public Class OTP
    Private Shared ReadOnly clRng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()

    Private Shared Function SecureRnd(ByVal Range As Integer) As Integer
        Dim Buffer(0) As Byte
        Dim Limit As Integer = 256 - (256 Mod Range)

        Do
            SyncLock clRng
                clRng.GetBytes(Buffer)
            End SyncLock
        Loop While Buffer(0) >= Limit

        Return Buffer(0) Mod Range
    End Function

    Shared Function GeneraOTP() As String
        Dim l_sOTP As String = "", l_bValid As Boolean = False, l_lCharacter As Long, I As Int32

        l_bValid = False
        For I = 0 To 15
            l_bValid = False

            Do While l_bValid = False
                l_lCharacter = 48 + SecureRnd(43)

                If l_lCharacter >= 48 And l_lCharacter <= 57 Then
                    l_bValid = True
                End If

                If l_lCharacter >= 65 And l_lCharacter <= 90 Then
                    l_bValid = True
                End If

            Loop
            l_sOTP = l_sOTP & Chr(l_lCharacter)
        Next

        Return l_sOTP
    End Function

    Shared Function GeneraOTPWithLenght(ByVal Lenght As Int32) As String
        Dim l_sOTP As String = "", l_bValid As Boolean = False, l_lCharacter As Long, I As Int32

        l_bValid = False
        ' The loop yields Lenght characters; 0 or less gives "".
        For I = 1 To Lenght
            l_bValid = False

            Do While l_bValid = False
                l_lCharacter = 48 + SecureRnd(43)

                If l_lCharacter >= 48 And l_lCharacter <= 57 Then
                    l_bValid = True
                End If

                If l_lCharacter >= 65 And l_lCharacter <= 90 Then
                    l_bValid = True
                End If

            Loop
            l_sOTP = l_sOTP & Chr(l_lCharacter)
        Next

        Return l_sOTP
    End Function
End Class
