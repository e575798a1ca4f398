Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Drives the page that README's test command started, as a browser does: GET, then postbacks
''' that carry back the form's fields (view state, event validation, boxes) and the clicked button.
''' </summary>
Public Class Browser
    Public Const Site As String = "http://127.0.0.1:8080/"
    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly mClient As HttpClient
    Public Property Html As String
    Public Property Url As Uri

    Public Sub New(Optional page As String = "inspection.aspx")
        mClient = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies})
        Show(mClient.GetAsync(Site & page).Result)
    End Sub

    ''' <summary>Posts the form as a click on button (Nothing: a postback of the box named in __EVENTTARGET), with the given name / value pairs changed.</summary>
    Public Sub Click(button As String, ParamArray changes() As String)
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input ([^>]*)>")
            Dim attributes = m.Groups(1).Value
            Dim type = Attribute(attributes, "type")
            If (type = "hidden" OrElse type = "text") AndAlso Not attributes.Contains("disabled") Then
                fields(Attribute(attributes, "name")) = If(Attribute(attributes, "value"), "")
            End If
        Next
        For i = 0 To changes.Length - 1 Step 2
            fields(changes(i)) = changes(i + 1)
        Next
        If button IsNot Nothing Then fields(button) = ""
        Show(mClient.PostAsync(Url, New FormUrlEncodedContent(fields)).Result)
    End Sub

    Private Sub Show(response As HttpResponseMessage)
        Url = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, Html)
    End Sub

    Private Shared Function Attribute(attributes As String, name As String) As String
        Dim m = Regex.Match(attributes, "\b" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The attributes of the element with this id.</summary>
    Public Function Element(id As String) As String
        Return Regex.Match(Html, "<\w+ ([^>]*\bid=""" & id & """[^>]*)>").Groups(1).Value
    End Function

    Public Function Value(id As String) As String
        Return If(Attribute(Element(id), "value"), "")
    End Function

    Public Function CssClass(id As String) As String
        Return Attribute(Element(id), "class")
    End Function

    Public Function Text(id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & id & """[^>]*>(.*?)</span>", RegexOptions.Singleline).Groups(1).Value)
    End Function

    ''' <summary>The cell texts of a sheet's rows; a selected cell is marked with a leading "*".</summary>
    Public Function Rows(spread As String) As List(Of String())
        Dim table = Regex.Match(Html, "<table id=""" & spread & "_t"">(.*?)</table>").Groups(1).Value
        Return Regex.Matches(table, "<tr>(.*?)</tr>").Skip(1).Select(
            Function(row) Regex.Matches(row.Groups(1).Value, "<td( class=""fpSel"")?[^>]*>(.*?)</td>").Select(
                Function(cell) If(cell.Groups(1).Success, "*", "") & WebUtility.HtmlDecode(cell.Groups(2).Value)).ToArray()).ToList()
    End Function

    ''' <summary>Runs SQL in a database of the SQL Server stand-in (its SQLite file under .run/data).</summary>
    Public Shared Sub Sql(database As String, statement As String)
        Dim folder = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "run.sh"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        End While
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(folder, ".run", "data", database & ".db") & ";Pooling=False")
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = statement
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
