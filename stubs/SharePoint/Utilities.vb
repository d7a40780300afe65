' Stand-in for SharePoint, which is not rebuilt: SPEncode hands on to System.Web.
Imports System.Web

Namespace Microsoft.SharePoint.Utilities

    Public Class SPEncode

        Public Shared Function HtmlEncode(ByVal text As String) As String
            Return HttpUtility.HtmlEncode(text)
        End Function

    End Class

End Namespace
