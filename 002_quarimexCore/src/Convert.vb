''' <summary>
''' Static conversion helpers that turn loosely typed input into typed values and never let a parse
''' error escape: each parser catches any exception and returns the caller's default, or a fixed
''' fallback. Numeric parsers read the invariant culture. Date parsers take a named culture. A
''' second group escapes text for T-SQL literals and JavaScript strings, and FromMsTsql undoes most
''' of ToMsTsql. ToArray decodes an uploaded file through the byte-array ToString overload and
''' splits it into comma-separated rows. The private constructor means members are reached only
''' through the class name.
''' </summary>
Public NotInheritable Class Convert
    Private Sub New()

    End Sub

    Public Shared Function FromBritishDate(ByVal britishDate As String) As DateTime
        Try
            ' The es-MX culture reads day before month, so "03/04/2020" becomes 3 April 2020.
            Return DateTime.Parse(britishDate, New Globalization.CultureInfo("es-MX"))
        Catch
            Err.Clear()
            ' Any failure, including Nothing or text that is not a date, yields midnight on 1
            ' January 2000.
            Return New DateTime(2000, 1, 1, 0, 0, 0)
        End Try
    End Function

    Public Shared Function FromMsTsql(ByVal value As String) As String
        Try
            Dim output As String = Trim(value)
            ' Trim turns Nothing into an empty string, so null and blank input both return "".
            If (Len(output) > 0) Then
                output = output.Replace("''", "'")
                output = output.Replace("""""", """")
                ' Each step turns one bracketed escape made by ToMsTsql back into the plain
                ' character. Line breaks that ToMsTsql removed cannot be restored.
                output = output.Replace("[[]", "[")
                output = output.Replace("[%]", "%")
                output = output.Replace("[_]", "_")
                output = output.Replace("[--]", "--")
            End If
            Return output
        Catch
            Err.Clear()
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The result holds one String() per line. A missing file gives an empty array.
    ''' </summary>
    Public Shared Function ToArray(ByVal file As System.Web.HttpPostedFile) As Array

        Dim al As New ArrayList()

        If Not (file Is Nothing) Then
            Dim total As Integer = file.ContentLength
            ' VB sizes the array by its upper bound, so it holds exactly ContentLength bytes, and
            ' an empty file gives a zero-length array.
            Dim ba(total - 1) As Byte
            Dim howMany As Integer = file.InputStream.Read(ba, 0, total)

            If (howMany > 0) Then

                ' Text is split on CRLF only, and a trailing CRLF leaves a final empty row. For
                ' example, "a,b" CRLF "c" gives {"a","b"} and {"c"}.
                Dim Lines As Array = ToString(ba).Split(New String() {vbCrLf}, StringSplitOptions.None)

                For Each Line In Lines
                    ' The split ignores quotes, so a comma inside a quoted field still splits it.
                    al.Add(CStr(Line).Split(","c))
                Next

            End If
        End If

        Return al.ToArray

    End Function

    Public Shared Function ToBoolean(ByVal value As Object, Optional ByVal defaultValue As Boolean = False) As Boolean
        Try
            ' Only "True" or "False", in any case and with surrounding spaces, parse. "1" or "yes"
            ' returns the default.
            Return Boolean.Parse(CStr(value))
        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

    Public Shared Function ToByte(ByVal value As Object, Optional ByVal defaultValue As Byte = 0) As Byte
        Try
            Return Byte.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

    Public Shared Function ToChar(ByVal value As Object, Optional ByVal defaultValue As Char = Nothing) As Char
        Try
            ' The text must be exactly one character. "" or "ab" returns the default, which is
            ' Chr(0) unless the caller passes another.
            Return Char.Parse(CStr(value))
        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

    Public Shared Function ToDateTime(ByVal value As Object, Optional ByVal defaultValue As DateTime = #1/1/2000#, Optional ByVal cultureName As String = "") As DateTime
        Try
            ' An empty cultureName selects the invariant culture, which reads month first, so
            ' "03/04/2020" becomes 4 March 2020. An unknown culture name also falls back to the
            ' default.
            Return DateTime.Parse(CStr(value), New Globalization.CultureInfo(cultureName, True))
        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

    Public Shared Function ToDecimal(ByVal value As Object, Optional ByVal defaultValue As Decimal = 0) As Decimal
        Try
            ' The invariant culture uses "." for decimals and allows "," as a thousands separator,
            ' so "1,5" parses as 15, not 1.5.
            Return Decimal.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

    Public Shared Function ToDouble(ByVal value As Object, Optional ByVal defaultValue As Double = 0) As Double
        Try
            Return Double.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

    Public Shared Function ToInt16(ByVal value As Object, Optional ByVal defaultValue As Int16 = 0) As Int16
        Try
            ' The integer parsers reject group separators and out-of-range values. "1,000" or
            ' "40000" for Int16 returns the default.
            Return Int16.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

    Public Shared Function ToInt32(ByVal value As Object, Optional ByVal defaultValue As Int32 = 0) As Int32
        Try
            Return Int32.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

    Public Shared Function ToInt64(ByVal value As Object, Optional ByVal defaultValue As Int64 = 0) As Int64
        Try
            Return Int64.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

    Public Shared Function ToJavascript(ByVal value As String) As String
        Try
            Dim output As String = Trim(value)
            If (Len(output) > 0) Then
                ' Backslashes are doubled first so the backslashes added by later steps are not
                ' doubled again.
                output = Replace(output, "\", "\\")
                output = Replace(output, "/", "\/")
                output = Replace(output, """", "\""")
                output = Replace(output, vbCrLf, "\r\n")
                output = Replace(output, vbCr, "\r")
                output = Replace(output, vbLf, "\n")
                output = Replace(output, vbTab, "\t")
            End If
            Return output
        Catch
            Err.Clear()
            Return ""
        End Try
    End Function

    Public Shared Function ToMoney(ByVal value As Double) As String
        Try
            ' The value is rounded to two decimals with comma grouping, so 1234567.891 gives
            ' "1,234,567.89" and 0.5 gives "0.50".
            Return value.ToString("###,###,##0.00", Globalization.CultureInfo.InvariantCulture)
        Catch
            Err.Clear()
            Return ""
        End Try
    End Function

    Public Shared Function ToBritishDate(ByVal value As DateTime) As String
        Try
            ' The invariant culture keeps "/" literal, giving output such as "03/04/2020" that
            ' FromBritishDate can read back.
            Return value.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        Catch
            Err.Clear()
            Return ""
        End Try
    End Function

    Public Shared Function ToMsTsql(ByVal value As String) As String
        Try
            Dim output As String = Trim(value)
            If (Len(output) > 0) Then
                output = Replace(output, "'", "''")
                output = Replace(output, """", """""")
                ' "[" is escaped before "%" and "_" so the brackets those steps add are not
                ' escaped again. For example, "50%_x" becomes "50[%][_]x".
                output = Replace(output, "[", "[[]")
                output = Replace(output, "%", "[%]")
                output = Replace(output, "_", "[_]")
                output = Replace(output, "--", "[--]")
                ' Line breaks are dropped, not escaped.
                output = Replace(output, vbCrLf, "")
                output = Replace(output, vbCr, "")
                output = Replace(output, vbLf, "")
            End If
            Return output
        Catch
            Err.Clear()
            Return ""
        End Try
    End Function

    Public Shared Function ToSingle(ByVal value As Object, Optional ByVal defaultValue As Single = 0) As Single
        Try
            Return Single.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

    Public Shared Function ToString(ByVal array() As Byte) As String
        Try
            Dim encoding As New System.Text.UTF8Encoding()
            ' Bytes are decoded as UTF-8. A Nothing array returns "".
            Return encoding.GetString(array)
        Catch
            Err.Clear()
            Return ""
        End Try
    End Function

    Public Shared Function ToString(ByVal value As Object, Optional ByVal defaultValue As String = "") As String
        Try
            ' Non-string values go through CStr, so True becomes "True".
            If (value Is Nothing) Then Return defaultValue Else Return CStr(value)

        Catch
            Err.Clear()
            Return defaultValue
        End Try
    End Function

End Class
