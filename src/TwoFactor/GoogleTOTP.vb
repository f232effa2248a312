Imports OtpNet

Namespace TwoFactor

    ''' <summary>Checks Google Authenticator codes (RFC 6238: SHA-1, 30-second steps, 6 digits).</summary>
    Public Class GoogleTOTP

        ' The last time step accepted for each key, so that no code is accepted twice.
        Private Shared ReadOnly LastAcceptedStep As New Dictionary(Of String, Long)

        ''' <summary>
        ''' "True" for a good code, "Reused" for a code whose time step was already accepted for this
        ''' key, "False" for a wrong code. One step of clock drift either side is allowed.
        ''' </summary>
        Public Function IsValid(ByVal Code As String, ByVal SecretKey As String) As String
            Dim MatchedStep As Long
            If Not New Totp(Base32Encoding.ToBytes(SecretKey)).VerifyTotp(Code, MatchedStep, VerificationWindow.RfcSpecifiedNetworkDelay) Then
                Return "False"
            End If

            SyncLock LastAcceptedStep
                Dim LastStep As Long
                If LastAcceptedStep.TryGetValue(SecretKey, LastStep) AndAlso MatchedStep <= LastStep Then
                    Return "Reused"
                End If
                LastAcceptedStep(SecretKey) = MatchedStep
            End SyncLock
            Return "True"
        End Function

    End Class

End Namespace
