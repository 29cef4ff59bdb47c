Imports ChatRoom
Imports Xunit

''' <summary>
''' Checks that ConvertFromUTF8 and ConvertToUTF8 undo each other, and that ASCII text, a
''' non-breaking space or a False flag leave the text as it was.
''' </summary>
Public Class mUTF8Tests

    <Fact>
    Public Sub ConvertsWordsBetweenUTF8AndANSI()
        ' The character é is the UTF-8 bytes C3 A9, which read as ANSI give Ã©.
        Dim ansi As String = mUTF8.ConvertFromUTF8("héllo wörld", True)
        Assert.Equal("hÃ©llo wÃ¶rld", ansi)
        Assert.Equal("héllo wörld", mUTF8.ConvertToUTF8(ansi, True))
        Assert.Equal("€uro", mUTF8.ConvertToUTF8(mUTF8.ConvertFromUTF8("€uro", True), True))
        Assert.Equal("plain  ascii  text", mUTF8.ConvertFromUTF8("plain  ascii  text", True))
        Assert.Equal("plain  ascii  text", mUTF8.ConvertToUTF8("plain  ascii  text", True))
        Assert.Equal("a" & ChrW(160) & "b c", mUTF8.ConvertFromUTF8("a" & ChrW(160) & "b c", True))
        Assert.Equal("héllo wörld", mUTF8.ConvertFromUTF8("héllo wörld", False))
        Assert.Equal("hÃ©llo", mUTF8.ConvertToUTF8("hÃ©llo", False))
    End Sub

End Class
