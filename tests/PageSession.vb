Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports MySqlConnector

' A browser signed in as the seeded doctor on the page that run.sh serves: it keeps the last
' answer and posts its form back as a browser does.
Public Class PageSession
    Public Const Site As String = "http://127.0.0.1:8080"
    Public Const RedPng As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAAIAAAACCAIAAAD91JpzAAAAEElEQVR42mP4z8AARAwQCgAf7gP9Y167WwAAAABJRU5ErkJggg=="
    Public Const BluePng As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAAIAAAACCAIAAAD91JpzAAAAD0lEQVR42mNgYPgPRmAKABf2A/3HkIu0AAAAAElFTkSuQmCC"
    ''' <summary>
    ''' The cookie container keeps the session cookie, so the sign-in made in New holds for every
    ''' later Post.
    ''' </summary>
    Public ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    Public ReadOnly PagePath As String
    Public Html As String

    Public Sub New(ptNo As String, Optional signIn As Boolean = True)
        PagePath = "/EMR/ImageDraw.aspx?MenuName=Graphical%20Assessment&DoCode=D1&PT_NO=" & ptNo & "&VisitNo=V1"
        ' With sign-in, the sign-in page stores UserID D1 and redirects to ReturnUrl, which
        ' HttpClient follows, so Html ends up as the page itself.
        Html = Client.GetStringAsync(Site & If(signIn, "/Login.aspx?UserId=D1&ReturnUrl=" & Uri.EscapeDataString(PagePath), PagePath)).Result
    End Sub

    Public Shared Function NewPatient() As String
        ' T plus ten hex digits, new on each call, so each test works on a patient of its own.
        Return "T" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ' Posts the form of the last answer with __EVENTTARGET set to target, or with an image button's click.
    Public Sub Post(target As String, Optional changes As Dictionary(Of String, String) = Nothing)
        Dim form As New Dictionary(Of String, String)
        ' Buttons and image buttons are left out, as a browser sends only the one clicked; an
        ' input with no value posts an empty string.
        For Each tag As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim name As String = Attr(tag.Value, "name"), type As String = Attr(tag.Value, "type")
            If name IsNot Nothing AndAlso type <> "button" AndAlso type <> "image" Then form(name) = If(Attr(tag.Value, "value"), "")
        Next
        ' One line break right after <textarea> is skipped, as browsers drop it, and the text is
        ' decoded to what a browser would send.
        For Each area As Match In Regex.Matches(Html, "<textarea\b[^>]*name=""([^""]+)""[^>]*>\r?\n?(.*?)</textarea>", RegexOptions.Singleline)
            form(area.Groups(1).Value) = WebUtility.HtmlDecode(area.Groups(2).Value)
        Next
        ' An image button's click is read from name.x and name.y, so deletes post coordinates
        ' instead of __EVENTTARGET.
        If target.EndsWith("imgDelete") Then
            form(target & ".x") = "5" : form(target & ".y") = "5"
        Else
            form("__EVENTTARGET") = target
        End If
        ' Changes are applied last and override what was scraped.
        If changes IsNot Nothing Then
            For Each change In changes
                form(change.Key) = change.Value
            Next
        End If
        Dim answer As HttpResponseMessage = Client.PostAsync(Site & PagePath, New FormUrlEncodedContent(form)).Result
        ' A non-success status throws instead of leaving the old Html in place.
        Html = answer.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
    End Sub

    ' The name of a drawing area item's field, e.g. ItemField(0, "hdnimagedata").
    Public Function ItemField(index As Integer, field As String) As String
        ' Repeater items name their fields rptImage$<item>$<field>; index counts matches in page
        ' order and throws when it is out of range.
        Return Regex.Matches(Html, "name=""(rptImage\$\w+\$" & field & ")""")(index).Groups(1).Value
    End Function

    Public Function DrawingSources() As List(Of String)
        Return Regex.Matches(Html, "<img\b[^>]*class=""ImgDraw""[^>]*>").Select(Function(m) WebUtility.HtmlDecode(Attr(m.Value, "src"))).ToList()
    End Function

    ' The list's rows as data-slno -> the row's opening tag.
    Public Function ListRows() As Dictionary(Of String, String)
        ' Only a single-quoted data-slno is matched, and a duplicate number would make
        ' ToDictionary throw.
        Return Regex.Matches(Html, "<tr [^>]*data-slno='(\d+)'>").ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Value)
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        ' Only double-quoted attributes preceded by whitespace are found; anything else gives
        ' Nothing.
        Dim m As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    Public Shared Function SrcFolder() As String
        Dim dir As New DirectoryInfo(AppContext.BaseDirectory)
        ' Walks up from the test binaries until a folder holds src/Web.config; reaching the root
        ' without one throws once Parent is Nothing.
        Do Until File.Exists(Path.Combine(dir.FullName, "src", "Web.config"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "src")
    End Function

    ' Runs SQL on the site's database (connection string from src/Web.config) and gives the first table.
    Public Shared Function Query(sql As String, ParamArray values As Object()) As DataTable
        Dim config As XDocument = XDocument.Load(Path.Combine(SrcFolder(), "Web.config"))
        Dim dt As New DataTable
        ' Uses the connection string named EMR in the site's Web.config, so tests read the same
        ' database the site writes; values bind to @p0, @p1 and so on, in order.
        Using con As New MySqlConnection(config.Descendants("add").First(Function(a) a.@name = "EMR").@connectionString)
            Using cmd As New MySqlCommand(sql, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                con.Open()
                dt.Load(cmd.ExecuteReader())
            End Using
        End Using
        Return dt
    End Function
End Class
