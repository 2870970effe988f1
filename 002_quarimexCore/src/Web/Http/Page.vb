Imports System.Web
Imports System.Text
Imports quarimex.Core.Data.SqlServer
Imports System.Text.RegularExpressions
Imports quarimex.Core.Security.Strings

Namespace Web.Http
''' <summary>
''' Provides http page handling and utilities
''' </summary>
Public NotInheritable Class Page

#Region " HTML "

    ''' <summary>
    ''' Builds option elements as HTML text and leaves the enclosing select tag to the caller. Each
    ''' overload returns an empty string when there is no current context, no records or no column
    ''' name.
    ''' </summary>
    Public NotInheritable Class Html
        ''' <summary>
        ''' Fills a combobox HTML block.
        ''' </summary>
        ''' <param name="selectedValue">Selected value.</param>
        ''' <param name="data">The records collection.</param>
        ''' <param name="dataIdentifierColumnName">The identifier column. This will be used as value attribute of HTML options.</param>
        ''' <param name="dataTextDisplayedColumnName">The display column.</param>
        ''' <param name="formatTextColumnToTitleCase">If True, convert the displayed column to proper case text.</param>
        Public Shared Function FillComboBox(ByVal selectedValue As String, ByVal data As Dictionary(Of String, Object)(), ByVal dataIdentifierColumnName As String, ByVal dataTextDisplayedColumnName As String, Optional ByVal formatTextColumnToTitleCase As Boolean = True) As String
            Dim context As System.Web.HttpContext = System.Web.HttpContext.Current
            Dim html As New StringBuilder()

            ' IsArray is False for Nothing, so a null array gives an empty string rather than an
            ' error.
            If Not IsNothing(context) AndAlso IsArray(data) AndAlso data.Length > 0 AndAlso Len(dataTextDisplayedColumnName) > 0 AndAlso Len(dataIdentifierColumnName) > 0 Then
                For Each item As Dictionary(Of String, Object) In data
                    Dim selected As String
                    Dim dataTextValue As String
                    Dim optionValue As String = Trim(Convert.ToString(item(dataIdentifierColumnName), ""))

                    ' The Dictionary indexer throws when the column is missing, and a Nothing
                    ' value throws on ToString. Nothing here catches either.
                    dataTextValue = Trim(item(dataTextDisplayedColumnName).ToString())
                    selected = String.Empty

                    If (formatTextColumnToTitleCase) Then
                        ' ProperCase capitalizes each word and lowercases the rest: "ANN SMITH"
                        ' becomes "Ann Smith", and "McKay" becomes "Mckay".
                        dataTextValue = StrConv(dataTextValue, VbStrConv.ProperCase)
                    End If

                    ' The comparison uses the trimmed value and is case-sensitive under the
                    ' default binary comparison. Every matching record is marked selected.
                    If StrComp(optionValue, selectedValue) = 0 Then
                        selected = " selected=""selected"""
                    End If

                    ' The value and the text are both HTML-encoded. The selected attribute is a
                    ' fixed literal.
                    html.AppendFormat("<option value=""{0}""{1}>{2}</option>", context.Server.HtmlEncode(optionValue), selected, context.Server.HtmlEncode(dataTextValue))
                Next
            End If

            Return html.ToString()
        End Function

        ''' <summary>
        ''' Fills a combobox HTML block.
        ''' </summary>
        ''' <param name="selectedValue">Selected value.</param>
        ''' <param name="data">The records collection.</param>
        ''' <param name="identifierColumnName">The identifier column. This will be used as value attribute of HTML options.</param>
        ''' <param name="displayedTextColumnsNames">The display columns names.</param>
        ''' <param name="displayedTextColumnsSeparator">Value separator.</param>
        Public Shared Function FillComboBox(ByVal selectedValue As String, ByVal data As Dictionary(Of String, Object)(), ByVal identifierColumnName As String, ByVal displayedTextColumnsNames As String(), Optional ByVal formatTextColumnToTitleCase As Boolean = True, Optional ByVal displayedTextColumnsSeparator As String = ", ") As String
            Dim context As HttpContext = HttpContext.Current
            Dim html As New StringBuilder()

            If Not IsNothing(context) AndAlso IsArray(data) AndAlso data.Length > 0 AndAlso IsArray(displayedTextColumnsNames) AndAlso displayedTextColumnsNames.Length > 0 AndAlso Len(identifierColumnName) > 0 Then
                For Each record As Dictionary(Of String, Object) In data
                    Dim optionValue As String = Trim(Convert.ToString(record(identifierColumnName), ""))
                    Dim dataTextValueBuilder As New StringBuilder()
                    Dim selected As String = String.Empty
                    Dim dataTextValue As String = String.Empty
                    Dim currentDataTextValue As String
                    Dim currentDisplayedTextColumnName As String

                    If StrComp(optionValue, selectedValue) = 0 Then
                        selected = " selected=""selected"""
                    End If

                    ' Each column is followed by the separator, and the last separator is cut off
                    ' below. "Doe" and "John" with ", " give "Doe, John, " and then "Doe, John".
                    ' Unlike the single-column overload, the column texts are not trimmed.
                    For Each currentDisplayedTextColumnName In displayedTextColumnsNames
                        currentDataTextValue = record(currentDisplayedTextColumnName).ToString()
                        dataTextValueBuilder.AppendFormat("{0}{1}", currentDataTextValue, displayedTextColumnsSeparator)
                    Next

                    dataTextValue = dataTextValueBuilder.ToString()
                    ' At least one column is required above, so at least one separator was
                    ' appended and the length cannot go negative.
                    dataTextValue = Left(dataTextValue, Len(dataTextValue) - Len(displayedTextColumnsSeparator))

                    If formatTextColumnToTitleCase Then
                        ' Case is applied after joining, so it covers all columns together.
                        dataTextValue = StrConv(dataTextValue, VbStrConv.ProperCase)
                    End If

                    html.AppendFormat("<option value=""{0}""{1}>{2}</option>", context.Server.HtmlEncode(optionValue), selected, context.Server.HtmlEncode(dataTextValue))
                Next
            End If

            Return html.ToString()
        End Function

        ''' <summary>
        ''' Fills a combobox HTML block.
        ''' </summary>
        ''' <param name="selectedValue">Selected value.</param>
        ''' <param name="data">The records collection.</param>
        ''' <param name="dataIdentifierColumnName">The identifier column. This will be used as value attribute of HTML options.</param>
        ''' <param name="dataTextDisplayedColumnName">The display column.</param>
        ''' <param name="formatTextColumnToTitleCase">If True, convert the displayed column to proper case text.</param>
        Public Shared Function FillComboBox(ByVal selectedValue As String, ByVal data As Hashtable(), ByVal dataIdentifierColumnName As String, ByVal dataTextDisplayedColumnName As String, Optional ByVal formatTextColumnToTitleCase As Boolean = True) As String
            Dim context As System.Web.HttpContext = System.Web.HttpContext.Current
            Dim html As New StringBuilder()

            If Not IsNothing(context) AndAlso IsArray(data) AndAlso data.Length > 0 AndAlso Len(dataTextDisplayedColumnName) > 0 AndAlso Len(dataIdentifierColumnName) > 0 Then
                For Each item As Hashtable In data
                    Dim selected As String
                    Dim dataTextValue As String
                    Dim optionValue As String = Trim(Convert.ToString(item(dataIdentifierColumnName), ""))

                    ' A Hashtable returns Nothing for a missing column, so ToString throws here,
                    ' and nothing catches it.
                    dataTextValue = Trim(item(dataTextDisplayedColumnName).ToString())
                    selected = String.Empty

                    If (formatTextColumnToTitleCase) Then
                        dataTextValue = StrConv(dataTextValue, VbStrConv.ProperCase)
                    End If

                    If StrComp(optionValue, selectedValue) = 0 Then
                        selected = " selected=""selected"""
                    End If

                    html.AppendFormat("<option value=""{0}""{1}>{2}</option>", context.Server.HtmlEncode(optionValue), selected, context.Server.HtmlEncode(dataTextValue))
                Next
            End If

            Return html.ToString()
        End Function

        ''' <summary>
        ''' Fills a combobox HTML block.
        ''' </summary>
        ''' <param name="selectedValue">Selected value.</param>
        ''' <param name="data">The records collection.</param>
        ''' <param name="identifierColumnName">The identifier column. This will be used as value attribute of HTML options.</param>
        ''' <param name="displayedTextColumnsNames">The display columns names.</param>
        ''' <param name="displayedTextColumnsSeparator">Value separator.</param>
        Public Shared Function FillComboBox(ByVal selectedValue As String, ByVal data As Hashtable(), ByVal identifierColumnName As String, ByVal displayedTextColumnsNames As String(), Optional ByVal formatTextColumnToTitleCase As Boolean = True, Optional ByVal displayedTextColumnsSeparator As String = ", ") As String
            Dim context As HttpContext = HttpContext.Current
            Dim html As New StringBuilder()

            ' Only the first record is checked for the identifier column.
            If Not IsNothing(context) AndAlso IsArray(data) AndAlso data.Length > 0 AndAlso IsArray(displayedTextColumnsNames) AndAlso displayedTextColumnsNames.Length > 0 AndAlso Len(identifierColumnName) > 0 AndAlso data(0).Contains(identifierColumnName) Then
                For Each record As Hashtable In data
                    Dim optionValue As String = Trim(Convert.ToString(record(identifierColumnName), ""))
                    Dim dataTextValueBuilder As New StringBuilder()
                    Dim selected As String = String.Empty
                    Dim dataTextValue As String = String.Empty
                    Dim currentDataTextValue As String
                    Dim currentDisplayedTextColumnName As String

                    If StrComp(optionValue, selectedValue) = 0 Then
                        selected = " selected=""selected"""
                    End If

                    For Each currentDisplayedTextColumnName In displayedTextColumnsNames
                        ' A missing column gives Nothing from the Hashtable, which throws on
                        ' ToString.
                        currentDataTextValue = record(currentDisplayedTextColumnName).ToString()
                        dataTextValueBuilder.AppendFormat("{0}{1}", currentDataTextValue, displayedTextColumnsSeparator)
                    Next

                    dataTextValue = dataTextValueBuilder.ToString()
                    dataTextValue = Left(dataTextValue, Len(dataTextValue) - Len(displayedTextColumnsSeparator))

                    If formatTextColumnToTitleCase Then
                        dataTextValue = StrConv(dataTextValue, VbStrConv.ProperCase)
                    End If

                    html.AppendFormat("<option value=""{0}""{1}>{2}</option>", context.Server.HtmlEncode(optionValue), selected, context.Server.HtmlEncode(dataTextValue))
                Next
            End If

            Return html.ToString()
        End Function

        ''' <summary>
        ''' Removes HTML tags.
        ''' </summary>
        ''' <param name="html">The HTML block.</param>
        ''' <returns>The html block without HTML tags.</returns>
        Public Shared Function RemoveTags(ByVal html As String) As String
            ' Trim turns Nothing into an empty string, so null input returns String.Empty.
            html = Trim(html)

            If Len(html) > 0 Then
                ' Removes every run from "<" to the next ">", so "a<b>c</b>" becomes "ac". A "<"
                ' with no later ">" is kept, and entities are not decoded. The result is not
                ' trimmed again, so "<p> x" gives " x".
                Return New Regex("<[^>]*>", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.CultureInvariant).Replace(html, "")
            Else
                Return String.Empty
            End If
        End Function
    End Class

#End Region

#Region " Javascript "

    ''' <summary>
    ''' Builds script statements that fill the options of a named element in the first form of the
    ''' page, or of the parent page. No HTTP context is needed, and the script is returned without
    ''' script tags.
    ''' </summary>
    Public NotInheritable Class Javascript
        ''' <summary>
        ''' Fills a combobox HTML block.
        ''' </summary>
        ''' <param name="name">The select name attribute.</param>
        ''' <param name="startIndex">The options starting index.</param>
        ''' <param name="selectedValue">Selected value.</param>
        ''' <param name="data">The records collection.</param>
        ''' <param name="dataValuesColumnName">The value column. This will be used as value attribute of HTML options.</param>
        ''' <param name="dataTextsColumnNames">The text columns.</param>
        ''' <param name="formatTextColumnToTitleCase">If True, convert the displayed column to proper case text.</param>
        ''' <param name="useParentPrefix">If True the options will be inject into the parent page instead of the current one.</param>
        Public Shared Function FillComboBox(ByVal name As String, ByVal startIndex As Integer, ByVal selectedValue As String, ByVal data As Dictionary(Of String, Object)(), ByVal dataValuesColumnName As String, ByVal dataTextsColumnNames As String(), Optional ByVal formatTextColumnToTitleCase As Boolean = True, Optional ByVal useParentPrefix As Boolean = False, Optional ByVal dataTextColumnNamesSeparator As String = ", ") As String
            Dim javascript As New System.Text.StringBuilder()
            Dim prefix As String = String.Empty

            ' Returns an empty string when startIndex is negative or when the data or column names
            ' are missing.
            If IsArray(data) AndAlso data.Length > 0 _
               AndAlso IsArray(dataTextsColumnNames) AndAlso dataTextsColumnNames.Length > 0 _
               AndAlso Len(dataValuesColumnName) > 0 _
               AndAlso startIndex >= 0 Then

                If useParentPrefix Then
                    prefix = "parent."
                End If

                For Each item As Dictionary(Of String, Object) In data
                    Dim textColumn As String
                    Dim optionValue As String = CType(item(dataValuesColumnName), String)

                    ' The name is inserted as given, so it must be valid inside a double-quoted
                    ' string. The Option text literal opened here is closed after the text
                    ' columns.
                    javascript.AppendFormat("{0}document.forms[0].elements[""{1}""].options[{2}] = new Option(""", prefix, name, startIndex)

                    For Each textColumn In dataTextsColumnNames
                        If formatTextColumnToTitleCase Then
                            javascript.Append(Convert.ToJavascript(StrConv(CType(item(textColumn), String), VbStrConv.ProperCase)))
                        Else
                            javascript.Append(Convert.ToJavascript(CType(item(textColumn), String)))
                        End If

                        javascript.Append(dataTextColumnNamesSeparator)
                    Next
                    javascript.Length -= Len(dataTextColumnNamesSeparator)

                    ' Closes the text literal and passes the escaped value as the Option value.
                    javascript.AppendFormat(""",""{0}"");", Convert.ToJavascript(optionValue))

                    ' This overload compares the raw value, before escaping.
                    If StrComp(optionValue, selectedValue) = 0 Then
                        javascript.AppendFormat("{0}document.forms[0].elements[""{1}""].options[{2}].selected=true;", prefix, name, startIndex)
                        javascript.Append(vbCrLf)
                    End If

                    ' startIndex is passed ByVal, so the caller's variable is unchanged. With
                    ' startIndex 1 and three records the options fill slots 1 to 3, and slot 0 is
                    ' left as it was.
                    startIndex = startIndex + 1
                Next
            End If

            Return javascript.ToString()
        End Function

        ''' <summary>
        ''' Fills a combobox HTML block.
        ''' </summary>
        ''' <param name="name">The select name attribute.</param>
        ''' <param name="startIndex">The options starting index.</param>
        ''' <param name="selectedValue">Selected value.</param>
        ''' <param name="data">The records collection.</param>
        ''' <param name="dataIdentifierColumnName">The identifier column. This will be used as value attribute of HTML options.</param>
        ''' <param name="dataTextDisplayedColumnName">The display column.</param>
        ''' <param name="formatTextColumnToTitleCase">If True, convert the displayed column to proper case text.</param>
        ''' <param name="useParentPrefix">If True the options will be inject into the parent page instead of the current one.</param>
        Public Shared Function FillComboBox(ByVal name As String, ByVal startIndex As Integer, ByVal selectedValue As String, ByVal data As Dictionary(Of String, Object)(), ByVal dataIdentifierColumnName As String, ByVal dataTextDisplayedColumnName As String, Optional ByVal formatTextColumnToTitleCase As Boolean = True, Optional ByVal useParentPrefix As Boolean = False) As String
            Dim javascript As New System.Text.StringBuilder()
            Dim prefix As String = String.Empty

            If IsArray(data) AndAlso data.Length > 0 AndAlso Len(dataTextDisplayedColumnName) > 0 AndAlso Len(dataIdentifierColumnName) > 0 AndAlso startIndex >= 0 Then
                If useParentPrefix Then
                    prefix = "parent."
                End If

                For Each item As Dictionary(Of String, Object) In data
                    ' The Dictionary indexer throws for a missing column, and ToString throws on
                    ' Nothing.
                    Dim jsValue As String = Convert.ToJavascript(item(dataIdentifierColumnName).ToString())
                    Dim dataTextValue As String

                    dataTextValue = item(dataTextDisplayedColumnName).ToString()

                    If (formatTextColumnToTitleCase) Then
                        ' Case is changed before escaping, so it works on the raw text rather than
                        ' on escaped output.
                        dataTextValue = StrConv(dataTextValue, VbStrConv.ProperCase)
                    End If

                    dataTextValue = Convert.ToJavascript(dataTextValue)

                    javascript.AppendFormat("{0}document.forms[0].elements[""{1}""].options[{2}] = new Option(""{3}"",""{4}"");", prefix, name, startIndex, dataTextValue, jsValue)

                    ' This overload compares the escaped value, so selectedValue matches only in
                    ' its escaped form.
                    If StrComp(jsValue, selectedValue) = 0 Then
                        javascript.AppendFormat("{0}document.forms[0].elements[""{1}""].options[{2}].selected = true;", prefix, name, startIndex)
                    End If

                    startIndex = startIndex + 1
                Next
            End If

            Return javascript.ToString()
        End Function

        ''' <summary>
        ''' Fills a combobox HTML block.
        ''' </summary>
        ''' <param name="name">The select name attribute.</param>
        ''' <param name="startIndex">The options starting index.</param>
        ''' <param name="selectedValue">Selected value.</param>
        ''' <param name="data">The records collection.</param>
        ''' <param name="dataIdentifierColumnName">The identifier column. This will be used as value attribute of HTML options.</param>
        ''' <param name="dataTextDisplayedColumnName">The display column.</param>
        ''' <param name="formatTextColumnToTitleCase">If True, convert the displayed column to proper case text.</param>
        ''' <param name="useParentPrefix">If True the options will be inject into the parent page instead of the current one.</param>
        Public Shared Function FillComboBox(ByVal name As String, ByVal startIndex As Integer, ByVal selectedValue As String, ByVal data As Hashtable(), ByVal dataIdentifierColumnName As String, ByVal dataTextDisplayedColumnName As String, Optional ByVal formatTextColumnToTitleCase As Boolean = True, Optional ByVal useParentPrefix As Boolean = False) As String
            Dim javascript As New System.Text.StringBuilder()
            Dim prefix As String = String.Empty

            If IsArray(data) AndAlso data.Length > 0 AndAlso Len(dataTextDisplayedColumnName) > 0 AndAlso Len(dataIdentifierColumnName) > 0 AndAlso startIndex >= 0 Then
                If useParentPrefix Then
                    prefix = "parent."
                End If

                For Each item As Hashtable In data
                    ' A Hashtable gives Nothing for a missing column, so ToString throws.
                    Dim jsValue As String = Convert.ToJavascript(item(dataIdentifierColumnName).ToString())
                    Dim dataTextValue As String

                    dataTextValue = item(dataTextDisplayedColumnName).ToString()

                    If (formatTextColumnToTitleCase) Then
                        dataTextValue = StrConv(dataTextValue, VbStrConv.ProperCase)
                    End If

                    dataTextValue = Convert.ToJavascript(dataTextValue)

                    javascript.AppendFormat("{0}document.forms[0].elements[""{1}""].options[{2}] = new Option(""{3}"",""{4}"");", prefix, name, startIndex, dataTextValue, jsValue)

                    If StrComp(jsValue, selectedValue) = 0 Then
                        javascript.AppendFormat("{0}document.forms[0].elements[""{1}""].options[{2}].selected = true;", prefix, name, startIndex)
                    End If

                    startIndex = startIndex + 1
                Next
            End If

            Return javascript.ToString()
        End Function

        ''' <summary>
        ''' Fills a combobox HTML block.
        ''' </summary>
        ''' <param name="name">The select name attribute.</param>
        ''' <param name="startIndex">The options starting index.</param>
        ''' <param name="selectedValue">Selected value.</param>
        ''' <param name="data">The records collection.</param>
        ''' <param name="dataIdentifierColumnName">The identifier column. This will be used as value attribute of HTML options.</param>
        ''' <param name="dataTextDisplayedColumnName">The display column.</param>
        ''' <param name="formatTextColumnToTitleCase">If True, convert the displayed column to proper case text.</param>
        ''' <param name="useParentPrefix">If True the options will be inject into the parent page instead of the current one.</param>
        Public Shared Function FillComboBox(ByVal name As String, ByVal startIndex As Integer, ByVal selectedValue As String, ByVal data As SortedList(), ByVal dataIdentifierColumnName As String, ByVal dataTextDisplayedColumnName As String, Optional ByVal formatTextColumnToTitleCase As Boolean = True, Optional ByVal useParentPrefix As Boolean = False) As String
            Dim javascript As New System.Text.StringBuilder()
            Dim prefix As String = String.Empty

            If IsArray(data) AndAlso data.Length > 0 AndAlso Len(dataTextDisplayedColumnName) > 0 AndAlso Len(dataIdentifierColumnName) > 0 AndAlso startIndex >= 0 Then
                If useParentPrefix Then
                    prefix = "parent."
                End If

                For Each item As SortedList In data
                    ' A SortedList also gives Nothing for a missing key, so ToString throws.
                    Dim jsValue As String = Convert.ToJavascript(item(dataIdentifierColumnName).ToString())
                    Dim dataTextValue As String

                    dataTextValue = item(dataTextDisplayedColumnName).ToString()

                    If (formatTextColumnToTitleCase) Then
                        dataTextValue = StrConv(dataTextValue, VbStrConv.ProperCase)
                    End If

                    dataTextValue = Convert.ToJavascript(dataTextValue)

                    javascript.AppendFormat("{0}document.forms[0].elements[""{1}""].options[{2}] = new Option(""{3}"",""{4}"");", prefix, name, startIndex, dataTextValue, jsValue)

                    If StrComp(jsValue, selectedValue) = 0 Then
                        javascript.AppendFormat("{0}document.forms[0].elements[""{1}""].options[{2}].selected = true;", prefix, name, startIndex)
                    End If

                    startIndex = startIndex + 1
                Next
            End If

            Return javascript.ToString()
        End Function

        Private Sub New()
            'dummy
        End Sub
    End Class

