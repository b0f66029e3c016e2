' The start: serves global.quickvalidation.aspx, as registered in Web.config.
Public Class QuickValidationHandler
    Implements Web.IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(context As Web.HttpContext) Implements Web.IHttpHandler.ProcessRequest
        ' Puts the licence object into application state if it is missing, keeping an existing
        ' one, before the page builds its answer.
        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", False)
        global_quickvalidation.ResponsePage()
    End Sub
End Class
