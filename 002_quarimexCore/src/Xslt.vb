' Applies XSLT stylesheets loaded from a URI to XML given as a string or a URI and returns the
' result as a string, while Read simply forwards to Xml.Read. Each Transform call loads and
' compiles its stylesheet again, because no compiled transform is kept between calls.
#Region " Imports "

Imports Exceptions = quarimex.Core.Exceptions

Imports System.Xml
Imports System.Xml.Xsl

#End Region

Public NotInheritable Class Xslt

#Region " Constants "

    Private Const CLASS_NAME As String = "quarimex.Core.Xslt"

#End Region

#Region " Constructors "

    Private Sub New()
        ' static class
    End Sub

#End Region

#Region " Methods "

    Public Shared Function Read(ByVal uri As Uri) As String

        Return Xml.Read(uri)

    End Function

    Public Shared Function Transform(ByVal xml As String, ByVal xslt As Uri) As String

        Const METHOD_NAME As String = CLASS_NAME & ".Transform"

        Dim xslTransform As XslCompiledTransform = Nothing
        Dim writer As IO.StringWriter = Nothing

        xslTransform = New XslCompiledTransform
        xslTransform.Load(xslt.ToString)
        writer = New IO.StringWriter(Globalization.CultureInfo.InvariantCulture)
        ' The output format follows the stylesheet's xsl:output settings. Because a StringWriter
        ' reports UTF-16, any XML declaration written names that encoding.
        xslTransform.Transform(XmlReader.Create(New IO.StringReader(xml)), XmlWriter.Create(writer, xslTransform.OutputSettings()))

        Return writer.ToString

    End Function

    Public Shared Function Transform(ByVal xml As Uri, ByVal xslt As Uri) As String

        Const METHOD_NAME As String = CLASS_NAME & ".Transform"

        Dim xslTransform As XslCompiledTransform = Nothing
        Dim writer As IO.StringWriter = Nothing

        xslTransform = New XslCompiledTransform
        xslTransform.Load(xslt.ToString)
        writer = New IO.StringWriter(Globalization.CultureInfo.InvariantCulture)

        ' Using closes the input reader after the transform, including when it throws; the XML is
        ' fetched from the URI's string form.
        Using reader As XmlReader = XmlReader.Create(xml.ToString)
            xslTransform.Transform(reader, XmlWriter.Create(writer, xslTransform.OutputSettings()))
        End Using

        Return writer.ToString

    End Function

#End Region

End Class
