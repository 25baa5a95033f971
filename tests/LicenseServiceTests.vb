''' <summary>
''' Checks LicenseService helpers that need no server. getMd5Hash, called through IWelvoNo, must
''' give the lowercase hex MD5 of "" and "abc". UnProtectedString must give back the Japanese and
''' ASCII text that ProtectedString hid, and "" for input that is not Base64.
''' </summary>
Public Class LicenseServiceTests
    Private ReadOnly service As New LicenseService()

    <Fact>
    Public Sub GetMd5HashGivesLowercaseHexDigests()
        Dim licence As IWelvoNo = service
        Assert.Equal("d41d8cd98f00b204e9800998ecf8427e", licence.getMd5Hash(""))
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", licence.getMd5Hash("abc"))
    End Sub

    <Fact>
    Public Sub UnProtectedStringGivesBackWhatProtectedStringHid()
        Dim hidden As String = service.ProtectedString("秘密 text")
        Assert.NotEqual("", hidden)
        Assert.Equal("秘密 text", service.UnProtectedString(hidden))
    End Sub

    <Fact>
    Public Sub UnProtectedStringOfTextThatIsNotBase64IsEmpty()
        Assert.Equal("", service.UnProtectedString("not base64!"))
    End Sub
End Class
