Public Class _search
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

    ''' <summary>
    ''' Set by Close, and by Search once it has searched, so that the PreRender handler starts no
    ''' search on the same postback.
    ''' </summary>
    Private _Cancel As Boolean

    ''' <summary>
    ''' A session with Pass 0 is redirected and the response ends. _Cancel is reset on every request
    ''' before any click handler runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("Pass") = 0 Then Response.Redirect("default.aspx", 1)
        _Cancel = False

        If Session("LangID") = 2 Then
            btnSearch.ImageUrl = "img/btnSearch2.png"
            btnClose.ImageUrl = "img/btnCancel2.png"
            lblHead.Text = "Pretraživanje"
            lblPoruka.Text = "Za početak pretraživanja u polje traži riječi upišite željene riječi i pritisnite tipku Traži."
            lblPoruka1.Text = "Traži riječi:"
            chkAnd.Text = "Sve tražene riječi moraju biti na istoj stranici"
        Else
            btnSearch.ImageUrl = "img/btnSearch3.png"
            btnClose.ImageUrl = "img/btnCancel3.png"
            lblHead.Text = "Iskanje"
            lblPoruka.Text = "Za začetek iskanja v polje poišči besede vpišite želene besede in pritisnite tipko Poišči."
            lblPoruka1.Text = "Poišči besede:"
            chkAnd.Text = "Vse iskane besede morajo biti na isti strani"

        End If

    End Sub
    ''' <summary>
    ''' Click handlers run before PreRender, so setting _Cancel here stops txtSearchText_PreRender
    ''' from searching.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnClose.Click
        _Cancel = True

        Response.Write("<!DOCTYPE html><html><head><meta http-equiv=""X-UA-Compatible"" content=""IE=edge""><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & _
                       "<title></title><script type=""text/javascript"">")
        Response.Write("parent.document.getElementById('cash_search').style.display='none';")
        Response.Write("top.document.getElementById('radni').contentWindow.document.getElementById('opisPage').focus();")
        Response.Write("</script></head><body></body></html>")
    End Sub
    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSearch.Click
        StartSearch()
        _Cancel = True
        End Sub

    ''' <summary>
    ''' On a non-empty search, the script hides the search frame, reloads the 'radni' frame by
    ''' reassigning its own href, and focuses opisPage there.
    ''' </summary>
    Private Sub StartSearch()
        ' Trimmed text is written back, so input of only spaces counts as empty and just refocuses
        ' the box.
        txtSearchText.Text = Trim(txtSearchText.Text)

        If txtSearchText.Text <> "" Then
            clsCashDB.Search(txtSearchText.Text, chkAnd.Checked, Session("ClientNum"), Session("ClientNum"))
            Response.Write("<!DOCTYPE html><html><head><meta http-equiv=""X-UA-Compatible"" content=""IE=edge""><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & _
                           "<title></title><script type=""text/javascript"">")
            Response.Write("parent.document.getElementById('cash_search').style.display='none';")
            Response.Write("top.document.getElementById('radni').contentWindow.location.href=top.document.getElementById('radni').contentWindow.location.href;")
            Response.Write("top.document.getElementById('radni').contentWindow.document.getElementById('opisPage').focus();")
            Response.Write("</script></head><body></body></html>")
        Else
            txtSearchText.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Runs StartSearch on every request where neither Close nor Search was clicked. On first
    ''' load the box is empty, so it only gets focus.
    ''' </summary>
    Private Sub txtSearchText_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearchText.PreRender
        If _Cancel = False Then
            StartSearch()
        End If
    End Sub
End Class
