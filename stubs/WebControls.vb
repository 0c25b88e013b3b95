' Stand-in for the document-library server's page helpers (not the real server): the site and web of
' a request, and HTML encoding, which hands on to System.Web.
Imports System.Web

Namespace Microsoft.SharePoint.WebControls
    Public Class SPControl
        Public Shared Function GetContextWeb(ByVal context As HttpContext) As SPWeb
            Return GetContextSite(context).OpenWeb()
        End Function

        Public Shared Function GetContextSite(ByVal context As HttpContext) As SPSite
            Return New SPSite(context.Request.Url.AbsoluteUri)
        End Function
    End Class
End Namespace

Namespace Microsoft.SharePoint.Utilities
    Public Class SPEncode
        Public Shared Function HtmlEncode(ByVal text As String) As String
            Return HttpUtility.HtmlEncode(text)
        End Function
    End Class
End Namespace
