Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data


''' <summary>
''' Web page that serves stored manual content by virtual path from the database, and also answers
''' the lock and unlock calls made by the script it injects into the main frame page.
''' </summary>
Public Class _cashinet
    Inherits System.Web.UI.Page

    Protected WithEvents lblCont As System.Web.UI.WebControls.Label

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
    ''' A request that has a ts value only updates the lock state and never serves content. Any
    ''' other request resolves a path, loads the record, rewrites the HTML for a few known pages,
    ''' sets the Content-Type from the extension, and writes either text or bytes.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rec As DataRow
        Dim CashLangID As Integer
        Dim vpath As String
        Dim spath As String
        Dim html As String
        Dim bin As Byte()
        Dim FileTypeID As Integer
        Dim ts As String
        Dim locked As Boolean
        Dim tmp As String
        Dim newmsgx As String
        Dim newmsgtxt As String
        Dim newmsgjs As String
        Dim newschjs As String
        Dim lastcheck As String

        ' The injected script sends ts as "3" + SID + "1" or "0", then "?" and a timestamp. For
        ' example, "3ABC1?12345" is cut at the "?" to "3ABC1". Substring(1, Len - 2) then takes
        ' the SID "ABC" by dropping the first and last characters.
        ts = Request.QueryString("ts")
        If ts <> "" Then
            'Javascript sa naziva inače id
            'Ovo je promjenjivo odmah na početku checksuma. ?param parametri se prenose iz js, itd, ne bune se u server
            If InStr(ts, "?") Then ts = Left(ts, InStr(ts, "?") - 1)

            ' The last character picks the action. A 2 only sets StartUp, a 1 locks the SID, and
            ' any other digit unlocks it.
            If Int(Right(ts, 1)) = 2 Then
                'Pozvana je stranica bez potrebe da se pročita datoteka
                Session("StartUp") = 2
            ElseIf Int(Right(ts, 1)) = 1 Then
                'Lock
                clsCashSys.CashTSLock(Session("ClientIP"), ts.Substring(1, Len(ts) - 2))
                ' A one-space body is the whole reply to a lock or unlock call, because the
                ' content-serving branch sits in the Else below.
                Response.Write(" ")
            Else
                'Unlock
                clsCashSys.CashTSUnlock(Session("ClientIP"), ts.Substring(1, Len(ts) - 2))
                Response.Write(" ")
            End If
        Else
            ' Redirect with endResponse True ends the request here, so a session without Pass
            ' never reaches the database lookup.
            If Session("Pass") = 0 Then
                Response.Redirect("default.aspx", True)
            End If


            ' An empty CashName marks the first content request after login. The language and
            ' locale folder are read from the registry once and cached in session. Only LangID 2
            ' or 3 sets CashName, so with any other value this lookup runs again on each request.
            If Session("CashName") = "" Then
                'Nije spremljeno, saznaj nakon logina
                'Retrieve info from DB!
                CashLangID = clsCashSys.GetPRIBEZORegistry("CASH", "", "LangID", "")
                spath = clsCashSys.GetPRIBEZORegistry("CASH", "Paths", "Locale", "")

                If CashLangID = 2 Then
                    Session("CashName") = "Priručnik o novčanicama"
                ElseIf CashLangID = 3 Then
                    Session("CashName") = "Priročnik o bankovcih"
                End If
                Session("LangID") = CashLangID
                Session("Locale") = spath
            Else
                'Imamo v session    
                CashLangID = Session("LangID")
                spath = Session("Locale")
            End If

            'Popuni podatke
            vpath = Request.QueryString("id")

            ' With no id, the main frame page of the locale folder is served. For example, a
            ' locale of "hr" gives "\hr\frmain.htm".
            If vpath = "" Then
                'Bez ikakvog linka.. bacamo na glavni frmain.htm
                vpath = "\" + spath + "\frmain.htm"
            End If

            'Fix za ms
            vpath = Replace(vpath, "/", "\")

            ' Forward slashes were turned into backslashes just above. This makes "/hr/a.htm" and
            ' "\hr\a.htm" produce the same lookup key, and the same form as the page comparisons
            ' below.
            rec = clsCashDB.GetObject(vpath)

            ' No record means an error page in the session language: LangID 2 gets one wording and
            ' every other value gets the other. vpath comes from the query string, so it is
            ' HTML-encoded before being echoed.
            If rec Is Nothing Then
                If CashLangID = 2 Then
                    Response.Write("<!DOCTYPE html><html><head><meta http-equiv=" + Chr(34) + "X-UA-Compatible" + Chr(34) + " content=" + Chr(34) + "IE=edge" + Chr(34) + "><meta http-equiv=" + Chr(34) + "Content-Type" + Chr(34) + " content=" + Chr(34) + "text/html; charset=utf-8" + Chr(34) + "><title>CASH - " & Session("CashName") & " IN v" & Session("CashVer") & " / " & Session("ClientName") & "</title></head><body><font face=" + Chr(34) + "Verdana" + Chr(34) + " size=" + Chr(34) + "2" + Chr(34) + "><h3><p>Priručnik trenutno nije dostupan.</p></h3>")
                    Response.Write("<p>Dogodila se pogreška pri pristupu u bazu Priručnika. Molimo pokušajte ponovno kasnije.<br><br>File: " + Server.HtmlEncode(vpath) + "</p></font></body></html>")
                Else
                    Response.Write("<!DOCTYPE html><html><head><meta http-equiv=" + Chr(34) + "X-UA-Compatible" + Chr(34) + " content=" + Chr(34) + "IE=edge" + Chr(34) + "><meta http-equiv=" + Chr(34) + "Content-Type" + Chr(34) + " content=" + Chr(34) + "text/html; charset=utf-8" + Chr(34) + "><title>CASH - " & Session("CashName") & " IN v" & Session("CashVer") & " / " & Session("ClientName") & "</title></head><body><font face=" + Chr(34) + "Verdana" + Chr(34) + " size=" + Chr(34) + "2" + Chr(34) + "><h3><p>Priročnik trenutno ni dostopen.</p></h3>")
                    Response.Write("<p>Zgodila se je napaka pri dostopu do baze Priročnika. Prosimo poskusite ponovno kasneje.<br><br>File: " + Server.HtmlEncode(vpath) + "</p></font></body></html>")
                End If
                Exit Sub
            End If

            ' FileTypeID below 3 means text held in PageText, while 3 and above means bytes in
            ' BinValue. Only one of html and bin is filled, and the same test later picks Write or
            ' BinaryWrite.
            FileTypeID = rec("FileTypeID")
            html = ""
            bin = Nothing

            If FileTypeID < 3 Then
                html = rec("PageText")
            Else
                bin = CType(rec("BinValue"), Byte())
            End If

            If FileTypeID < 3 Then

                ' The main frame page is where locking starts and where the title, cashtype and
                ' cashclient tokens are filled in before the page is served.
                If vpath = "\" + spath + "\frmain.htm" Then
                    'Ovo se uvijek poziva na prvu, pa se tu ubacuje lock javascript ako je limited Corp edition

                    locked = False
                    ' When CorpLic is 0, the SID is locked now. The first "</script>" only (start
                    ' 1, count 1) gets functions that call back with ts=3<SID>1 every 60000 ms and
                    ' with ts=3<SID>0 on unload, and those calls return to the ts branch above.
                    ' When the lock result is True, this rewritten HTML is discarded anyway.
                    If Session("CorpLic") = 0 Then
                        'Možemo ovdje uraditi lock, ali pobrinuti se koji je to opis
                        'Napisano tako da ide samo za limited, da ostavlja processide za standard edition
                        locked = clsCashSys.CashTSLock(Session("ClientIP"), Session("SID"))

                        html = Replace(html, "</script>", "function lockcash(){var call_Lock=new XMLHttpRequest(); var dt=new Date(); call_Lock.open('GET', 'cashinet.aspx?ts=3" & Session("SID") & "1?'+dt.getTime(), false); call_Lock.send(null); window.setTimeout('lockcash();',60000);} window.setTimeout('lockcash();',60000); function closecash(e){var call_Logout=new XMLHttpRequest(); var dt=new Date(); call_Logout.open('GET', 'cashinet.aspx?ts=3" & Session("SID") & "0?'+dt.getTime(), false); call_Logout.send(null);} window.onbeforeunload=closecash;</script>", 1, 1)
                    End If

                    ' Every "<title></title>" is replaced (count -1). The LimEd variant adds
                    ' StartDate and EndDate. After the title, "cashtype=0" becomes "cashtype=4"
                    ' and the empty cashclient gets the session ClientNum.
                    If locked = False Then
                        If Session("LimEd") = 1 Then
                            html = Replace(html, "<title></title>", "<title>CASH - " & Session("CashName") & " IN LE (" & Session("StartDate") & "-" & Session("EndDate") & ") v" & Session("CashVer") & " / " & Session("ClientName") & "</title>", 1, -1)
                        Else
                            html = Replace(html, "<title></title>", "<title>CASH - " & Session("CashName") & " IN v" & Session("CashVer") & " / " & Session("ClientName") & "</title>", 1, -1)
                        End If

                        'fix za showmenudegug na premium razinu
                        html = Replace(html, "cashtype=0", "cashtype=4", 1, -1)
                        'Dodaj odmah clientNum
                        html = Replace(html, "cashclient=''", "cashclient=" & Session("ClientNum"), 1, -1)
                    Else
                        ' When the lock result is True, a small start page is written instead of
                        ' the content, and StartUp becomes 3. Exit Sub skips the Content-Type
                        ' handling below.
                        Session("StartUp") = 3
                        tmp = "<!DOCTYPE html><html><head><meta http-equiv=" + Chr(34) + "X-UA-Compatible" + Chr(34) + " content=" + Chr(34) + "IE=edge" + Chr(34) + "><meta http-equiv=" + Chr(34) + "Content-Type" + Chr(34) + " content=" + Chr(34) + "text/html; charset=utf-8" + Chr(34) + "><link rel=" + Chr(34) + "SHORTCUT ICON" + Chr(34) + " href=" + Chr(34) + "img/cash16.ico" + Chr(34) + "><title>CASH - Start IN v" & Session("CashVer") & " / " & Session("ClientName") & "</title><link rel=" + Chr(34) + "stylesheet" + Chr(34) + " type=" + Chr(34) + "text/css" + Chr(34) + " href=" + Chr(34) + "img/splash_in.css" + Chr(34) + "><script type=" + Chr(34) + "text/javascript" + Chr(34) + ">"
                        tmp = tmp + "function cashlocked(){window.location.href='';"
                        tmp = tmp + "}</script></head>"
                        tmp = tmp + "<body onload=" + Chr(34) + "cashlocked();" + Chr(34) + " onselectstart=" + Chr(34) + "return(false);" + Chr(34) + " oncontextmenu=" + Chr(34) + "return(false);" + Chr(34) + ">"
                        tmp = tmp + "</body></html>"
                        Response.Write(tmp)
                        Exit Sub
                    End If

                ElseIf Left(vpath, 10) = "\" + spath + "\frmcpv" Then
                    'Ovo se zove frmain iz frameseta
                    'Ako je novi member, powerup box!
                    If Session("NewMsg") = 0 Then
                        ' This branch handles paths whose first 10 characters are "\" + spath +
                        ' "\frmcpv". That only matches with a two-character spath, as in
                        ' "\hr\frmcpv". While NewMsg is 0, the stored LastInfo state, or
                        ' LastChange when LastInfo is empty, is compared against the cookie value.
                        newmsgx = clsCashDB.GetAppState("LastInfo")
                        If newmsgx = "" Then
                            newmsgx = clsCashDB.GetAppState("LastChange")
                        End If

                        Err.Clear()
                        ' Reading a missing cookie raises an error. With Resume Next, that error
                        ' only sets Err.Number, which is how a first visit is detected.
                        On Error Resume Next
                        'Gledati trenutni state, nemoj dirati u DB
                        tmp = Request.Cookies("Cash")("LastInfo")
                        ' On a first visit the current state is stored in a long-lived cookie and
                        ' the message box is flagged as new.
                        If Err.Number > 0 Then
                            'Ovo je prvi put, nema state varijable
                            Response.Cookies("Cash")("LastInfo") = newmsgx
                            Response.Cookies("Cash").Expires = #1/1/2090#
                            Session("NewMsg") = 1
                        ElseIf newmsgx <> tmp Then
                            'Izmjena je napravljena ili obrisana, oznociti da je novo
                            Response.Cookies("Cash")("LastInfo") = newmsgx
                            Response.Cookies("Cash").Expires = #1/1/2090#
                            ' A differing cookie value means the state changed since the last
                            ' visit, so the cookie is updated and the box is flagged again. NewMsg
                            ' becomes 1 in both cases, so later requests in this session skip this
                            ' check.
                            Session("NewMsg") = 1
                        Else
                            Session("NewMsg") = 0
                        End If
                        ' Normal error handling is restored so that faults after this point are
                        ' raised as usual.
                        On Error GoTo 0

                        clsCashDB.CheckIfNew(Session("ClientNum"))
                    End If

                    ' The overlay goes in before every "</body>" (Replace default count), and its
                    ' iframe loads msgbox.aspx?m=1.
                    If Session("NewMsg") = 1 Then
                        newmsgtxt = "<div id='cash_msgBox' style='position:absolute; display: block; left:0px; top:0px; width:100%; height:100%; z-index:10000;'>" +
                                    "<div style='position:absolute; left:0px; top:0px; width:100%; height:100%; filter:alpha(opacity=60); opacity:0.6; background-color:white;'></div>" +
                                    "<div id='msgBoxSha' style='z-index:10001; display:none; position:absolute; width:476px; height:176px; filter:alpha(opacity=60); opacity:0.6; background-color:black;'></div>" +
                                    "<div id='msgBox' style='z-index:10002; display:none; position:absolute; width:462px; height:162px; border:#9a9a8f 3px solid;'>" +
                                    "<iframe name='msgBox_content' src='msgbox.aspx?m=1' style='width:460px; height:160px; border:1px white solid;' scrolling='no' border='0' frameborder='0'></iframe></div></div>"
                        html = Replace(html, "</body>", newmsgtxt + "</body>")

                        ' The box is centred on the opisPage element. For a height of 700 and a
                        ' width of 1000, csht = round(660/2) - 152 = 178 and cshl = round(715/2) -
                        ' 166 = 358 - 166 = 192. The shadow sits 4px up and left, at 174 and 188.
                        ' The script also reloads the top "info" frame, then shows the box after
                        ' 1000 ms and again on each resize.
                        newmsgjs = "var csht, cshl; " + _
                                   "function msgBox_Show(){ " + _
                                   "csht=Math.round((document.getElementById('opisPage').offsetHeight-40) / 2)-152; " + _
                                   "cshl=Math.round((document.getElementById('opisPage').offsetWidth - 285) / 2)-166;" + _
                                   "document.getElementById('msgBox').style.left=cshl+'px'; " + _
                                   "document.getElementById('msgBox').style.top=csht+'px'; " + _
                                   "document.getElementById('msgBox').style.display='block';" + _
                                   "document.getElementById('msgBoxSha').style.left=(cshl-4)+'px'; " + _
                                   "document.getElementById('msgBoxSha').style.top=(csht-4)+'px'; " + _
                                   "document.getElementById('msgBoxSha').style.display='block';}" + _
                                   "top.document.getElementById('info').contentWindow.location.href=" + _
                                   "top.document.getElementById('info').contentWindow.location.href; " + _
                                   "window.setTimeout('msgBox_Show();',1000); window.onresize=msgBox_Show;"
                        ' The script is added just before "</html>" so that the overlay elements
                        ' it looks up already exist in the page.
                        html = Replace(html, "</html>", "<script type=" + Chr(34) + "text/javascript" + Chr(34) + ">" + newmsgjs + "</script></html>")
                    End If

                    ' Every "href = " becomes "href=''+". For example, "location.href = x" becomes
                    ' "location.href=''+x".
                    html = Replace(html, "href = ", "href=''+")

                ElseIf Left(vpath, 10) = "\" + spath + "\frmcpr" Or Left(vpath, 10) = "\" + spath + "\frmcpt" Then

                    'Baci search script
                    newmsgtxt = "<div id='cash_search' style='position:absolute; display: none; left:0px; top:0px; width:100%; height:100%; z-index:10000;'>" +
                                "<div style='position:absolute; left:0px; top:0px; width:100%; height:100%; filter:alpha(opacity=60); opacity:0.6; background-color:white;'></div>" +
                                "<div id='searchSha' style='z-index:10001; display:none; position:absolute; width:476px; height:216px; filter:alpha(opacity=60); opacity:0.6; background-color:black;'></div>" +
                                "<div id='searchBox' style='z-index:10002; display:none; position:absolute; width:462px; height:202px; border:#9a9a8f 3px solid;'>" +
                                "<iframe name='searchBox_content' src='search.aspx' style='width:460px; height:200px; border:1px white solid;' scrolling='no' border='0' frameborder='0'></iframe></div></div>"
                    ' The frmcpr and frmcpt pages get a search overlay built like the message box
                    ' but taller, 202/216 instead of 162/176, with its iframe loading search.aspx.
                    html = Replace(html, "</body>", newmsgtxt + "</body>")

                    newschjs = "var csht, cshl; " + _
                               "function searchBox_Show(){ " + _
                               "csht=Math.round((document.getElementById('opisPage').offsetHeight-40) / 2)-152; " + _
                               "cshl=Math.round((document.getElementById('opisPage').offsetWidth - 285) / 2)-166;" + _
                               "document.getElementById('searchBox').style.left=cshl+'px'; " + _
                               "document.getElementById('searchBox').style.top=csht+'px'; " + _
                               "document.getElementById('searchBox').style.display='block';" + _
                               "document.getElementById('searchSha').style.left=(cshl-4)+'px'; " + _
                               "document.getElementById('searchSha').style.top=(csht-4)+'px'; " + _
                               "document.getElementById('searchSha').style.display='block';}" + _
                               "searchBox_Show(); document.getElementById('opisPage').onresize=searchBox_Show;"
                    ' Unlike the message box, searchBox_Show runs as soon as the script loads and
                    ' is rehooked on opisPage's resize instead of the window's.
                    html = Replace(html, "</html>", "<script type=" + Chr(34) + "text/javascript" + Chr(34) + ">" + newschjs + "</script></html>")

                ElseIf vpath = "\" + spath + "\info\iggrp.htm" Then
                    ' Here the last-check display is switched on, and its placeholder gets the
                    ' stored LastCheckTime or "-" when that value is empty.
                    lastcheck = clsCashDB.GetAppState("LastCheckTime")
                    html = Replace(html, "showlstchk=0", "showlstchk=1")
                    If lastcheck = "" Then
                        html = Replace(html, "[LastCheckTime]", "-")
                    Else
                        html = Replace(html, "[LastCheckTime]", lastcheck)
                    End If

                ElseIf vpath = "\" + spath + "\frmcrs.htm" Then
                    ' The license page shows the corporate part only for CorpLic 1. Its
                    ' placeholders are filled from session values, fixed intranet labels and the
                    ' host name of the request URL.
                    If Session("CorpLic") = 1 Then
                        html = Replace(html, "showcorplic=0", "showcorplic=1")
                    End If

                    html = Replace(html, "[RegNum]", Session("RegNum"))
                    html = Replace(html, "[LicNum]", "1 CLIENT (IN)")
                    html = Replace(html, "[RegDate]", Session("strRegDate"))
                    html = Replace(html, "[ProgVer]", Session("CashVer"))
                    html = Replace(html, "[ClientName]", Session("ClientName"))
                    'OVO JE IN
                    html = Replace(html, "[CashType]", "IN")
                    html = Replace(html, "[ClientDesc]", "Intranet Client")
                    html = Replace(html, "[ServerName]", Request.Url.Host)
                ElseIf vpath = "\" + spath + "\frmcli.htm" Then
                    ' This page gets the same corporate switch but only the registration and
                    ' license placeholders.
                    If Session("CorpLic") = 1 Then
                        html = Replace(html, "showcorplic=0", "showcorplic=1")
                    End If

                    html = Replace(html, "[RegNum]", Session("RegNum"))
                    html = Replace(html, "[LicNum]", "1 CLIENT (IN)")

                End If

                ' Only .htm, .html, .js and .css text gets an explicit Content-Type here. Any
                ' other text extension is written without one.
                If Right(vpath, 4) = ".htm" Or Right(vpath, 5) = ".html" Then
                    Response.AppendHeader("Content-Type", "text/html")
                End If

                If Right(vpath, 3) = ".js" Then
                    Response.AppendHeader("Content-Type", "application/x-javascript")
                End If

                If Right(vpath, 4) = ".css" Then
                    Response.AppendHeader("Content-Type", "text/css")
                End If

                Response.Write(html)
            Else
                ' The image types are chosen the same way, by the end of vpath. Extensions not
                ' listed here are sent as bytes with no added Content-Type.
                If Right(vpath, 4) = ".jpg" Or Right(vpath, 5) = ".jpeg" Then
                    Response.AppendHeader("Content-Type", "image/jpeg")
                End If

                If Right(vpath, 4) = ".gif" Then Response.AppendHeader("Content-Type", "image/gif")
                If Right(vpath, 4) = ".png" Then Response.AppendHeader("Content-Type", "image/png")
                If Right(vpath, 4) = ".ico" Then Response.AppendHeader("Content-Type", "image/ico")
                If Right(vpath, 4) = ".cur" Then Response.AppendHeader("Content-Type", "application/octet-stream")


                ' The stored bytes are written unchanged as the response body.
                Response.BinaryWrite(bin)
            End If
        End If
    End Sub

End Class
