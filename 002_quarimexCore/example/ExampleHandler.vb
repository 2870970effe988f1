Imports System.Web
Imports quarimex.Core.Web.Http

''' <summary>
''' The example's one page: it answers with what quarimexCore reads from the request, and throws
''' when asked to (?fail=true), so that the error module takes over.
''' </summary>
Public Class ExampleHandler
    Implements IHttpHandler

    ''' <summary>
    ''' ASP.NET may hand one instance to many requests, so the handler keeps no per-request fields
    ''' and holds everything in locals of ProcessRequest.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' The exception is thrown before anything is written, so the response is still empty when
        ' the error module takes over.
        If Page.GetParameter("fail", False) Then Throw New InvalidOperationException("Failure asked for by the request")

        ' The rows have the same shape that query results have, keyed by column name, so that
        ' FillComboBox can take "id" as each option's value and "name" as its text.
        Dim cities() As Dictionary(Of String, Object) = {
            New Dictionary(Of String, Object) From {{"id", "1"}, {"name", "LEON"}},
            New Dictionary(Of String, Object) From {{"id", "2"}, {"name", "PUEBLA"}},
            New Dictionary(Of String, Object) From {{"id", "3"}, {"name", "SAN LUIS POTOSI"}}}
        Dim output As New Text.StringBuilder

        output.AppendLine("name: " & Page.GetParameter("name", "(none)"))
        output.AppendLine("count: " & Page.GetParameter("count", 0))
        ' The fixed pattern keeps the printed date the same under any server culture.
        output.AppendLine("date: " & Page.GetParameter("date", #1/1/2000#).ToString("yyyy-MM-dd"))
        output.AppendLine("page: " & Page.Name)
        output.AppendLine("url path: " & Page.GetUrlPath())
        output.AppendLine("query string: " & Page.CurrentPageQueryString)
        ' The posted "city" value is passed as the selected value, so the option whose id matches
        ' it is marked.
        output.AppendLine("options: " & Page.Html.FillComboBox(Page.GetParameter("city", ""), cities, "id", "name"))
        ' The cookie is read before it is written, so this line shows what the browser sent with
        ' this request; the name written below only comes back on the next request.
        output.AppendLine("cookie sent back: " & Cookie.ReadValue("visitor", "(none)"))
        Cookie.WriteValue("visitor", Page.GetParameter("name", "anonymous"), 1, 0, 0, 0)
        ' Each row is one record of the uploaded "csv" file, split into its fields.
        For Each row As String() In quarimex.Core.Convert.ToArray(context.Request.Files("csv"))
            output.AppendLine("csv row: " & String.Join(" | ", row))
        Next

        ' Plain text makes the browser show the lines exactly as they were appended.
        context.Response.ContentType = "text/plain"
        context.Response.Write(output.ToString())
    End Sub

End Class
