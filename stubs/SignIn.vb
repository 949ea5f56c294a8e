' Stand-in for the larger site's sign-in, which is not part of this module:
' signin.ashx?guid=…&type=SuperAdmin&rights=a,b&ReturnUrl=… puts that agent into the session.
Public Class SignIn
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim q = context.Request.QueryString
        Dim vars As New SessionVars
        vars.agent.GUID = If(q("guid"), "")
        vars.agent.AgentType = CType([Enum].Parse(GetType(AgentTypes), If(q("type"), "User")), AgentTypes)
        vars.agent.Rights.AddRange(If(q("rights"), "").Split(","c).Where(Function(r) r <> ""))
        context.Session("SessionVariables") = vars
        context.Response.Redirect(If(q("ReturnUrl"), "/"), False)
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
