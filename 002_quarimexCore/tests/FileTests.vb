Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' The tests run the Text, Xml and Xslt file helpers against temporary files.
''' </summary>
Public Class FileTests

    ''' <summary>
    ''' A GUID file name keeps the tests from colliding in the shared temp folder; the files are
    ''' left in place afterward.
    ''' </summary>
    Private Shared Function WriteTemp(ByVal extension As String, ByVal content As String) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
        File.WriteAllText(path, content)
        Return path
    End Function

    ''' <summary>
    ''' With text output, each item's name attribute is written followed by ";", so two items give
    ''' "a;b;".
    ''' </summary>
    Private Const Stylesheet As String = "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"">" &
        "<xsl:output method=""text""/><xsl:template match=""/"">" &
        "<xsl:for-each select=""//item""><xsl:value-of select=""@name""/>;</xsl:for-each></xsl:template></xsl:stylesheet>"

    <Fact>
    Public Sub ReadFileGivesTheTextOrEmptyForABlankName()
        Dim path As String = WriteTemp(".txt", "línea 1" & vbCrLf & "línea 2")
        ' The name padded with spaces is trimmed before the file is opened.
        Assert.Equal("línea 1" & vbCrLf & "línea 2", Text.ReadFile("  " & path & " "))
        Assert.Equal("", Text.ReadFile("   "))
        ' A missing file throws instead of giving "".
        Assert.Throws(Of FileNotFoundException)(Function() Text.ReadFile(path & ".missing"))
        ' Overwriting the file checks that the reader let go of it, since a handle that was still
        ' open without write sharing would make this throw.
        File.WriteAllText(path, "released")
    End Sub

    <Fact>
    Public Sub XmlReadCopiesTheDocumentAndRefusesADtd()
        Dim path As String = WriteTemp(".xml", "<list><item name=""a""/></list>")
        ' The document comes back re-serialized, so the self-closing tag gains a space before
        ' "/>".
        Assert.Equal("<list><item name=""a"" /></list>", Xml.Read(New Uri(path)))
        Assert.Equal(Xml.Read(New Uri(path)), Xslt.Read(New Uri(path)))
        File.WriteAllText(path, "released")

        Dim withDtd As String = WriteTemp(".xml", "<!DOCTYPE list [<!ENTITY e ""x"">]><list>&e;</list>")
        ' The DTD with an internal entity is refused with XmlException and is not expanded.
        Assert.Throws(Of XmlException)(Function() Xml.Read(New Uri(withDtd)))
        File.WriteAllText(withDtd, "released")
    End Sub

    <Fact>
    Public Sub IsWellFormedChecksTheWholeDocument()
        Assert.True(Xml.IsWellFormed("<a><b/></a>"))
        Assert.False(Xml.IsWellFormed("<a><b></a>"))
        ' Two root elements are not a well-formed document, even though each element is.
        Assert.False(Xml.IsWellFormed("<a/><b/>"))
        Assert.False(Xml.IsWellFormed(""))
        Assert.False(Xml.IsWellFormed(Nothing))
    End Sub

    <Fact>
    Public Sub XsltTransformsTextAndAddresses()
        Dim stylesheetUri As New Uri(WriteTemp(".xsl", Stylesheet))
        Dim source As String = "<list><item name=""a""/><item name=""b""/></list>"
        Assert.Equal("a;b;", Xslt.Transform(source, stylesheetUri))
        Dim sourcePath As String = WriteTemp(".xml", source)
        ' Transform takes the source as XML text or as a file URI, and gives the same result
        ' either way.
        Assert.Equal("a;b;", Xslt.Transform(New Uri(sourcePath), stylesheetUri))
        File.WriteAllText(sourcePath, "released")
    End Sub

End Class
