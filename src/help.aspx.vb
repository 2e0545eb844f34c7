''' <summary>
''' Serves help content stored in the database through a single page: the id query string names a
''' stored path, or a "chelp-" key that opens the main help page at a given topic. The row returned
''' by clsCashDB.GetObject holds either text (FileTypeID below 3) or binary data. Text is rewritten
''' before it is written out, while binary data is sent as it is. Because the rewriting turns
''' relative links into help.aspx?id=... requests, linked pages, scripts, styles and images found by
''' those replacements come back through this same Page_Load. Language and locale come from the
''' session, or from the registry when the session locale is empty.
''' </summary>
Public Class _help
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
        Dim tabBLOB As System.Data.DataRow
        Dim whereIn As String = ""
        Dim fileTypeID As Integer
        Dim langID As Integer
        Dim Locale As String
        Dim kljuc As String

        ' An empty locale means the session values were never set, so both are read from the
        ' registry and cached in the session for later requests.
        If Session("Locale") = "" Then
            langID = clsCashSys.GetPRIBEZORegistry("CASH", "", "LangID", "")
            Locale = clsCashSys.GetPRIBEZORegistry("CASH", "Paths", "Locale", "")
            Session("LangID") = langID
            Session("Locale") = Locale
        Else
            langID = Session("LangID")
            Locale = Session("Locale")
        End If

        whereIn = Request.QueryString("id")
        kljuc = ""
        ' With no id the main page opens at the "000-top" topic.
        If whereIn = "" Then whereIn = "chelp-000-top"

        ' A "chelp-" id is a topic key rather than a path, so "chelp-000-top" with locale "hr"
        ' keeps kljuc = "000-top" and loads "\hr\cashhlp\cashhlp.htm".
        If Microsoft.VisualBasic.Left(whereIn, 6) = "chelp-" Then
            kljuc = Mid(whereIn, 7)
            whereIn = "\" & Locale & "\cashhlp\cashhlp.htm"
        End If

        ' Stored keys use backslashes, while the rewritten links below produce forward slashes, so
        ' every path is normalised before the lookup.
        whereIn = Replace(whereIn, "/", "\")
        tabBLOB = clsCashDB.GetObject(whereIn)

        ' A missing row gets an error page in Croatian (langID 2) or Slovene, with the encoded
        ' path, and nothing else is sent.
        If tabBLOB Is Nothing Then
            If langID = 2 Then
                Response.Write("<!DOCTYPE html><html><head><meta http-equiv=""X-UA-Compatible"" content=""IE=edge""><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & _
                               "<title>CASH - Upute o uporabi v" & Session("CashVer") & "</title></head><body><font face=""Verdana"" size=""2""><h3><p>Upute za Priručnik trenutno nisu dostupane.</p></h3>")
                Response.Write("<p>Dogodila se pogreška pri pristupu u bazu Priručnika. Molimo pokušajte ponovno kasnije.<br><br>File: " & Server.HtmlEncode(whereIn) & "</p></font></body></html>")
            Else
                Response.Write("<!DOCTYPE html><html><head><meta http-equiv=""X-UA-Compatible"" content=""IE=edge""><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & _
                               "<title>CASH - Navodila za uporabo v" & Session("CashVer") & "</title></head><body><font face=""Verdana"" size=""2""><h3><p>Navodila za Priročnik trenutno niso dostopne.</p></h3>")
                Response.Write("<p>Zgodila se je napaka pri dostopu do baze Priročnika. Prosimo poskusite ponovno kasneje.<br><br>File: " & Server.HtmlEncode(whereIn) & "</p></font></body></html>")
            End If
            Exit Sub
        End If

        fileTypeID = tabBLOB.Item("FileTypeID")

        Dim bPageText As String
        Dim bBinaryValue() As Byte = Nothing
        bPageText = ""

        ' Types below 3 hold text in PageText, and all others hold bytes in BinValue. Both
        ' branches below make the same test, so the two must stay in step.
        If fileTypeID < 3 Then
            bPageText = tabBLOB.Item("PageText")
        Else
            bBinaryValue = tabBLOB.Item("BinValue")
        End If

        If fileTypeID < 3 Then
            If whereIn = "\" & Locale & "\cashhlp\cashhlp.htm" Then
                If langID = 2 Then
                    bPageText = Replace(bPageText, "<title>CASH - Upute o uporabi</title>", "<title>CASH - Upute o uporabi v" & Session("CashVer") & "</title>")
                Else
                    bPageText = Replace(bPageText, "<title>CASH - Navodila za uporabo</title>", "<title>CASH - Navodila za uporabo v" & Session("CashVer") & "</title>")
                End If
                bPageText = Replace(bPageText, "cashtype=0", "cashtype=4")
                If Len(kljuc) > 0 Then
                    ' Worked example: "000-top" becomes "con000-top" and then "con000.htm#top".
                    ' Every dash is replaced, so "001-a-b" would give "con001.htm#a.htm#b".
                    kljuc = "con" & kljuc
                    kljuc = Replace(kljuc, "-", ".htm#")
                    bPageText = Replace(bPageText, "/cashhlp/con000.htm", "/cashhlp/" & Server.HtmlEncode(kljuc))
                End If

                bPageText = Replace(bPageText, "cashclient=''", "cashclient=" & Session("ClientNum"))
            End If

            ' The order matters here. "../../" is collapsed first so that deeper links also match
            ' the locale, shared and system prefixes that route them back through help.aspx.
            bPageText = Replace(bPageText, "../../", "../")
            bPageText = Replace(bPageText, "../" & Locale & "", "help.aspx?id=/" & Locale & "")
            bPageText = Replace(bPageText, "../shared", "help.aspx?id=/shared")
            bPageText = Replace(bPageText, "../system", "help.aspx?id=/system")
            ' Only the first "</script>" gets the added check, which sends the browser to
            ' default.aspx unless the top window is named cash_help. A page with no script tag
            ' gets no check.
            bPageText = Replace(bPageText, "</script>", "</script><script type=""text/javascript"">if(window.top.name!='cash_help'){top.location.href='default.aspx';}</script>", , 1)

            ' Text with any other extension is written without an added Content-Type header.
            If Microsoft.VisualBasic.Right(whereIn, 4) = ".htm" Or Microsoft.VisualBasic.Right(whereIn, 5) = ".html" Then Response.AppendHeader("Content-Type", "text/html")
            If Microsoft.VisualBasic.Right(whereIn, 3) = ".js" Then Response.AppendHeader("Content-Type", "application/x-javascript")
            If Microsoft.VisualBasic.Right(whereIn, 4) = ".css" Then Response.AppendHeader("Content-Type", "text/css")

            Response.Write(bPageText)
        Else
            ' Binary data with any other extension is written without an added Content-Type
            ' header.
            If Microsoft.VisualBasic.Right(whereIn, 4) = ".jpg" Or Microsoft.VisualBasic.Right(whereIn, 5) = ".jpeg" Then Response.AppendHeader("Content-Type", "image/jpeg")
            If Microsoft.VisualBasic.Right(whereIn, 4) = ".gif" Then Response.AppendHeader("Content-Type", "image/gif")
            If Microsoft.VisualBasic.Right(whereIn, 4) = ".png" Then Response.AppendHeader("Content-Type", "image/png")
            If Microsoft.VisualBasic.Right(whereIn, 4) = ".ico" Then Response.AppendHeader("Content-Type", "image/ico")
            If Microsoft.VisualBasic.Right(whereIn, 4) = ".cur" Then Response.AppendHeader("Content-Type", "application/octet-stream")
            Response.BinaryWrite(bBinaryValue)
        End If
    End Sub
End Class
