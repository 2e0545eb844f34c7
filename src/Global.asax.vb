Imports System.Web
Imports System.Web.SessionState

Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
    End Sub

    ''' <summary>
    ''' Every key is seeded here so pages can compare session values without a null check. LangID 2
    ''' with locale "hr" is the Croatian default that pages test for.
    ''' </summary>
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started
        Session.Timeout = 240
        Session("Pass") = 0
        Session("StartUp") = 0
        Session("LangID") = 2
        Session("Locale") = "hr"
        Session("CashName") = ""
        Session("CashVer") = ""
        Session("SID") = Session.SessionID
        Session("RegNum") = ""
        Session("StartDate") = ""
        Session("EndDate") = ""
        Session("LimEd") = 0
        Session("CorpLic") = 0
        Session("ClientNum") = 0
        Session("ClientName") = ""
        Session("ClientIP") = ""
        Session("NewMsg") = 0
        Session("CIPEx") = ""
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
    End Sub

    ''' <summary>
    ''' Session_End fires only with in-process session state. It passes the ClientIP and SID values
    ''' seeded at session start to clsCashSys.CashTSUnlock.
    ''' </summary>
    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
        clsCashSys.CashTSUnlock(Session("ClientIP"), Session("SID"))
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends
    End Sub

End Class
