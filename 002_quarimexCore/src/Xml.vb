' Reads an XML document from a URI back into a string, and checks whether a string parses as
' well-formed XML, through shared methods of a class that cannot be instantiated.
#Region " Imports "

Imports Exceptions = quarimex.Core.Exceptions

Imports System.Xml
Imports System.Xml.Xsl

#End Region

Public NotInheritable Class Xml

#Region " Constants "

    Private Const CLASS_NAME As String = "quarimex.Core.Xml"

#End Region

#Region " Constructors "

    Private Sub New()
        ' static class
    End Sub

#End Region

#Region " Read "

    Public Shared Function Read(ByVal uri As Uri) As String

        Dim writer As IO.StringWriter = Nothing
        Dim reader As XmlTextReader = Nothing
        Dim xwriter As XmlTextWriter = Nothing

        writer = New IO.StringWriter(Globalization.CultureInfo.InvariantCulture)
        reader = New XmlTextReader(uri.ToString())
        ' A document containing a DOCTYPE raises an XmlException instead of being processed.
        reader.DtdProcessing = DtdProcessing.Prohibit
        xwriter = New XmlTextWriter(writer)
        Try
            ' Copies the whole document node by node into the string writer; False omits default
            ' attributes.
            xwriter.WriteNode(reader, False)
        Finally
            ' Closes the reader even when copying fails, and the exception still propagates.
            reader.Close()
        End Try

        Return writer.ToString()

    End Function

#End Region

#Region " IsWellFormed "

    Public Shared Function IsWellFormed(ByVal xml As String) As Boolean

        Const METHOD_NAME As String = CLASS_NAME & ".IsWellFormed"

        Dim reader As XmlReader = Nothing

        Try

            reader = XmlReader.Create(New IO.StringReader(xml))
            ' Reading to the end finds the errors: "<a><b></a>", an empty string or Nothing
            ' throws, and the Catch block returns False.
            Do While (reader.Read())
                ' Do nothing
            Loop

            If Not IsNothing(reader) Then
                reader.Close()
            End If
            reader = Nothing

            Return True

        Catch

            If Not IsNothing(reader) Then
                reader.Close()
            End If
            reader = Nothing

            Err().Clear()
            Return False

        End Try

    End Function

#End Region

End Class
