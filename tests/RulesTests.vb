' Rules the jobs rest on that need no database: password generation, encryption, HMAC, random
' heartbeat times and the password strength score.
Public Class RulesTests

    Private Shared Function NewService() As PasswordstateService.PasswordstateService
        Dim service As New PasswordstateService.PasswordstateService()
        service.EncryptionKey = Enumerable.Range(1, 32).Select(Function(i) CByte(i)).ToArray()
        service.HMACKey = Enumerable.Range(1, 64).Select(Function(i) CByte(i * 3 Mod 256)).ToArray()
        Return service
    End Function

    <Fact>
    Public Sub GeneratedPasswordsKeepToTheirSettings()
        Dim service = NewService()
        ' Lower case only, 12 to 16 characters, no ambiguous characters.
        For i As Integer = 1 To 50
            Dim password As String = service.GenerateRandomPassword(True, False, 12, 16, True, False, False, False, False, False, "", False, "", 0, 0, "A", "N", 0, "", False, "")
            Assert.InRange(password.Length, 12, 16)
            Assert.Matches("^[abcdefghijkmnpqrstuvwxyz]+$", password)
        Next
        ' Excluded characters never appear; the special set comes from the settings.
        For i As Integer = 1 To 50
            Dim password As String = service.GenerateRandomPassword(True, False, 20, 20, False, True, True, False, False, True, "#$", False, "", 0, 0, "A", "N", 0, "ABC2", False, "")
            Assert.Equal(20, password.Length)
            Assert.Matches("^[D-Z3-9#$]+$", password)
            Assert.DoesNotMatch("[IO01]", password)
        Next
        ' A pattern gives one character of each named kind, in order.
        Dim patterned As String = service.GenerateRandomPassword(False, False, 0, 0, False, False, False, False, False, False, "!", False, "", 0, 0, "A", "N", 0, "", True, "lunsx-l")
        Assert.Matches("^[a-z][A-Z][2-9]![a-z]$", patterned)
        ' Lengths that make no sense give no password.
        Assert.Null(service.GeneratePassword(True, False, 10, 5, True, False, False, False, False, False, "", False, "", 0, 0, "A", "N", New DataTable()))
    End Sub

    <Fact>
    Public Sub EncryptedValuesDecryptBackInBothModes()
        Dim service = NewService()
        Dim secret As String = "Pässword with ünusual chars & symbols {}"
        For Each fips As Boolean In {False, True}
            service.FIPSMode = fips
            Dim encrypted As Byte() = service.AES_Encrypt(secret)
            Assert.NotEqual(System.Text.Encoding.UTF8.GetBytes(secret), encrypted)
            Assert.Equal(secret, service.AES_Decrypt(encrypted))
        Next
    End Sub

    <Fact>
    Public Sub HmacHashDependsOnMessageAndKey()
        Dim service = NewService()
        Dim hash As Byte() = service.GenerateHMACHash("message")
        Assert.Equal(64, hash.Length)
        Assert.Equal(hash, service.GenerateHMACHash("message"))
        Assert.NotEqual(hash, service.GenerateHMACHash("message2"))
        service.HMACKey = New Byte(63) {}
        Assert.NotEqual(hash, service.GenerateHMACHash("message"))
    End Sub

    <Fact>
    Public Sub RandomHeartbeatTimesReadAsTheAccountHeartbeatMatchesThem()
        Dim service = NewService()
        For i As Integer = 1 To 100
            Assert.Matches("^([01]\d|2[0-3]):[0-5]\d$", service.GenerateRandomHeartbeatTime(""))
        Next
    End Sub

    <Fact>
    Public Sub PasswordStrengthScoresAgainstThePolicy()
        Dim service = NewService()
        ' The worked example of the code: 8 of a preferred 12 characters, no minimums.
        Assert.Equal(2, service.getPasswordStrength("abcdefgh", "25;25;25;25", 12, 0, 0, 0, 0, False))
        ' Full length and every minimum met gives the top score.
        Assert.Equal(4, service.getPasswordStrength("Abcdefgh12#!", "25;25;25;25", 12, 1, 2, 2, 1, True))
        ' Missing symbols and upper case lose those sections.
        Assert.Equal(2, service.getPasswordStrength("abcdefgh1234", "25;25;25;25", 12, 1, 2, 2, 1, True))
    End Sub

End Class
