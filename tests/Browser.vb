Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' The pages share one database, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Requests the started site's pages as a browser does: it keeps the session cookie, follows
''' redirects, and posts a form back with its hidden and text fields as shown, changed by the
''' fields that a test sets.
''' </summary>
Public Class Browser

    Private ReadOnly cookies As New CookieContainer()
    Private url As Uri
    Public Html As String

    Public Function Open(ByVal path As String) As String
        Return Send(New Uri(New Uri("http://127.0.0.1:8089/"), path), Nothing)
    End Function

    ''' <summary>Fields come as name, value pairs; a button's name clicks it.</summary>
    Public Function Post(ByVal ParamArray fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input [^>]*>")
            Dim type As String = Attribute(input.Value, "type")
            If type = "hidden" OrElse type = "text" Then form(Attribute(input.Value, "name")) = If(Attribute(input.Value, "value"), "")
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Send(url, String.Join("&", form.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value))))
    End Function

    ''' <summary>A link or a column header that posts back through __doPostBack.</summary>
    Public Function Click(ByVal target As String) As String
        Return Post("__EVENTTARGET", target)
    End Function

    ''' <summary>The cells of each row of DataGrid1 below its header, as text.</summary>
    Public Function Rows() As List(Of String())
        Dim grid As String = Regex.Match(Html, "<table[^>]*id=""DataGrid1"".*?</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(grid, "<tr>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).Skip(1) _
            .Select(Function(row) Regex.Matches(row.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match) _
                .Select(Function(cell) WebUtility.HtmlDecode(Regex.Replace(cell.Groups(1).Value, "<[^>]*>", "")).Trim()).ToArray()) _
            .Where(Function(cells) cells.Length > 1).ToList()
    End Function

    Public Function Column(ByVal index As Integer) As String()
        Return Rows().Select(Function(cells) cells(index)).ToArray()
    End Function

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        Dim found As Match = Regex.Match(tag, " " & name & "=""([^""]*)""")
        Return If(found.Success, WebUtility.HtmlDecode(found.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The value of the text box with this id, as the page shows it.</summary>
    Public Function Field(ByVal id As String) As String
        Return If(Attribute(Regex.Match(Html, "<input [^>]*id=""" & id & """[^>]*>").Value, "value"), "")
    End Function

    Private Function Send(ByVal address As Uri, ByVal body As String) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(address), HttpWebRequest)
        request.CookieContainer = cookies
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New IO.StreamWriter(request.GetRequestStream())
                writer.Write(body)
            End Using
        End If
        Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse), reader As New IO.StreamReader(response.GetResponseStream())
            url = response.ResponseUri
            Html = reader.ReadToEnd()
        End Using
        Return Html
    End Function

End Class
