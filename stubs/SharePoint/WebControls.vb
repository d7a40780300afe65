' Stand-in for SharePoint, which is not rebuilt: the site and web of a request.
Imports System.Web

Namespace Microsoft.SharePoint.WebControls

    Public Class SPControl

        Public Shared Function GetContextSite(ByVal context As HttpContext) As SPSite
            Return New SPSite(context.Request.Url.GetLeftPart(UriPartial.Authority))
        End Function

        Public Shared Function GetContextWeb(ByVal context As HttpContext) As SPWeb
            Return New SPWeb(context.Request.Url.GetLeftPart(UriPartial.Authority))
        End Function

    End Class

End Namespace
