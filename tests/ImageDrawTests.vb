Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Xunit

' The page's jobs, run against the site that `bash run.sh test` starts.
Public Class ImageDrawTests

    ''' <summary>
    ''' Pairs are read as key then value, and a repeated key keeps the later value; an odd count
    ''' throws on the last key.
    ''' </summary>
    Private Shared Function Changes(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>
    ''' Posts btnLoadDraw with the image's number and source in the page's hidden fields, then
    ''' returns the same session so calls can be chained.
    ''' </summary>
    Private Shared Function AddImage(s As PageSession, slno As String, src As String) As PageSession
        s.Post("btnLoadDraw", Changes("hdnImageSlno", slno, "hdnSelectedSrc", src))
        Return s
    End Function

    Private Shared Function SetImage(url As String) As HttpResponseMessage
        ' The URL is pasted into the JSON unescaped, so it must hold no quote or backslash; a
        ' fresh HttpClient carries no session cookie.
        Dim body As New StringContent("{""url"":""" & url & """}", Encoding.UTF8, "application/json")
        Return New HttpClient().PostAsync(PageSession.Site & "/EMR/ImageDraw.aspx/SetImage", body).Result
    End Function

    <Fact>
    Public Sub Open_WithoutSignIn_GoesToSignInPage()
        Dim s As New PageSession("P1", signIn:=False)
        Assert.Contains("name=""UserId""", s.Html)
        Assert.DoesNotContain("tblFileList", s.Html)
    End Sub

    <Fact>
    Public Sub Open_ListsDepartmentTemplatesAndPatientImages_WideOneHalved()
        Dim s As New PageSession("P1")
        Dim rows As Dictionary(Of String, String) = s.ListRows()
        ' Only numbers 1, 2 and 4 are expected, in that order; 1 and 2 also appear for the new
        ' patient below, while 4 is P1's own image.
        Assert.Equal({"1", "2", "4"}, rows.Keys.ToArray())
        Assert.Contains("data-filename='" & PageSession.Site & "/ImageStore/OPerImages/Knee.png'", rows("1"))
        Assert.Contains("data-filename='data:image/png;base64,", rows("2"))
        Assert.Contains("data-filename='" & PageSession.Site & "/ImageStore/P1/Scans/Hand.png'", rows("4"))
        Assert.Contains("class=""TitleDisplay"">Graphical Assessment</div>", s.Html)
        Assert.Empty(s.DrawingSources())

        ' Doctors opening lists at once each get theirs whole; an image missing from the store is still listed.
        Dim counts As Integer() = Task.WhenAll(Enumerable.Range(0, 8).Select(Function(i) Task.Run(Function() New PageSession("P1").ListRows().Count))).Result
        Assert.All(counts, Sub(n) Assert.Equal(3, n))
        ' A fresh patient and a random number of at least 1000 keep the new row from clashing with
        ' seeded rows and sort it after 1 and 2.
        Dim ptNo As String = PageSession.NewPatient(), slno As String = New Random().Next(1000, Integer.MaxValue).ToString()
        PageSession.Query("INSERT INTO OperationImage VALUES (@p0, 'Lost scan', 'Lost.png', 'Y', NULL, @p1, 'Scans')", slno, ptNo)
        Assert.Equal({"1", "2", slno}, New PageSession(ptNo).ListRows().Keys.ToArray())
    End Sub

    <Fact>
    Public Sub SetImage_GivesImagesUnderTheWebImagePathAsData()
        Dim answer As String = SetImage(PageSession.Site & "/ImageStore/OPerImages/Knee.png").EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
        ' Page methods wrap their result in {"d": ...}; the image comes back as a PNG data URL
        ' with a space after the comma.
        Assert.StartsWith("{""d"":""data:image/png;base64, iVBORw0KGgo", answer)
    End Sub

    <Fact>
    Public Sub SetImage_RefusesAddressesOutsideTheWebImagePath()
        ' An address on the site but outside the image path and a local file URL must both get an
        ' error status.
        Assert.False(SetImage(PageSession.Site & "/Img/boxclose.png").IsSuccessStatusCode)
        Assert.False(SetImage("file:///etc/passwd").IsSuccessStatusCode)
    End Sub

    <Fact>
    Public Sub Add_JoinsTheDrawingArea_SameImageTwiceIsRefused()
        Dim s As PageSession = AddImage(New PageSession(PageSession.NewPatient()), "1", PageSession.RedPng)
        Assert.Equal({PageSession.RedPng}, s.DrawingSources())
        ' Refusal goes by the image number: number 1 is refused a second time even with another
        ' source.
        AddImage(s, "1", PageSession.BluePng)
        Assert.Contains("ShowError('Warning','Image already added')", s.Html)
        Assert.Equal({PageSession.RedPng}, s.DrawingSources())
    End Sub

    <Fact>
    Public Sub Delete_TakesTheItemOutOfTheDrawingArea()
        Dim s As PageSession = AddImage(AddImage(New PageSession(PageSession.NewPatient()), "1", PageSession.RedPng), "2", PageSession.BluePng)
        ' Item 0 is deleted while item 1's hidden data is posted as RedPng, so the item left must
        ' show what was posted for it rather than what was added.
        s.Post(s.ItemField(0, "imgDelete"), Changes(s.ItemField(1, "hdnimagedata"), PageSession.RedPng))
        Assert.Equal({PageSession.RedPng}, s.DrawingSources())
    End Sub

    <Fact>
    Public Sub Save_StoresTheDrawingAndItsRemark_ASaveAfterADeleteRemovesThem()
        Dim ptNo As String = PageSession.NewPatient()
        Dim s As PageSession = AddImage(New PageSession(ptNo), "1", PageSession.RedPng)
        ' The hidden data stands for what was drawn; the remark holds < and & so that escaping is
        ' checked both ways.
        s.Post("BtnSave", Changes(s.ItemField(0, "hdnimagedata"), PageSession.BluePng, s.ItemField(0, "txtRemarks"), "Swelling < 2 cm & tender"))
        Assert.Contains("ShowError('Info','Data Saved Successfully')", s.Html)
        Dim saved As DataTable = PageSession.Query("SELECT FILENAME, DESCRIPTION, OIN_SLNO FROM PatientImage WHERE PT_NO = @p0 AND VisitNo = 'V1' AND DoCode = 'D1'", ptNo)
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal("Swelling < 2 cm & tender", CStr(saved.Rows(0)("DESCRIPTION")))
        Assert.Equal(1, CInt(saved.Rows(0)("OIN_SLNO")))
        Dim fileUrl As String = PageSession.Site & "/ImageStore/" & ptNo & "/PatientImages/" & saved.Rows(0)("FILENAME").ToString()
        ' The stored file's bytes must equal the base64 part of BluePng, after its comma.
        Assert.Equal(Convert.FromBase64String(PageSession.BluePng.Split(","c)(1)), s.Client.GetByteArrayAsync(fileUrl).Result)

        Dim reopened As New PageSession(ptNo)
        Assert.StartsWith(fileUrl & "?", Assert.Single(reopened.DrawingSources()))
        ' Line breaks are dropped because the textarea's text may start on a new line; the remark
        ' must come back HTML-escaped.
        Assert.Contains(">Swelling &lt; 2 cm &amp; tender</textarea>", reopened.Html.Replace(vbCrLf, ""))
        Assert.Contains("Class='ClsSelectedImg'", reopened.ListRows()("1"))

        ' Deleting the only item and then saving leaves an empty list, which removes both the row
        ' and the stored file.
        reopened.Post(reopened.ItemField(0, "imgDelete"))
        reopened.Post("BtnSave")
        Assert.Contains("ShowError('Info','Data Saved Successfully')", reopened.Html)
        Assert.Equal(0, PageSession.Query("SELECT * FROM PatientImage WHERE PT_NO = @p0", ptNo).Rows.Count)
        Assert.Equal(HttpStatusCode.NotFound, reopened.Client.GetAsync(fileUrl).Result.StatusCode)
    End Sub

    <Fact>
    Public Sub Save_UploadFailureSavesNothing_AndIsLogged()
        Dim ptNo As String = PageSession.NewPatient()
        ' The patient's store entry points at an FTP server with credentials it refuses, so the
        ' folder step fails before anything is written.
        PageSession.Query("INSERT INTO PatientFileStore VALUES (@p0, 'ftp://127.0.0.1:2121', 'emrftp', 'wrong')", ptNo)
        Dim s As PageSession = AddImage(New PageSession(ptNo), "1", PageSession.RedPng)
        s.Post("BtnSave")
        Assert.Contains("ShowError('Error','Failed to Save Patient images')", s.Html)
        Assert.Equal(0, PageSession.Query("SELECT * FROM PatientImage WHERE PT_NO = @p0", ptNo).Rows.Count)
        ' (?s) lets .*? cross the line breaks between the logged message and the exception text to
        ' reach the request URL that carries the patient number.
        Assert.Matches("(?s)FtpCreateFolder , Exception: The remote server returned an error: \(530\).*?PT_NO=" & ptNo, File.ReadAllText(Path.Combine(PageSession.SrcFolder(), "Documents", "ErrorLog.txt")))
    End Sub

    <Fact>
    Public Sub Refresh_BuildsTheListAgainFromTheDatabase()
        Dim ptNo As String = PageSession.NewPatient()
        Dim s As New PageSession(ptNo)
        Dim other As PageSession = AddImage(New PageSession(ptNo), "2", PageSession.RedPng)
        other.Post("BtnSave")
        Assert.DoesNotContain("ClsSelectedImg", s.ListRows()("2"))
        ' btnImage rebuilds the list from the database, so s now marks image 2, saved by the other
        ' session, as saved.
        s.Post("btnImage")
        Assert.Contains("Class='ClsSelectedImg'", s.ListRows()("2"))
    End Sub

End Class
