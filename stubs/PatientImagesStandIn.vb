' Stand-in for the hospital system's patient image page (PatientImages.aspx), which the
' Graphical Assessment page opens in its dialog: it only shows whose images it stands for.
Imports System.Web

Public Class PatientImagesStandIn
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.Write("<!DOCTYPE html><html><head><title>Patient images</title></head><body><p id=""patient"">Patient images of " &
            HttpUtility.HtmlEncode(context.Request("PT_NO")) & ", visit " & HttpUtility.HtmlEncode(context.Request("VisitNo") & context.Request("IPNo")) & "</p></body></html>")
    End Sub
End Class
