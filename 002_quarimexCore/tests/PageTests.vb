Imports quarimex.Core.Web.Http
Imports quarimex.Core.Web.Net
Imports Xunit

''' <summary>
''' The tests check the script and HTML helpers on Page and the e-mail address check.
''' </summary>
Public Class PageTests

    ''' <summary>
    ''' Each call builds fresh rows, so the Hashtable and SortedList copies hold the same data; the
    ''' second name has embedded quotes to test escaping.
    ''' </summary>
    Private Shared Function Records() As Dictionary(Of String, Object)()
        Return {New Dictionary(Of String, Object) From {{"id", "1"}, {"name", "ANA LOPEZ"}, {"city", "LEON"}},
                New Dictionary(Of String, Object) From {{"id", "2"}, {"name", "juan ""el"" perez"}, {"city", "PUEBLA"}}}
    End Function

    <Fact>
    Public Sub JavascriptFillComboBoxSelectsTheMatchingOptionInEachForm()
        ' Options are written from the given start index 1, the text is title-cased with its
        ' quotes escaped, and the row whose id is "2" is marked selected.
        Dim expected As String = "document.forms[0].elements[""emp""].options[1] = new Option(""Ana Lopez"",""1"");" &
            "document.forms[0].elements[""emp""].options[2] = new Option(""Juan \""El\"" Perez"",""2"");" &
            "document.forms[0].elements[""emp""].options[2].selected = true;"
        ' The same records, as Hashtable and SortedList rows, must give exactly the same script as
        ' the dictionary overload.
        Dim tables As Hashtable() = Records().Select(Function(r) New Hashtable(r)).ToArray()
        Dim lists As SortedList() = Records().Select(Function(r) New SortedList(r)).ToArray()

        Assert.Equal(expected, Page.Javascript.FillComboBox("emp", 1, "2", Records(), "id", "name"))
        Assert.Equal(expected, Page.Javascript.FillComboBox("emp", 1, "2", tables, "id", "name"))
        Assert.Equal(expected, Page.Javascript.FillComboBox("emp", 1, "2", lists, "id", "name"))
        ' With two text columns joined by " - ", the text is kept as written, each line is
        ' prefixed with "parent.", the lines are separated by CRLF, and the selected line has no
        ' spaces around "=".
        Assert.Equal("parent.document.forms[0].elements[""emp""].options[0] = new Option(""ANA LOPEZ - LEON"",""1"");" &
                     "parent.document.forms[0].elements[""emp""].options[0].selected=true;" & vbCrLf &
                     "parent.document.forms[0].elements[""emp""].options[1] = new Option(""juan \""el\"" perez - PUEBLA"",""2"");",
                     Page.Javascript.FillComboBox("emp", 0, "1", Records(), "id", {"name", "city"}, False, True, " - "))
        ' A negative start index gives no script at all.
        Assert.Equal("", Page.Javascript.FillComboBox("emp", -1, "1", Records(), "id", "name"))
    End Sub

    <Fact>
    Public Sub RemoveTagsStripsEveryTag()
        ' The tags are removed along with the outer spaces, and the text between the tags is kept.
        Assert.Equal("ac", Page.Html.RemoveTags(" a<b class=""x"">c</b> "))
        ' A lone "<" with no closing ">" is not treated as a tag.
        Assert.Equal("1 < 2", Page.Html.RemoveTags("1 < 2"))
        Assert.Equal("", Page.Html.RemoveTags(Nothing))
    End Sub

    <Fact>
    Public Sub IsEmailValidChecksTheAddressShape()
        Assert.True(Mail.IsEmailValid("ana.lopez@empresa.com.mx"))
        ' A bracketed IP address is accepted as the domain.
        Assert.True(Mail.IsEmailValid("ana@[10.0.0.1]"))
        Assert.False(Mail.IsEmailValid("ana lopez@empresa"))
        Assert.False(Mail.IsEmailValid(Nothing))
    End Sub

End Class
