Imports System.IO
Imports System.Web
Imports System.Web.Script.Serialization

''' <summary>
''' The partner page that the provisioning link opens: answers the checks of QueryString (codes,
''' ProfileName and Params) as JSON.
''' </summary>
Public Class PartnerProvisioningPage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean = True Implements IHttpHandler.IsReusable

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "application/json"
        context.Response.Write(New JavaScriptSerializer().Serialize(New QueryString()))
    End Sub
End Class

''' <summary>Reads a POSTed JSON HandlerRequest and answers its provisioning XML.</summary>
Public Class HandlerRequestEndpoint
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean = True Implements IHttpHandler.IsReusable

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim request As HandlerRequest = New JavaScriptSerializer().Deserialize(Of HandlerRequest)(New StreamReader(context.Request.InputStream).ReadToEnd())
        context.Response.ContentType = "text/xml"
        context.Response.Write(Tools.BuildConfigurationXML(request).OuterXml)
    End Sub
End Class

''' <summary>Sandbox page: answers the partner provisioning link for the request's schemeguid.</summary>
Public Class PartnerLinkPage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean = True Implements IHttpHandler.IsReusable

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "text/plain"
        context.Response.Write(Tools.BuildPartnerProvisioningURL(context.Request("schemeguid")))
    End Sub
End Class
