Public Class AllgemeinefktTests
    <Fact>
    Public Sub DecString2HexString_GivesTwoHexDigitsPerCharacter()
        Assert.Equal("41FF00", Allgemeinefkt.DecString2HexString("A" & Chr(255) & Chr(0)))
    End Sub
End Class
