Imports System.Web
Imports System.Web.Mail

Public Class MyHandler
    Implements System.Web.IHttpHandler 

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        ' Requests without a Referer header get ErrorDefault.htm from the application root instead
        ' of the requested file.
        If (IsNothing(context.Request.UrlReferrer)) Then
            context.Response.WriteFile(context.Request.PhysicalApplicationPath & "ErrorDefault.htm")
            Return
        End If

        ' A referrer that renders as empty text is turned away the same way.
        If context.Request.UrlReferrer.ToString() = "" Then
            context.Response.WriteFile(context.Request.PhysicalApplicationPath & "ErrorDefault.htm")
            Return
        End If

        context.Response.Expires = 0

        context.Response.Clear()

        ' Sending the file mapped from PhysicalPath as generic binary makes browsers download it
        ' rather than render it.
        context.Response.ContentType = "application/octet-stream"

        context.Response.WriteFile(context.Request.PhysicalPath)

        context.Response.End()

        Return
    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' ASP.NET may reuse one instance across requests, since the handler keeps no fields.
            Return True
        End Get
    End Property

End Class
