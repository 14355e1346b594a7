Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

''' <summary>
''' Code-behind for a page that lists template images for a procedure code and patient, keeps a
''' repeater of images chosen for the patient, and saves them. Saving uploads each kept image over
''' FTP, deletes the FTP files of rows marked deleted, and then hands the list to
''' OpConsultBLL.SavePatientImages.
''' </summary>
Public Class EMR_ImageDraw
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents divTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hidSlno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the serial number of the image being added. LoadImages overwrites it with the OIN_SLNO
    ''' of each template row that already has a saved patient copy, so after the loop it holds the
    ''' last such row. loadDrawingImages reads it together with hdnSelectedSrc.
    ''' </summary>
    Protected WithEvents hdnImageSlno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Read by loadDrawingImages as the image source of the new repeater row. No server code in
    ''' this class assigns it; its value arrives with the postback.
    ''' </summary>
    Protected WithEvents hdnSelectedSrc As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents imgnew As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents rptImage As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents divFile As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divFilename As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnImage As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents hdnImageUrl As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnLoadDraw As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents UpdatePanel7 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents divImageDraw As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hdnchange As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents BtnSave As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Shared helper for this page instance, used for the session check and for the duplicate-image
    ''' warning script.
    ''' </summary>
    Dim _genFn As New GenFunction
    ''' <summary>
    ''' The session is checked on every request. The image table and repeater are built only on the
    ''' first GET; postbacks rebuild them through the button handlers.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        _genFn.CheckSession()
        If Not IsPostBack Then
            ' Len of a missing query value is 0, so an absent MenuName leaves the title markup
            ' unchanged.
            If Len(Request.Item("MenuName")) > 0 Then
                divTitle.InnerText = Request.Item("MenuName")
            End If
            LoadImages()

        End If
    End Sub

    ''' <summary>
    ''' Builds the HTML table of template images into divFilename and fills rptImage with the
    ''' patient's saved images. For each template row it picks a URL: the saved patient copy when a
    ''' visit or IP number is given and one exists, otherwise a patient-folder file or a shared
    ''' OPerImages file. It then downloads the image to a temp PNG to read its size. Images wider
    ''' than 600 px are halved and embedded as a data URI instead of a URL.
    ''' </summary>
    Sub LoadImages()
        Try
            Dim dt As New DataTable
            Dim dtpat As New DataTable
            Dim tblstr As String = ""
            Dim count As Integer = 0
            Dim dr As DataRow
            Dim dtImage As DataTable
            Dim OpNotesBLL As New OperationNotesBLL
            Dim OPBLL As New OpConsultBLL
            Dim SaveFlag As String = ""
            Dim dthospitalsettings As New HospitalSettingsDto
            Dim _SettingsBLL As New SettingsBLL
            dthospitalsettings = _SettingsBLL.GetHospitalSettings
            ' Only the first row's Dp_code is used. Appending "" turns a DBNull into an empty
            ' string, so a missing code still reaches GetImages as "".
            dt = OpNotesBLL.GeOpNotesDPCode(Request.Item("DoCode"))
            Dim strFileImage As String = ""
            If dt.Rows.Count > 0 Then

                strFileImage = dt.Rows(0).Item("Dp_code") & ""
            End If


            dtImage = OpNotesBLL.GetImages(strFileImage, Request.Item("PT_NO"))
            tblstr = "<table border='0' cellspacing='0' cellpadding='0' style='width: 100%;' class='CommonTable dataTable' id='tblFileList'>"
            tblstr = tblstr & "<thead>"
            tblstr = tblstr & "<tr>"
            tblstr = tblstr & "<th>Sl#</th><th>Description</th><th>File Name</th><th></th>"
            tblstr = tblstr & "</tr>"
            tblstr = tblstr & "</thead>"
            tblstr = tblstr & "<tbody>"
            Dim width As String = ""
            Dim height As String = ""
            If dtImage.Rows.Count > 0 Then

                Dim dtOpSaved As New DataTable
                Dim filepath As String = ""
                ' One GUID-based name per call keeps concurrent requests from sharing temp files.
                ' The same name is reused for every row of the loop, which is why each iteration
                ' clears it first.
                Dim tempName As String = "OperSizeCheck" & Guid.NewGuid().ToString("N")
                For Each dr In dtImage.Rows
                    count = count + 1
                    SaveFlag = ""
                    width = ""
                    height = ""
                    Dim Resize As Boolean = False
                    ' VB treats Nothing as equal to "", so a query string with neither VisitNo nor
                    ' IPNo takes the Else branch and never looks for saved copies.
                    If Request.Item("VisitNo") <> "" Or Request.Item("IPNo") <> "" Then
                        dtOpSaved = OPBLL.GetSavedPatientImages(Request.Item("Pt_No"), Request.Item("VisitNo"), Request.Item("IPNo"), Request.Item("DoCode"), Val(dr.Item("OIN_SLNO")))
                        ' A saved copy wins over the template. Its row gets the ClsSelectedImg
                        ' class, and its serial goes into hdnImageSlno.
                        If dtOpSaved.Rows.Count > 0 Then
                            filepath = dthospitalsettings.WebImagePath & "/" & Request.Item("Pt_no") & "/" & dtOpSaved.Rows(0).Item("Phy_DESC") & "/" & dtOpSaved.Rows(0).Item("FILENAME")
                            hdnImageSlno.Value = dr.Item("OIN_SLNO")
                            SaveFlag = " Class='ClsSelectedImg' "
                        Else
                            ' Rows flagged patFile = "Y" are stored under the patient's folder, in
                            ' the sub-folder named by Phy_DESC. All other rows come from the
                            ' shared OPerImages folder.
                            If dr.Item("patFile") = "Y" Then
                                filepath = dthospitalsettings.WebImagePath & "/" & Request.Item("Pt_no") & "/" & dr.Item("Phy_DESC") & "/" & dr.Item("OIC_FILENAME")

                            Else
                                filepath = dthospitalsettings.WebImagePath & "/OPerImages/" & dr.Item("OIC_FILENAME")
                            End If
                        End If
                    Else
                        If dr.Item("patFile") = "Y" Then
                            filepath = dthospitalsettings.WebImagePath & "/" & Request.Item("Pt_no") & "/" & dr.Item("Phy_DESC") & "/" & dr.Item("OIC_FILENAME")

                        Else
                            filepath = dthospitalsettings.WebImagePath & "/OPerImages/" & dr.Item("OIC_FILENAME")
                        End If
                    End If

                    ' FileMode.CreateNew below throws if the file already exists, so the previous
                    ' row's temp file must be gone first.
                    If File.Exists(Server.MapPath("..") + "/Documents/Temp/" & tempName & ".png") Then
                        File.Delete(Server.MapPath("..") + "/Documents/Temp/" & tempName & ".png")
                    End If

                    ' Returns Nothing when the download fails; the failure is logged there. Then
                    ' no temp file is written, the size loop finds no file, and the row keeps its
                    ' plain URL.
                    Dim sdata As String = GetImageDataAsBase64(filepath)
                    If sdata IsNot Nothing Then
                        ' The data URI has the form "data:image/png;base64, <payload>", and
                        ' element 1 of the comma split is the payload. Convert.FromBase64String
                        ' ignores the leading space.
                        Dim bytes As Byte() = Convert.FromBase64String(sdata.Split(",")(1))
                        Dim fs As New FileStream(Server.MapPath("..") + "/Documents/Temp/" & tempName & ".png", FileMode.CreateNew)
                        fs.Write(bytes, 0, bytes.Length)
                        fs.Close()
                        fs.Dispose()
                    End If
                    Dim di As New IO.DirectoryInfo(Server.MapPath("..") + "/Documents/Temp/")
                    ' An exact file name is passed as the pattern, so this yields zero or one file
                    ' and the loop runs at most once.
                    Dim aryFi As IO.FileInfo() = di.GetFiles(tempName & ".png")
                    Dim fiTemp As IO.FileInfo
                    For Each fiTemp In aryFi
                        Dim img As System.Drawing.Bitmap
                        img = New System.Drawing.Bitmap(fiTemp.FullName)
                        width = img.Width.ToString()
                        height = img.Height.ToString()
                        ' Example: a 1200x800 image becomes a 600x400 bitmap saved as
                        ' <tempName>ORG.png. filepath is then replaced by that file's data URI.
                        ' Width 600 itself is not reduced.
                        If Val(width) > 600 Then
                            If File.Exists(Server.MapPath("..") + "/Documents/Temp/" & tempName & "ORG.png") Then
                                File.Delete(Server.MapPath("..") + "/Documents/Temp/" & tempName & "ORG.png")
                            End If

                            ' CInt rounds halves to even, so a width of 1201 gives 600.5, which
                            ' becomes 600. Format24bppRgb drops any transparency from the source.
                            Dim imgnew As New Bitmap(CInt(img.Width * 0.5), CInt(img.Height * 0.5), PixelFormat.Format24bppRgb)
                            Dim grnew As Graphics = Graphics.FromImage(imgnew)
                            grnew.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            grnew.DrawImage(img, 0, 0, imgnew.Width, imgnew.Height)
                            imgnew.Save(Server.MapPath("..") + "/Documents/Temp/" & tempName & "ORG.png")
                            grnew.Dispose()
                            imgnew.Dispose()
                            filepath = Server.MapPath("..") + "/Documents/Temp/" & tempName & "ORG.png"
                            filepath = GetImageDataAsBase64(filepath)
                            ' Marks that filepath is now a data URI, so the cache-busting query
                            ' suffix is not appended to it below.
                            Resize = True
                        End If
                        img.Dispose()
                    Next
                    ' data-filename carries the same value as the thumbnail source (a URL or a
                    ' data URI), HTML-encoded for the attribute. data-slno ties the row to the
                    ' template serial.
                    tblstr = tblstr & "<tr " & SaveFlag & " data-filename='" & HttpUtility.HtmlEncode(filepath) & "'  data-slno='" & dr.Item("OIN_SLNO") & "'>"
                    tblstr = tblstr & "<td>" & count & "<input type='hidden' id='hdnImgEditor_" & dr.Item("OIN_SLNO") & "' /> </td><td style='white-space: normal; word-break: break-word;'>" & HttpUtility.HtmlEncode(dr.Item("OIC_DESC")) & "</td>"
                    If Resize = False Then
                        ' The tick count makes each render's URL unique, so the browser refetches
                        ' a file that may have been overwritten under the same name.
                        tblstr = tblstr & "<td><img  src='" & HttpUtility.HtmlEncode(filepath) & "?" & DateTime.Now.Ticks.ToString & "' "
                    Else
                        tblstr = tblstr & "<td><img  src='" & HttpUtility.HtmlEncode(filepath) & "' "
                    End If

                    tblstr = tblstr & "style='float:left;width:40px;height:40px;vertical-align: middle;border: 1px solid #ccc4c4; padding: 3px; background-color: #f7f5f5;margin-right: 4px;' >"

                    tblstr = tblstr & "<div style='float:left;white-space: normal; word-break: break-word;' class='ftpfile'>" & HttpUtility.HtmlEncode(dr.Item("OIC_FILENAME")) & "</div></td>"
                    tblstr = tblstr & "<td><input type='button' id='btnadd' class='btnadd NewButton' value='Add' /></td>"

                    tblstr = tblstr & "</tr>"
                Next
                ' File.Delete does not throw for a missing file, so these calls succeed whether or
                ' not a resize happened on the last row.
                File.Delete(Server.MapPath("..") + "/Documents/Temp/" & tempName & ".png")
                File.Delete(Server.MapPath("..") + "/Documents/Temp/" & tempName & "ORG.png")
            End If
            tblstr = tblstr & "</tbody>"
            tblstr = tblstr & "</table>"
            divFilename.InnerHtml = tblstr

            ' The repeater is cleared first so that it ends up empty when the patient has no saved
            ' images.
            rptImage.DataSource = Nothing
            rptImage.DataBind()

            Dim dtImages As New DataTable
            dtImages.Columns.Add("imagesrc")
            dtImages.Columns.Add("Slno")
            dtImages.Columns.Add("FileName")
            dtImages.Columns.Add("Description")
            dtImages.Columns.Add("Delete")


            Dim filename As String = ""
            ' Unlike the per-row lookup above, this call passes serial 0; whatever rows it returns
            ' become the repeater contents.
            dtpat = OPBLL.GetSavedPatientImages(Request.Item("Pt_No"), Request.Item("VisitNo"), Request.Item("IPNo"), Request.Item("DoCode"), 0)

            If dtpat.Rows.Count > 0 Then
                Dim dr2 As DataRow
                For Each dr2 In dtpat.Rows
                    filename = dthospitalsettings.WebImagePath & "/" & Request.Item("Pt_no") & "/" & dr2.Item("Phy_DESC") & "/" & dr2.Item("FILENAME")
                    ' Values are in the column order imagesrc, Slno, FileName, Description,
                    ' Delete. PFID becomes the row's serial, and every loaded row starts as not
                    ' deleted.
                    dtImages.Rows.Add(filename & "?" & DateTime.Now.Ticks.ToString, dr2.Item("PFID"), dr2.Item("FILENAME"), dr2.Item("DESCRIPTION"), "N")
                Next
                dtImages.AcceptChanges()
                rptImage.DataSource = dtImages
                rptImage.DataBind()

                ' The same data-init removal follows every rebind of rptImage: here, in
                ' loadDrawingImages, in rptImage_ItemCommand and after a save.
                RunScript("$('.ImgDraw').removeAttr('data-init');", True)
            End If

        Catch ex As Exception
            Dim _GenFn As New GenFunction
            _GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Serialises the image in the format it was loaded from (RawFormat), not as PNG.
    ''' </summary>
    Function ImageToByteArray(imageIn As System.Drawing.Image) As Byte()
        Using ms As New MemoryStream()
            imageIn.Save(ms, imageIn.RawFormat)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Stretches to exactly width by height with no aspect-ratio handling. The caller owns and must
    ''' dispose the returned bitmap.
    ''' </summary>
    Function ResizeImage(img As System.Drawing.Bitmap, width As Integer, height As Integer) As System.Drawing.Bitmap
        'create a new empty bitmap to hold rezised image
        Dim newImage As New Bitmap(width, height)

        'make a graphics object from the empty bitmap
        Using g As Graphics = Graphics.FromImage(newImage)
            'set the resize quality modes to high quality
            g.SmoothingMode = SmoothingMode.HighQuality
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            'draw the image into the target bitmap
            g.DrawImage(img, 0, 0, width, height)
        End Using

        'return the resulting bitmap
        Return newImage
    End Function
    ''' <summary>
    ''' Wraps the downloaded bytes as a PNG data URI whatever the real format is. Any exception is
    ''' logged and turned into Nothing, so callers must check for Nothing before splitting the
    ''' result.
    ''' </summary>
    Private Function GetImageDataAsBase64(ByVal sFile As String) As String
        Try

            Dim returnImage As String = "data:image/png;base64, " & Convert.ToBase64String(GetImageFromUrl(sFile))
            Return returnImage
        Catch ex As Exception
            Dim _GenFn As New GenFunction
            _GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
        Return Nothing
    End Function

    Private Function GetImageFromUrl(ByVal Url As String) As Byte()
        Using webClient As New Net.WebClient()
            Return webClient.DownloadData(Url)
        End Using
    End Function

    ''' <summary>
    ''' Page method called from client script. The url must resolve under the configured web image
    ''' path. Otherwise the ArgumentException is returned to the caller as an error instead of
    ''' fetching anything.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function SetImage(ByVal url As String) As String
        Dim imageUrl As String = ResolveWebImageUrl(url)
        If imageUrl Is Nothing Then
            Throw New ArgumentException("The image address is outside the image path.", "url")
        End If
        Dim returnImage As String = "data:image/png;base64, " & Convert.ToBase64String(GetImageFromUrlWeb(imageUrl))
        Return returnImage
    End Function

    Private Shared Function ResolveWebImageUrl(ByVal url As String) As String
        If String.IsNullOrEmpty(url) Then Return Nothing
        Dim settingsBLL As New SettingsBLL
        Dim basePath As String = settingsBLL.GetHospitalSettings.WebImagePath & ""
        Dim current As Uri = HttpContext.Current.Request.Url
        Dim baseUri As Uri = Nothing
        Dim target As Uri = Nothing
        ' Trimming and then appending exactly one slash makes the prefix check below match only at
        ' a folder boundary ("/images/" is not a prefix of "/imagesX/").
        If Not Uri.TryCreate(current, basePath.TrimEnd("/"c) & "/", baseUri) Then Return Nothing
        ' Uri normalises dot segments, so "/images/../x.png" becomes "/x.png" before the prefix
        ' check and is rejected.
        If Not Uri.TryCreate(current, url, target) Then Return Nothing
        If target.Scheme <> Uri.UriSchemeHttp AndAlso target.Scheme <> Uri.UriSchemeHttps Then Return Nothing
        If Uri.Compare(baseUri, target, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) <> 0 Then Return Nothing
        If Not target.AbsolutePath.StartsWith(baseUri.AbsolutePath, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return target.AbsoluteUri
    End Function

    ''' <summary>
    ''' Shared counterpart of GetImageFromUrl, needed because the shared SetImage cannot call
    ''' instance members.
    ''' </summary>
    Public Shared Function GetImageFromUrlWeb(ByVal Url As String) As Byte()
        Using webClient As New Net.WebClient()
            Return webClient.DownloadData(Url)
        End Using
    End Function

    ''' <summary>
    ''' Decodes a data URI and uploads it as a PNG under /&lt;PatientId&gt;/PatientImages on the
    ''' patient's FTP location. It returns the stored file name, or "" when decoding, folder
    ''' creation or the upload fails. BtnSave_ServerClick stores the result as the image path.
    ''' </summary>
    Private Function SaveImage(ByVal PatientId As String, ByVal ImageData As String, ByVal FileName As String, ByVal UniqueId As String) As String
        Dim dtscan As DataTable
        Dim genfn As New GenFunction

        Try
            Dim ImagePath As String = ImageData.Substring(0, ImageData.IndexOf(","))
            ' Everything after the first comma is the base64 payload. Input without a comma makes
            ' IndexOf return -1, so the Substring above throws; the catch turns that, like a
            ' Nothing input, into "".
            ImageData = ImageData.Substring(ImageData.IndexOf(",") + 1)
            Dim bytes = Convert.FromBase64String(ImageData)
            Dim ftppath As String
            Dim FTPusname As String
            Dim FTPpw As String
            Dim _SettingsBLL As New SettingsBLL
            Dim _HospitalSettingsDto As New HospitalSettingsDto
            Dim _PatientFileBLL As New PatientFileBLL
            _HospitalSettingsDto = _SettingsBLL.GetHospitalSettings

            dtscan = _PatientFileBLL.GetScannedFilePath(PatientId)
            If dtscan.Rows.Count > 0 Then
                ' A per-patient scanned-file FTP location takes precedence, and DBNull columns
                ' become "".
                ftppath = IIf(IsDBNull(dtscan.Rows(0).Item("SFC_FTPPATH")), "", dtscan.Rows(0).Item("SFC_FTPPATH"))
                FTPusname = IIf(IsDBNull(dtscan.Rows(0).Item("SFC_FTPPATHUSNAME")), "", dtscan.Rows(0).Item("SFC_FTPPATHUSNAME"))
                FTPpw = IIf(IsDBNull(dtscan.Rows(0).Item("SFC_FTPPATHPWD")), "", dtscan.Rows(0).Item("SFC_FTPPATHPWD"))
            Else
                ftppath = _HospitalSettingsDto.FtpImagePath
                FTPusname = _HospitalSettingsDto.FtpUserName
                FTPpw = _HospitalSettingsDto.FtpPassword
            End If
            ' Covers both a missing row and a blank path column by falling back to the
            ' hospital-wide FTP settings.
            If ftppath = "" Then
                ftppath = _HospitalSettingsDto.FtpImagePath
                FTPusname = _HospitalSettingsDto.FtpUserName
                FTPpw = _HospitalSettingsDto.FtpPassword
            End If


            ' The generated name is UniqueId, an underscore, a timestamp, a random fraction from
            ' Rnd and ".png". It is used only when the row has no file name yet, that is, for
            ' newly added images.
            Dim ftpfilename As String = UniqueId & "_" & DateTime.Now.ToString("yyyyMMddhhmmss") & Rnd(4000) & ".png"
            Dim Path As String = ""
            If FileName = "" Then
                Path = "/" & PatientId & "/" & "PatientImages" & "/" & ftpfilename
            Else
                ' GetFileName keeps only the last segment, so "a/b/c.png" overwrites c.png in the
                ' patient folder.
                Path = "/" & PatientId & "/" & "PatientImages" & "/" & IO.Path.GetFileName(FileName)
            End If

            ' The folder is created before the upload. If that fails, control falls through to the
            ' final Return "".
            If genfn.FtpCreateFolder(ftppath, FTPusname, FTPpw, "/" & PatientId & "/" & "PatientImages") Then
                If genfn.FtpUploadFile(bytes, ftppath & Path, FTPusname, FTPpw) Then
                    If FileName = "" Then
                        Return ftpfilename
                    Else
                        Return IO.Path.GetFileName(FileName)
                    End If
                Else

                    Return ""
                End If
            End If
        Catch ex As Exception
            genfn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Rebuilds the repeater from the posted row values and appends one new row for hdnImageSlno
    ''' and hdnSelectedSrc. Rows are copied rather than re-read from the database, so unsaved
    ''' remarks, edits and delete marks survive the rebind.
    ''' </summary>
    Sub loadDrawingImages()
        Try
            Dim dtImages As New DataTable
            dtImages.Columns.Add("imagesrc")
            dtImages.Columns.Add("Slno")
            dtImages.Columns.Add("FileName")
            dtImages.Columns.Add("Description")
            dtImages.Columns.Add("Delete")
            For i As Integer = 0 To rptImage.Items.Count - 1

                ' If the serial is already present on a row not marked deleted, it warns and
                ' returns before rebinding, so the repeater keeps its current rows. A deleted row
                ' with the same serial does not block re-adding.
                If hdnImageSlno.Value = CType(rptImage.Items(i).FindControl("hdnImageSlno"), System.Web.UI.HtmlControls.HtmlInputHidden).Value And (CType(rptImage.Items(i).FindControl("hdndelete"), System.Web.UI.HtmlControls.HtmlInputHidden).Value <> "Y") Then
                    _genFn.RunScript(Me, "ShowError('Warning','Image already added');", True)
                    RunScript("$('.ImgDraw').removeAttr('data-init');", True)
                    Exit Sub
                End If
                ' Edited image data, when present, takes precedence over the original img src, so
                ' client-side drawing is not lost on rebind.
                If CType(rptImage.Items(i).FindControl("hdnimagedata"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim = "" Then
                    dtImages.Rows.Add(CType(rptImage.Items(i).FindControl("imgImagesData"), System.Web.UI.HtmlControls.HtmlImage).Attributes("src"), CType(rptImage.Items(i).FindControl("hdnImageSlno"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("hdnFileName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("txtRemarks"), System.Web.UI.HtmlControls.HtmlTextArea).Value, CType(rptImage.Items(i).FindControl("hdndelete"), System.Web.UI.HtmlControls.HtmlInputHidden).Value)
                Else
                    dtImages.Rows.Add(CType(rptImage.Items(i).FindControl("hdnimagedata"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("hdnImageSlno"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("hdnFileName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("txtRemarks"), System.Web.UI.HtmlControls.HtmlTextArea).Value, CType(rptImage.Items(i).FindControl("hdndelete"), System.Web.UI.HtmlControls.HtmlInputHidden).Value)
                End If
            Next
            ' The new row has an empty file name, so SaveImage will generate one for it.
            dtImages.Rows.Add(hdnSelectedSrc.Value, hdnImageSlno.Value, "", "", "N")
            dtImages.AcceptChanges()
            rptImage.DataSource = dtImages
            rptImage.DataBind()
            RunScript("$('.ImgDraw').removeAttr('data-init');", True)
            ' The appended row is always last, so index Count - 1 is the new image's remarks box.
            CType(rptImage.Items(rptImage.Items.Count - 1).FindControl("txtRemarks"), System.Web.UI.HtmlControls.HtmlTextArea).Focus()
        Catch ex As Exception
            Dim _GenFn As New GenFunction
            _GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Deleting does not remove the row. The row is rebuilt with Delete = "Y", which hides it in
    ''' ItemDataBound and makes BtnSave_ServerClick delete its FTP file.
    ''' </summary>
    Protected Sub rptImage_ItemCommand(source As Object, e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptImage.ItemCommand

        Try
            If e.CommandName = "DeleteRow" Then
                Dim dtImages As New DataTable
                dtImages.Columns.Add("imagesrc")
                dtImages.Columns.Add("Slno")
                dtImages.Columns.Add("FileName")
                dtImages.Columns.Add("Description")
                dtImages.Columns.Add("Delete")
                For i As Integer = 0 To rptImage.Items.Count - 1
                    ' The command argument is compared with each row's serial, and every other row
                    ' is copied with its current state.
                    If e.CommandArgument.ToString().Trim() <> CType(rptImage.Items(i).FindControl("hdnImageSlno"), System.Web.UI.HtmlControls.HtmlInputHidden).Value Then
                        If CType(rptImage.Items(i).FindControl("hdnimagedata"), System.Web.UI.HtmlControls.HtmlInputHidden).Value.Trim <> "" Then
                            dtImages.Rows.Add(CType(rptImage.Items(i).FindControl("hdnimagedata"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("hdnImageSlno"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("hdnFileName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("txtRemarks"), System.Web.UI.HtmlControls.HtmlTextArea).Value, CType(rptImage.Items(i).FindControl("hdndelete"), System.Web.UI.HtmlControls.HtmlInputHidden).Value)
                        Else
                            dtImages.Rows.Add(CType(rptImage.Items(i).FindControl("imgImagesData"), System.Web.UI.HtmlControls.HtmlImage).Attributes("src"), CType(rptImage.Items(i).FindControl("hdnImageSlno"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("hdnFileName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("txtRemarks"), System.Web.UI.HtmlControls.HtmlTextArea).Value, CType(rptImage.Items(i).FindControl("hdndelete"), System.Web.UI.HtmlControls.HtmlInputHidden).Value)
                        End If
                    Else
                        ' The deleted row keeps its original img src rather than any edited data,
                        ' since only its file name matters from here on.
                        dtImages.Rows.Add(CType(rptImage.Items(i).FindControl("imgImagesData"), System.Web.UI.HtmlControls.HtmlImage).Attributes("src"), CType(rptImage.Items(i).FindControl("hdnImageSlno"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("hdnFileName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("txtRemarks"), System.Web.UI.HtmlControls.HtmlTextArea).Value, "Y")
                    End If
                Next
                dtImages.AcceptChanges()
                rptImage.DataSource = dtImages
                rptImage.DataBind()
                RunScript("$('.ImgDraw').removeAttr('data-init');", True)
            End If

        Catch ex As Exception
            Dim _GenFn As New GenFunction
            _GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub

    ''' <summary>
    ''' When addScriptTag is True the script is wrapped in a jQuery document-ready handler. The key
    ''' combines the time with a random number because ScriptManager keeps only the first block for
    ''' a given type and key, so two calls in the same second need different keys.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag = True Then
            Script = "$(document).ready(function() {   " & Script & "});"

        End If
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub
    Protected Sub btnLoadDraw_ServerClick(sender As Object, e As System.EventArgs) Handles btnLoadDraw.ServerClick
        loadDrawingImages()
    End Sub

    Protected Sub btnImage_ServerClick(sender As Object, e As System.EventArgs) Handles btnImage.ServerClick
        LoadImages()
    End Sub

    ''' <summary>
    ''' For each repeater row: a row not marked deleted that has an image is uploaded through
    ''' SaveImage and added to the list, and a row marked deleted has its FTP file deleted. The list
    ''' of kept rows is then saved in one call, and on success the page is reloaded from stored
    ''' data.
    ''' </summary>
    Protected Sub BtnSave_ServerClick(sender As Object, e As EventArgs) Handles BtnSave.ServerClick
        Try
            Dim _OPDto_Lst As New List(Of OPImageDto)
            Dim OPBLL As New OpConsultBLL
            Dim result As String = ""
            For i As Integer = 0 To rptImage.Items.Count - 1
                Dim _OPDto As New OPImageDto
                If CType(rptImage.Items(i).FindControl("hdndelete"), System.Web.UI.HtmlControls.HtmlInputHidden).Value <> "Y" Then
                    ' Rows with neither edited data nor an img src are skipped entirely.
                    If Not (CType(rptImage.Items(i).FindControl("hdnimagedata"), System.Web.UI.HtmlControls.HtmlInputHidden).Value = "" And CType(rptImage.Items(i).FindControl("imgImagesData"), System.Web.UI.HtmlControls.HtmlImage).Attributes("src") = "") Then
                        ' Edited images arrive as data URIs and go straight to SaveImage.
                        If CType(rptImage.Items(i).FindControl("hdnimagedata"), System.Web.UI.HtmlControls.HtmlInputHidden).Value <> "" Then
                            _OPDto.imagePath = SaveImage(Request.Item("Pt_No"), CType(rptImage.Items(i).FindControl("hdnimagedata"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, CType(rptImage.Items(i).FindControl("hdnFileName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, "PATIMAGES")
                        Else
                            Dim sdata As String = ""
                            Try
                                ' An unedited image is fetched again through ResolveWebImageUrl,
                                ' so only addresses under the web image path are downloaded.
                                Dim imageUrl As String = ResolveWebImageUrl(CType(rptImage.Items(i).FindControl("imgImagesData"), System.Web.UI.HtmlControls.HtmlImage).Attributes("src"))
                                If imageUrl Is Nothing Then
                                    Throw New ArgumentException("The image source is not an address under the image path.")
                                End If
                                sdata = GetImageDataAsBase64(imageUrl)
                                _OPDto.imagePath = SaveImage(Request.Item("Pt_No"), sdata, CType(rptImage.Items(i).FindControl("hdnFileName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, "PATIMAGES")
                            Catch ex As Exception
                                ' Reached when the src is not an allowed URL, for example when it
                                ' is already a data URI from a resized thumbnail. The src is then
                                ' handed to SaveImage as image data.
                                sdata = CType(rptImage.Items(i).FindControl("imgImagesData"), System.Web.UI.HtmlControls.HtmlImage).Attributes("src")
                                _OPDto.imagePath = SaveImage(Request.Item("Pt_No"), sdata, CType(rptImage.Items(i).FindControl("hdnFileName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, "PATIMAGES")
                            End Try
                        End If
                        ' The file size is not measured; "0" is recorded for every image.
                        _OPDto.PatientFileSize = "0"
                        _OPDto.PatientFileType = "Image"
                        _OPDto.imageSlno = Val(CType(rptImage.Items(i).FindControl("hdnImageSlno"), System.Web.UI.HtmlControls.HtmlInputHidden).Value)
                        ' Single quotes are stripped from the remarks before saving.
                        _OPDto.sRemarks = CType(rptImage.Items(i).FindControl("txtRemarks"), System.Web.UI.HtmlControls.HtmlTextArea).Value.Replace("'", "")
                        _OPDto.DoCode = Request.Item("DoCode")
                        _OPDto.VisitNo = Request.Item("VisitNo")
                        _OPDto.IpNo = Request.Item("IPNo")
                        _OPDto.PatientNo = Request.Item("Pt_No")
                        _OPDto_Lst.Add(_OPDto)
                    End If
                Else
                    ' Same FTP location rule as SaveImage: the patient's scanned-file path first,
                    ' then hospital settings when that path is missing or blank.
                    Dim _SettingsBLL As New SettingsBLL
                    Dim _HospitalSettingsDto As New HospitalSettingsDto
                    Dim _PatientFileBLL As New PatientFileBLL
                    _HospitalSettingsDto = _SettingsBLL.GetHospitalSettings
                    Dim dtscan As New DataTable
                    dtscan = _PatientFileBLL.GetScannedFilePath(Request.Item("pt_no"))
                    Dim ftppath As String
                    Dim FTPusname As String
                    Dim FTPpw As String
                    If dtscan.Rows.Count > 0 Then
                        ftppath = IIf(IsDBNull(dtscan.Rows(0).Item("SFC_FTPPATH")), "", dtscan.Rows(0).Item("SFC_FTPPATH"))
                        FTPusname = IIf(IsDBNull(dtscan.Rows(0).Item("SFC_FTPPATHUSNAME")), "", dtscan.Rows(0).Item("SFC_FTPPATHUSNAME"))
                        FTPpw = IIf(IsDBNull(dtscan.Rows(0).Item("SFC_FTPPATHPWD")), "", dtscan.Rows(0).Item("SFC_FTPPATHPWD"))
                    Else
                        ftppath = _HospitalSettingsDto.FtpImagePath
                        FTPusname = _HospitalSettingsDto.FtpUserName
                        FTPpw = _HospitalSettingsDto.FtpPassword
                    End If
                    If ftppath = "" Then
                        ftppath = _HospitalSettingsDto.FtpImagePath
                        FTPusname = _HospitalSettingsDto.FtpUserName
                        FTPpw = _HospitalSettingsDto.FtpPassword
                    End If
                    Dim ftpfilename As String = Me.UniqueID & "_" & DateTime.Now.ToString("yyyyMMddhhmmss") & Rnd(4000) & ".png"
                    Dim Path As String = ""
                    Try
                        Path = "/" & Request.Item("pt_no") & "/" & "PatientImages" & "/" & IO.Path.GetFileName(CType(rptImage.Items(i).FindControl("hdnFileName"), System.Web.UI.HtmlControls.HtmlInputHidden).Value)

                        Dim ftpull As String = ""
                        ftpull = ftppath & Path
                        ' Deletes the file named by the row's hdnFileName in the patient's
                        ' PatientImages folder, using the resolved credentials.
                        Dim ftpRequest As Net.FtpWebRequest = CType(Net.FtpWebRequest.Create(ftpull), Net.FtpWebRequest)
                        ftpRequest.Credentials = New Net.NetworkCredential(FTPusname, FTPpw)
                        ftpRequest.Method = Net.WebRequestMethods.Ftp.DeleteFile
                        Dim ftpResponse As Net.FtpWebResponse = CType(ftpRequest.GetResponse(), Net.FtpWebResponse)
                        ftpResponse = CType(ftpRequest.GetResponse(), Net.FtpWebResponse)
                        ftpResponse.Close()
                    Catch ex As Exception

                    End Try

                End If
            Next
            ' Only rows not marked deleted are in the list. A non-empty result is treated as
            ' success.
            result = OPBLL.SavePatientImages(_OPDto_Lst, Request.Item("DoCode"), Request.Item("Pt_No"), Request.Item("VisitNo"), Request.Item("IPNo"))
            If result <> "" Then
                RunScript("ShowError('Info','Data Saved Successfully');", False)
                ' LoadImages rebinds both the table and the repeater from the database after the
                ' save. The changed flag is reset only on this success path.
                LoadImages()

                RunScript("$('#hdnChanged').val('0')", True)
                RunScript("$('.ImgDraw').removeAttr('data-init');", True)
            Else
                RunScript("ShowError('Error','Failed to Save Patient images');", False)
            End If
        Catch ex As Exception
            Dim _GenFn As New GenFunction
            _GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Save Patient images');", False)
        End Try
    End Sub

    ''' <summary>
    ''' Deleted rows stay in the repeater but are hidden, so their hidden fields still post back and
    ''' BtnSave_ServerClick can act on them.
    ''' </summary>
    Protected Sub rptImage_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptImage.ItemDataBound
        ' Only data items are checked. AndAlso keeps FindControl from running on header or footer
        ' items, which lack hdndelete.
        If ((e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.AlternatingItem)) AndAlso CType(e.Item.FindControl("hdndelete"), System.Web.UI.HtmlControls.HtmlInputHidden).Value = "Y" Then
            e.Item.Visible = False
        End If
    End Sub
End Class
