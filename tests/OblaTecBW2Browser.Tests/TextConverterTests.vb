Imports OblaTec.BW2Browser

Public Class TextConverterTests

    <Fact>
    Public Sub FormatFileSize_ShowsBytesWithoutDecimals()
        ' The number and unit are separated by a non-breaking space (ChrW 160), replaced here so
        ' the expected text can use a plain space.
        Assert.Equal("512 B", TextConverter.FormatFileSize(512).Replace(ChrW(160), " "))
    End Sub

    <Fact>
    Public Sub FormatFileSize_WithTotal_UsesTheUnitOfTheTotal()
        Dim text As String = TextConverter.FormatFileSize(512, 2048)
        ' With a total of 2048, the unit follows the total, so both numbers are shown in KB with a
        ' slash between them.
        Assert.EndsWith(" KB", text)
        Assert.Contains("/", text)
    End Sub

    <Fact>
    Public Sub SplitToIDs_And_Join_RoundTrip()
        ' The split keeps the input order, and Join uses whatever separator it is given.
        Dim ids As Long() = TextConverter.SplitToIDs("3,1,2", ",")
        Assert.Equal(New Long() {3, 1, 2}, ids)
        Assert.Equal("3;1;2", TextConverter.Join(ids, ";"))
    End Sub

    <Fact>
    Public Sub SplitToIDs_EmptyText_GivesEmptyArray()
        Assert.Empty(TextConverter.SplitToIDs("", ","))
    End Sub

    <Fact>
    Public Sub JoinIDList_SkipsEmptyAndZero_AndTurnsSemicolonsIntoCommas()
        ' "1;2" is split into 1 and 2, the empty and "0" parts are dropped, and the rest is joined
        ' with commas; when nothing else remains, the result is "0".
        Assert.Equal("1,2,5", TextConverter.JoinIDList("1;2", "", "0", "5"))
        Assert.Equal("0", TextConverter.JoinIDList("", "0"))
    End Sub

    <Theory>
    <InlineData("", False)>
    <InlineData("0", False)>
    <InlineData("1", True)>
    <InlineData("True", True)>
    Public Sub ToBoolean_ReadsTheUsualSpellings(text As String, expected As Boolean)
        Assert.Equal(expected, TextConverter.ToBoolean(text))
    End Sub

    <Fact>
    Public Sub ToBoolean_UnreadableText_GivesTheDefault()
        ' Text that is not one of the known spellings returns the second argument unchanged.
        Assert.True(TextConverter.ToBoolean("yes", True))
        Assert.False(TextConverter.ToBoolean("yes", False))
    End Sub

    <Fact>
    Public Sub EscapeSqlLIKE_EscapesWildcardsAndQuotes()
        ' With both flags set, % and _ are bracketed, * becomes %, and the text is quoted; with
        ' the second flag off, only the single quote is doubled.
        Assert.Equal("'50[%][_]a%'", TextConverter.EscapeSqlLIKE("50%_a*", True, True))
        Assert.Equal("O''Brien", TextConverter.EscapeSqlLIKE("O'Brien", False))
    End Sub

    <Fact>
    Public Sub EscapeSqlLIKE_MatchAnywhere_WrapsTextWithoutWildcards()
        ' The extra flag adds % on both sides when the text has no wildcard of its own.
        Assert.Equal("'%abc%'", TextConverter.EscapeSqlLIKE("abc", True, True, True))
    End Sub

    <Fact>
    Public Sub PhoneNumberToCallableNumber_ReplacesPlusAndRemovesBracketedPart()
        ' The bracketed (0), the space and the dash are dropped, leaving the digits 49301234
        ' behind the prefix that replaces the plus.
        Assert.Equal("00049301234", TextConverter.PhoneNumberToCallableNumber("+49 (0)30-1234", "0", "00"))
    End Sub

    <Fact>
    Public Sub PhoneNumberToSearchableString_IsTheReversedDigits()
        ' The same number, reduced to its digits without the (0), is then reversed.
        Assert.Equal(StrReverse("49301234"), TextConverter.PhoneNumberToSearchableString("+49 (0)30-1234"))
    End Sub

    <Fact>
    Public Sub SplitList_AcceptsCommasSemicolonsAndLineBreaks()
        Assert.Equal(New String() {"a", "b", "c", "d"}, TextConverter.SplitList("a,b;c" & vbCrLf & "d"))
    End Sub

    <Fact>
    Public Sub IsRtf_And_IsHtml_LookAtTheStartOfTheText()
        Assert.True(TextConverter.IsRtf("  {\rtf1 hello}"))
        ' Only a leading "{\rtf" counts, after leading spaces; one later in the text does not.
        Assert.False(TextConverter.IsRtf("hello {\rtf1}"))
        Assert.True(TextConverter.IsHtml(" <html><body/></html>"))
        Assert.True(TextConverter.IsHtml("<div>x</div>"))
        ' A plain opening tag such as <div> is accepted, but this test expects False when the
        ' first tag has an attribute.
        Assert.False(TextConverter.IsHtml("<div class=""a"">x</div>"))
    End Sub

    <Fact>
    Public Sub TextToByteArray_And_ByteArrayToText_RoundTrip()
        Dim bytes As Byte() = {0, 1, 171, 255}
        ' The bytes include 0 and 255, so both ends of the byte range must survive the text form.
        Assert.Equal(bytes, TextConverter.TextToByteArray(TextConverter.ByteArrayToText(bytes)))
    End Sub

    <Fact>
    Public Sub Base64Encode_UsesUtf8()
        Assert.Equal(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("äb")), TextConverter.Base64Encode("äb"))
        Assert.Equal("", TextConverter.Base64Encode(""))
        ' Empty text stays empty, and Nothing passes through as Nothing.
        Assert.Null(TextConverter.Base64Encode(Nothing))
    End Sub

    <Fact>
    Public Sub ObjectToString_DescribesArraysAndQuotesStrings()
        ' New Integer(2, 3) has bounds 0..2 and 0..3, so it is described as Int32 with lengths 3
        ' and 4.
        Assert.Equal("Int32(3, 4)", TextConverter.ObjectToString(New Integer(2, 3) {}))
        ' Strings are wrapped in quotes, and any quote inside them is doubled.
        Assert.Equal("""a""""b""", TextConverter.ObjectToString("a""b"))
        Assert.Equal("Nothing", TextConverter.ObjectToString(Nothing))
    End Sub

    <Fact>
    Public Sub ToText_ReadsRtf_AndLeavesPlainTextAlone()
        ' The RTF control words are stripped, and TrimEnd removes any trailing whitespace the
        ' conversion leaves.
        Assert.Equal("hello", TextConverter.ToText("{\rtf1\ansi hello}").TrimEnd())
        Assert.Equal("plain", TextConverter.ToText("plain"))
    End Sub

End Class
