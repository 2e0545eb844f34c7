''' <summary>
''' Shows a notice, in Croatian or Slovene, that changes to the manual have been received, giving
''' the date taken from the last info or last change application state. On Close it hides its host
''' element in the parent and calls btn_zadnje_promjene_onclick in the 'izbor' frame to open those
''' changes. Only the query value m=1 is accepted, and any other request is redirected to
''' default.aspx.
''' </summary>
Public Class _msgbox
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A session whose Pass is still 0, as set at session start, is sent back to default.aspx.
        If Session("Pass") = 0 Then Response.Redirect("default.aspx", 1)

        Dim MsgVal As Integer
        Dim InfoVal As String

        ' Val returns 0 for a missing or non-numeric value, so such requests fall through to the
        ' redirect below.
        MsgVal = Val(Request.QueryString("m"))
        If MsgVal > 0 And MsgVal < 2 Then
            Select Case MsgVal
                Case 1
                    ' LastChange is used only when LastInfo is empty.
                    InfoVal = clsCashDB.GetAppState("LastInfo")
                    If InfoVal = "" Then InfoVal = clsCashDB.GetAppState("LastChange")

                    If Session("LangID") = 2 Then
                        'Croatian
                        btnClose.ImageUrl = "img/btnClose2.png"
                        lblHead.Text = "CASH - Objavljene su nove izmjene!"
                        ' The date is rebuilt from characters 4-5, 1-2 and 7-10, so a value shaped
                        ' "AB/CD/EFGH" is shown as "CD.AB.EFGH".
                        lblPoruka.Text = "<b>" & "Primljene su izmjene Priručnika sa zadnjom informacijom objavljenom dana " & Mid(InfoVal, 4, 2) & "." & Mid(InfoVal, 1, 2) & "." & Mid(InfoVal, 7, 4) & ".</b><br><br>Pritiskom na tipku Zatvori, otvorit će se izmjene sa zadnjom informacijom."
                    Else
                        'Slovene
                        btnClose.ImageUrl = "img/btnClose3.png"
                        lblHead.Text = "CASH - Objavljene so nove spremembe!"
                        lblPoruka.Text = "<b>" & "Prejete so spremembe Priročnika z zadnjo informacijo objavljeno dne " & Mid(InfoVal, 4, 2) & "." & Mid(InfoVal, 1, 2) & "." & Mid(InfoVal, 7, 4) & ".</b><br><br>S pritiskom na tipko Zapri se bodo odprle spremembe z zadnjo informacijo."
                    End If
            End Select
        Else
            Response.Redirect("default.aspx", 1)
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnClose.Click
        ' Clears the session flag that Session_Start also initialises to 0.
        Session("NewMsg") = 0
        Response.Write("<!DOCTYPE html><html><head><meta http-equiv=""X-UA-Compatible"" content=""IE=edge""><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & _
                       "<title></title><script type=""text/javascript"">")
        ' The script runs inside the notice's own frame, so it reaches the hosting element through
        ' parent and the other frame through top.
        Response.Write("parent.document.getElementById('cash_msgBox').style.display='none';")
        Response.Write("top.document.getElementById('izbor').contentWindow.btn_zadnje_promjene_onclick();")
        Response.Write("</script></head><body></body></html>")
    End Sub

End Class