#End Region


    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        ' The typed overloads read the parameter through the private overload with T-SQL escaping
        ' before converting it. An empty or whitespace-only parameter returns defaultValue with no
        ' conversion. Passing the enum value selects the private string overload.
        Dim parameter As String = GetParameter(name, Page.SqlDialect.MsTransactSql)
        GetParameter = defaultValue

        If Len(parameter) > 0 Then
            GetParameter = Convert.ToBoolean(parameter, defaultValue)
        End If
    End Function

    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As Byte) As Byte
        ' A plain Byte second argument resolves here, not to the private overload, which takes the
        ' SqlDialect enum.
        Dim parameter As String = GetParameter(name, Page.SqlDialect.MsTransactSql)
        GetParameter = defaultValue

        If Len(parameter) > 0 Then
            GetParameter = Convert.ToByte(parameter, defaultValue)
        End If
    End Function

    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As Char) As Char
        Dim parameter As String = GetParameter(name, Page.SqlDialect.MsTransactSql)
        GetParameter = defaultValue

        If Len(parameter) > 0 Then
            GetParameter = Convert.ToChar(parameter, defaultValue)
        End If
    End Function

    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As Date, Optional ByVal cultureName As String = "") As Date
        Dim parameter As String = GetParameter(name, Page.SqlDialect.MsTransactSql)
        GetParameter = defaultValue

        If Len(parameter) > 0 Then
            ' cultureName is passed through to the conversion and is empty by default.
            GetParameter = Convert.ToDateTime(parameter, defaultValue, cultureName)
        End If
    End Function

    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As Decimal) As Decimal
        Dim parameter As String = GetParameter(name, Page.SqlDialect.MsTransactSql)
        GetParameter = defaultValue

        If Len(parameter) > 0 Then
            GetParameter = Convert.ToDecimal(parameter, defaultValue)
        End If
    End Function

    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As Double) As Double
        Dim parameter As String = GetParameter(name, Page.SqlDialect.MsTransactSql)
        GetParameter = defaultValue

        If Len(parameter) > 0 Then
            GetParameter = Convert.ToDouble(parameter, defaultValue)
        End If
    End Function

    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim parameter As String = GetParameter(name, Page.SqlDialect.MsTransactSql)
        GetParameter = defaultValue

        If Len(parameter) > 0 Then
            GetParameter = Convert.ToInt32(parameter, defaultValue)
        End If
    End Function

    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As Long) As Long
        Dim parameter As String = GetParameter(name, Page.SqlDialect.MsTransactSql)
        GetParameter = defaultValue

        If Len(parameter) > 0 Then
            GetParameter = Convert.ToInt64(parameter, defaultValue)
        End If
    End Function

    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As Short) As Short
        Dim parameter As String = GetParameter(name, Page.SqlDialect.MsTransactSql)
        GetParameter = defaultValue

        If Len(parameter) > 0 Then
            GetParameter = Convert.ToInt16(parameter, defaultValue)
        End If
    End Function

    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As Single) As Single
        Dim parameter As String = GetParameter(name, Page.SqlDialect.MsTransactSql)
        GetParameter = defaultValue

        If Len(parameter) > 0 Then
            GetParameter = Convert.ToSingle(parameter, defaultValue)
        End If
    End Function

    ''' <summary>
    ''' Returns the specified URL query string parameter from the Request clause or Form collection of the requesting page. This method handles incoming text encoding
    ''' </summary>
    ''' <param name="name">The HTTP query string parameter.</param>
    ''' <param name="defaultValue">If the parameter is not present, this value is returned.</param>
    Public Overloads Shared Function GetParameter(ByVal name As String, ByVal defaultValue As String, Optional ByVal sqlDialect As Page.SqlDialect = Page.SqlDialect.MsTransactSql) As String
        ' With SqlDialect.None the trimmed raw value is returned. Otherwise the dialect decides
        ' the escaping.
        Dim parameter As String = GetParameter(name, sqlDialect)

        If Len(parameter) = 0 Then
            ' defaultValue is returned as given, without the escaping applied to request values.
            parameter = defaultValue
        End If

        Return parameter
    End Function

    ''' <summary>
    ''' Gets current page protocol and path.
    ''' </summary>
    ''' <returns>A string representing the current page protocol and path.</returns>
    ''' <remarks>If the current page is https://localhost/default.aspx the function will return https://localhost:443/ </remarks>
    Public Shared Function GetUrlPath() As String
        Dim i As Integer
        Dim urlPath As StringBuilder
        Dim elements() As String
        Dim protocol As String = "https"
        ' With no current context this throws, and nothing here catches it.
        Dim context As HttpContext = HttpContext.Current

        elements = context.Request.ServerVariables("URL").Split("/"c)

        ' Only the value "off" gives http. Any other value, including an empty one, gives https.
        If StrComp(LCase(context.Request.ServerVariables("HTTPS")), "off") = 0 Then
            protocol = "http"
        End If

        urlPath = New StringBuilder()
        urlPath.AppendFormat("{0}://{1}:{2}/", protocol, context.Request.ServerVariables("SERVER_NAME"), context.Request.ServerVariables("SERVER_PORT"))

        For i = 1 To elements.Length - 2
            urlPath.AppendFormat("{0}/", elements(i))
        Next

        Return urlPath.ToString()
    End Function

    ''' <summary>
    ''' Gets current page url.
    ''' </summary>
    ''' <returns>Returns a string representing the current page url.</returns>
    Public Shared ReadOnly Property CurrentPageQueryString() As String
        Get
            Dim sendBack As String = String.Empty

            Try
                Dim context As HttpContext = HttpContext.Current
                ' The whole path and query are URL-encoded so the result can sit as one
                ' query-string value: "/a.aspx?id=5" becomes "%2fa.aspx%3fid%3d5". The "?" is
                ' added even when the query string is empty.
                sendBack = context.Server.UrlEncode(String.Format("{0}?{1}", context.Request.ServerVariables("URL"), context.Request.QueryString))
            Catch
                Err.Clear()
                ' With no context, or on any failure, the result is empty.
                sendBack = String.Empty
            End Try

            Return sendBack
        End Get
    End Property

    ''' <summary>
    ''' Returns the current script file name.
    ''' </summary>
    Public Shared ReadOnly Property Name() As String
        Get
            Dim context As HttpContext = HttpContext.Current
            Dim sendBack As String = String.Empty
            ' "/app/page.aspx" gives "page.aspx", and a name ending in "/" gives an empty string.
            ' With no current context this throws.
            Dim scriptName As String = context.Request.ServerVariables("SCRIPT_NAME")
            Dim elements As Array = scriptName.Split("/"c)

            If elements.Length > 0 Then
                sendBack = CStr(elements.GetValue(elements.Length - 1))
            End If

            Return sendBack
        End Get
    End Property

#Region " Utility methods "

    ''' <summary>
    ''' Selects the escaping GetParameter applies. None returns the trimmed value unchanged, and
    ''' MsTransactSql passes it through Convert.ToMsTsql.
    ''' </summary>
    Public Enum SqlDialect As Byte
        None = 0
        MsTransactSql = 1
    End Enum

    Private Overloads Shared Function GetParameter(ByVal name As String, Optional ByVal dialect As Page.SqlDialect = Page.SqlDialect.MsTransactSql) As String
        Dim context As HttpContext = HttpContext.Current
        GetParameter = String.Empty

        If Not IsNothing(context) AndAlso Len(name) > 0 Then
            ' The form value takes precedence, and the query string is read only when the trimmed
            ' form value is empty. CStr of a missing item gives Nothing, which Trim turns into an
            ' empty string.
            GetParameter = Trim(CStr(context.Request.Form.Item(name)))

            If Len(GetParameter) = 0 Then
                GetParameter = Trim(CStr(context.Request.QueryString.Item(name)))
            End If
        End If

        ' Escaping runs even for an empty result or when there is no context.
        Select Case dialect
            Case SqlDialect.MsTransactSql
                GetParameter = Convert.ToMsTsql(GetParameter)
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Private so the shared-only class cannot be instantiated.
    ''' </summary>
    Private Sub New()
        'dummy
    End Sub
End Class
End Namespace
