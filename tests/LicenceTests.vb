Public Class LicenceTests
    <Fact>
    Public Sub Crc32MatchesTheCheckValue()
        Assert.Equal(&HCBF43926UI, ActivationRegistry.crc32_UTF8(Text.Encoding.ASCII.GetBytes("123456789")))
    End Sub

    <Fact>
    Public Sub KeysAreValidOnlyOnceTheirHashIsKnown()
        Dim activated As String = "AAAAA-BBBBB-CCCCC-DDDDD-EEEEE-FFFFF"
        Dim premium As String = "ZZZZZ-YYYYY-XXXXX-WWWWW-VVVVV-UUUUU"
        Assert.False(ActivationRegistry.IsValidKey(activated))
        Assert.False(ActivationRegistry.IsValidKey(premium))
        Try
            ActivationRegistry.ActivatedKeyHashes.Add(ActivationRegistry.crc32_UTF8(Text.Encoding.Unicode.GetBytes(activated)))
            ActivationRegistry.PremiumKeyHashes.Add(ActivationRegistry.crc32_UTF8(Text.Encoding.Unicode.GetBytes(premium)))
            Assert.True(ActivationRegistry.IsActivatedKey(activated))
            Assert.False(ActivationRegistry.IsPremiumKey(activated))
            Assert.True(ActivationRegistry.IsPremiumKey(premium))
            Assert.True(ActivationRegistry.IsValidKey(premium))
        Finally
            ActivationRegistry.ActivatedKeyHashes.Clear()
            ActivationRegistry.PremiumKeyHashes.Clear()
        End Try
    End Sub
End Class
