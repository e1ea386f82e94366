Public Class _default
    Inherits System.Web.UI.Page

    Protected Result As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        Dim dom As String = Request.QueryString("dom")
        If Not String.IsNullOrEmpty(dom) Then
            Result = New domainquery().GetDomainStatusHtml(dom)
        End If
    End Sub

End Class
