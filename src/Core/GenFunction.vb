Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.UI

Namespace Cylaza.Sysatro.CAS.Core

    Public Class GenFunction

        ' A request with no signed-in user goes to the system's sign-in page, which sends it back to ReturnUrl.
        Public Sub CheckSession()
            ' A missing session and a missing or empty UserID both redirect, since & "" turns
            ' Nothing into an empty string; Redirect with True ends the request here.
            Dim context As HttpContext = HttpContext.Current
            If context.Session Is Nothing OrElse context.Session("UserID") & "" = "" Then
                context.Response.Redirect("~/Login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl), True)
            End If
        End Sub

        ''' <summary>
        ''' Each entry is a timestamped line of user, form and message, followed by the exception's
        ''' full text; any failure while writing, a Nothing ex included, is swallowed so logging
        ''' never throws.
        ''' </summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal UserId As String, ByVal FormName As String)
            Try
                File.AppendAllText(HttpContext.Current.Server.MapPath("~/Documents/ErrorLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & UserId & " " & FormName & " " & Message & vbCrLf & ex.ToString() & vbCrLf)
            Catch
            End Try
        End Sub

        Public Sub RunScript(ByVal page As Page, ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
            If addScriptTag = True Then
                Script = "$(document).ready(function() {   " & Script & "});"
            End If
            ' The key joins the current second with a random number so several blocks registered
            ' in one request stay apart; a repeated key would make the later block be skipped.
            ScriptManager.RegisterClientScriptBlock(page, page.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
        End Sub

        ' True when each level of Folder exists on the store afterwards.
        Public Function FtpCreateFolder(ByVal FtpPath As String, ByVal UserName As String, ByVal Password As String, ByVal Folder As String) As Boolean
            Dim path As String = ""
            ' Each level is made in turn: Folder "P1/PatientImages" makes FtpPath/P1, then
            ' FtpPath/P1/PatientImages, and empty segments are dropped.
            For Each part As String In Folder.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
                path = path & "/" & part
                ' Only WebException is ignored here; any other exception, such as FtpRequest's
                ' cast failing on a URL that isn't ftp, leaves the method.
                Try
                    FtpRequest(FtpPath & path, WebRequestMethods.Ftp.MakeDirectory, UserName, Password).GetResponse().Close()
                Catch ex As WebException
                    ' The level is there already, or can't be made: the listing below tells.
                End Try
            Next
            Try
                ' Listing the last level, with a trailing slash, proves that it exists; an empty
                ' Folder lists FtpPath's root instead.
                FtpRequest(FtpPath & path & "/", WebRequestMethods.Ftp.ListDirectory, UserName, Password).GetResponse().Close()
                Return True
            Catch ex As Exception
                AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            End Try
            Return False
        End Function

        Public Function FtpUploadFile(ByVal bytes As Byte(), ByVal FileUrl As String, ByVal UserName As String, ByVal Password As String) As Boolean
            Try
                Dim request As FtpWebRequest = FtpRequest(FileUrl, WebRequestMethods.Ftp.UploadFile, UserName, Password)
                Using stream As Stream = request.GetRequestStream()
                    stream.Write(bytes, 0, bytes.Length)
                End Using
                ' The upload is not known to have succeeded until the response comes back, so the
                ' response is fetched before True is returned.
                request.GetResponse().Close()
                Return True
            Catch ex As Exception
                AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            End Try
            Return False
        End Function

        Private Function FtpRequest(ByVal Url As String, ByVal Method As String, ByVal UserName As String, ByVal Password As String) As FtpWebRequest
            ' The cast needs an ftp URL; credentials are set on each request because every FTP
            ' call here builds a fresh one.
            Dim request As FtpWebRequest = CType(WebRequest.Create(Url), FtpWebRequest)
            request.Method = Method
            request.Credentials = New NetworkCredential(UserName, Password)
            Return request
        End Function

    End Class

End Namespace
