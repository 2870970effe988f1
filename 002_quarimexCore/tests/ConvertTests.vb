Imports Xunit

''' <summary>
''' The tests check that Convert's To* functions trim and parse loose text, and that they return the
''' given default instead of throwing when the input is null, empty, out of range or unparseable.
''' </summary>
Public Class ConvertTests

    <Fact>
    Public Sub ConvertsLooseValuesAndFallsBackToDefaults()
        ' The surrounding spaces are accepted.
        Assert.Equal(42, Convert.ToInt32(" 42 "))
        Assert.Equal(1.5D, Convert.ToDecimal("1.5"))
        Assert.True(Convert.ToBoolean("TRUE"))
        Assert.True(Convert.ToBoolean("yes", True))
        ' 300 is above Byte's maximum of 255, so the default 7 comes back.
        Assert.Equal(CByte(7), Convert.ToByte("300", 7))
        ' A two-character string cannot become one Char.
        Assert.Equal("x"c, Convert.ToChar("ab", "x"c))
        Assert.Equal(2.0, Convert.ToDouble("n/a", 2))
        ' 70000 is above Int16's maximum of 32767.
        Assert.Equal(CShort(3), Convert.ToInt16("70000", 3))
        Assert.Equal(5L, Convert.ToInt64(Nothing, 5))
        Assert.Equal(1.0F, Convert.ToSingle("", 1))
        Assert.Equal("d", Convert.ToString(DBNull.Value, "d"))
        Assert.Equal("d", Convert.ToString(Nothing, "d"))
        ' Month 31 does not exist, so with no default given the result is 1/1/2000.
        Assert.Equal(#1/1/2000#, Convert.ToDateTime("31/31/2025"))
        ' The day-first es-MX culture reads 31/12/2025 as 31 December.
        Assert.Equal(#12/31/2025#, Convert.ToDateTime("31/12/2025", #1/1/2000#, "es-MX"))
        ' An unknown culture name gives the default even for an ISO date that could otherwise be
        ' read.
        Assert.Equal(#1/1/2000#, Convert.ToDateTime("2025-12-31", #1/1/2000#, "xx-NOPE"))
    End Sub

    <Fact>
    Public Sub FromBritishDateReadsDayFirstOrGivesTheYear2000()
        Assert.Equal(#12/31/2025#, Convert.FromBritishDate("31/12/2025"))
        ' Read day first, 12/31 asks for month 31, so the result falls back to the year 2000.
        Assert.Equal(#1/1/2000#, Convert.FromBritishDate("12/31/2025"))
    End Sub

    <Fact>
    Public Sub MsTsqlEscapesRoundTripAndDropLineBreaks()
        Dim text As String = "O'Neil said ""50%_off"" [x] -- end"
        ' Quotes are doubled, while %, _ and [ are put in brackets so they match literally in
        ' LIKE, and "--" is also put in brackets.
        Assert.Equal("O''Neil said """"50[%][_]off"""" [[]x] [--] end", Convert.ToMsTsql(text))
        Assert.Equal(text, Convert.FromMsTsql(Convert.ToMsTsql(text)))
        ' The CR and LF are removed outright and not replaced with a space.
        Assert.Equal("ab", Convert.ToMsTsql("a" & vbCrLf & "b"))
        Assert.Equal("", Convert.ToMsTsql(Nothing))
    End Sub

    <Fact>
    Public Sub ToJavascriptEscapesForADoubleQuotedLiteral()
        ' The backslash and the double quote are escaped, and so is the "/" after "<", so that the
        ' text cannot close an enclosing script block; the single quote is left as it is.
        Assert.Equal("a\\b \""q\"" <\/script>\r\n\t'", Convert.ToJavascript("a\b ""q"" </script>" & vbCrLf & vbTab & "'"))
    End Sub

    <Fact>
    Public Sub FormatsMoneyAndBritishDates()
        ' The value is rounded to two decimals, with thousands separators.
        Assert.Equal("1,234,567.89", Convert.ToMoney(1234567.891))
        Assert.Equal("0.50", Convert.ToMoney(0.5))
        Assert.Equal("-12.00", Convert.ToMoney(-12))
        ' The day comes first and the time of day is dropped.
        Assert.Equal("05/03/2026", Convert.ToBritishDate(#3/5/2026 10:30:00 PM#))
    End Sub

End Class
