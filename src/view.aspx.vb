Public Class view
    Inherits System.Web.UI.Page

    Protected Reply As String = ""

    ' The cached reply was stored with "<br>" for line ends and is shown as HTML.
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        Dim whois As String = New domaininfo().GetWhois(Request.QueryString("dom"))
        If whois <> "null" Then
            Reply = whois
        End If
    End Sub

End Class
