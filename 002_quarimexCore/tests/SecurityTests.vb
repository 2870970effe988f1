Imports quarimex.Core.Security
Imports Xunit

Public Class SecurityTests

    <Fact>
    Public Sub DpApiRoundTripsOnlyWithTheSameEntropyAndScope()
        ' The value is trimmed before it is encrypted, as the round trip below shows.
        Dim secret As String = DpApi.Encrypt("  clave secreta ", "127.0.0.1Agent", DpApi.Scope.LocalMachine)
        Assert.NotEqual("", secret)
        Assert.Equal("clave secreta", DpApi.Decrypt(secret, "127.0.0.1Agent", DpApi.Scope.LocalMachine))
        ' A different entropy gives "" instead of throwing.
        Assert.Equal("", DpApi.Decrypt(secret, "10.0.0.1Agent", DpApi.Scope.LocalMachine))
        Assert.Equal("", DpApi.Decrypt("not base64!", "127.0.0.1Agent", DpApi.Scope.LocalMachine))
        ' A blank value, or an entropy of Nothing, also gives "".
        Assert.Equal("", DpApi.Encrypt("   ", "e", DpApi.Scope.CurrentUser))
        Assert.Equal("", DpApi.Encrypt("value", Nothing, DpApi.Scope.CurrentUser))
    End Sub

    <Fact>
    Public Sub GenerateNewPasswordStaysWithinItsBoundsAndCharacters()
        Dim firstCharacters As String = ""
        For i As Integer = 1 To 50
            Dim password As String = DpApi.GenerateNewPassword(8, 12)
            Assert.InRange(password.Length, 8, 12)
            ' The allowed set leaves out I, O, l, o, 0 and 1, so no character can be mistaken for
            ' another.
            Assert.Matches("^[A-HJ-NP-Za-km-np-z2-9]+$", password)
            firstCharacters &= password(0)
        Next
        ' Either character group can come first.
        Assert.Matches("[2-9]", firstCharacters)
        Assert.Equal(6, DpApi.GenerateNewPassword(6, 6).Length)
        ' A minimum above the maximum gives "", and so does a minimum of 0.
        Assert.Equal("", DpApi.GenerateNewPassword(12, 8))
        Assert.Equal("", DpApi.GenerateNewPassword(0, 8))
    End Sub

End Class
