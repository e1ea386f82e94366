Public Class Global_asax
    Inherits System.Web.HttpApplication

    Protected Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        Dim ex As Exception = Server.GetLastError()
        ErrorLogger.WriteLog(ex.Message, ex)
        ErrorLogger.SendErrorMail(ex.Message, ex)
    End Sub

End Class
