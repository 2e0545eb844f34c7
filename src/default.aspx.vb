Imports System
Imports Microsoft.VisualBasic
Imports System.Diagnostics
Imports System.Web
Imports System.Web.HttpServerUtility

Public Class _default
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

    '**********************************************************
    'Purpose:   Web Form Item - Page Load Event (Start Page)
    '
    'Inputs:    Nothing.
    '
    'Results:   returns NOTHING. Runs WebApp.
    '**********************************************************
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Page_Load is one pass through a chain of gates in fixed order: session setup, browser
        ' check, client address check, the StartUp session state, the single-user lock, database
        ' and type check, time limit, key, subscription and client registration. Each failing gate
        ' writes a complete error page and leaves with Exit Sub, or sets startstatus for the
        ' message block near the end. Only startstatus 0 reaches the page that opens the main
        ' window.
        Dim clientdbase As String
        Dim cashdbase As String
        Dim bodystart As String = ""
        Dim bodyread As String = ""
        Dim FrontBack As String = ""
        Dim VersionInfo As FileVersionInfo
        Dim Versions As Array
        Dim OldDate As Date
        Dim NewDate As Date
        Dim ClientIP As String
        Dim ClientName As String = ""
        Dim regstatus As Integer
        Dim startstatus As Integer
        Dim TmpServer As String
        Dim LangID As Integer
        Dim BlockAccess As Boolean
        Dim CorpLic As Integer = 0
        Dim EndDate As Date
        Dim StartDate As Date
        Dim CIPEx As String = ""
        Dim casherror As String = ""
        Dim UserBrowser As String
        Dim UserBrowserV As String
        Dim UserBrowserMV As String
        Dim UserBrowserMVNum As Integer
        Dim UserBrowserOK As Boolean
        Dim LimEd As Integer
        Dim TypeID As String
        Dim iphe2 As System.Net.IPHostEntry
        Dim hostip As String

        'Handle Browser Stuff
        '**********************************************************
        If Session("CashVer") = "" Then
            ' The version string is worked out once per session and reused in every page title
            ' built below.
            VersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
            ' Split with a limit of 4 needs at least four dot-separated parts, because index 3 is
            ' read on the next line.
            Versions = Split(VersionInfo.ProductVersion.ToString, ".", 4)
            Session("CashVer") = Versions(0) & "." & Versions(1) & "." & Versions(3)
        End If

        ' CashName is the cache key for the language, locale and address settings. It is only
        ' filled when LangID is 2 or 3, so any other LangID sends every request back through the
        ' registry reads.
        If Session("CashName") = "" Then
            ' LangID picks the text of every page written below. A value of 2 selects the Croatian
            ' texts, and any other value selects the Slovenian ones.
            LangID = CInt(clsCashSys.GetPRIBEZORegistry("CASH", "", "LangID", ""))
            clientdbase = clsCashSys.GetPRIBEZORegistry("CASH", "Paths", "Locale", "")
            ' CIPEx is only read from the application state when cashdb.cdb exists in the
            ' ProgramData folder. All spaces are removed so that the prefix comparison against the
            ' client address further down matches exactly.
            If Dir(clsCashSys.GetPRIBEZORegistry("CASH", "Paths", "ProgramData", "") & "\cashdb.cdb") <> "" Then CIPEx = clsCashDB.GetAppState("CIPEx").Replace(" ", "")
            ' LangID values other than 2 and 3 leave CashName empty, which then shows as an empty
            ' title line on the splash.
            If LangID = 2 Then
                Session("CashName") = "Priručnik o novčanicama"
            ElseIf LangID = 3 Then
                Session("CashName") = "Priročnik o bankovcih"
            End If

            ' These three session values feed the Else branch below on later requests, so changing
            ' a registry setting only takes effect in a new session.
            Session("LangID") = LangID
            Session("Locale") = clientdbase
            Session("CIPEx") = CIPEx
        Else
            ' This branch runs on every request after the first one in a session and uses the
            ' cached values.
            LangID = CInt(Session("LangID"))
            clientdbase = CType(Session("Locale"), String)
            CIPEx = CType(Session("CIPEx"), String)
        End If

        bodystart = "<!DOCTYPE html><html><head><meta http-equiv=" & Chr(34) & "X-UA-Compatible" & Chr(34) & " content=" & Chr(34) & "IE=edge" & Chr(34) & "><meta content=" & Chr(34) & "text/html; charset=utf-8" & Chr(34) & " http-equiv=" & Chr(34) & "Content-Type" & Chr(34) & "><link rel=" & Chr(34) & "SHORTCUT ICON" & Chr(34) & " href=" & Chr(34) & "img/cash16.ico" & Chr(34) & "><title>CASH - Start IN v" & Session("CashVer")
        If LangID = 2 Then
            FrontBack = "</title><link rel=" & Chr(34) & "stylesheet" & Chr(34) & " type=" & Chr(34) & "text/css" & Chr(34) & " href=" & Chr(34) & "img/splash_in.css" & Chr(34) & "></head><body onselectstart=" & Chr(34) & "return (false);" & Chr(34) & " oncontextmenu=" & Chr(34) & "return (false);" & Chr(34) & " ondragstart=" & Chr(34) & "return (false);" & Chr(34) & "><table cellpadding=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & "><tr><td>" &
                "<table cellspacing=" & Chr(34) & "0" & Chr(34) & " cellpadding=" & Chr(34) & "0" & Chr(34) & " id=" & Chr(34) & "spl" & Chr(34) & "><tr><td><div id=" & Chr(34) & "spl1" & Chr(34) & ">IN</div><div id=" & Chr(34) & "spl2" & Chr(34) & ">verzija " & Session("CashVer") & "</div><div id=" & Chr(34) & "spl3" & Chr(34) & ">" & Session("CashName") & "</div><div id=" & Chr(34) & "spl4" & Chr(34) & ">© 1993-" & Year(Now) & ".</div></td></tr></table>"
        Else
            FrontBack = "</title><link rel=" & Chr(34) & "stylesheet" & Chr(34) & " type=" & Chr(34) & "text/css" & Chr(34) & " href=" & Chr(34) & "img/splash_in.css" & Chr(34) & "></head><body onselectstart=" & Chr(34) & "return (false);" & Chr(34) & " oncontextmenu=" & Chr(34) & "return (false);" & Chr(34) & " ondragstart=" & Chr(34) & "return (false);" & Chr(34) & "><table cellpadding=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) & "><tr><td>" &
                "<table cellspacing=" & Chr(34) & "0" & Chr(34) & " cellpadding=" & Chr(34) & "0" & Chr(34) & " id=" & Chr(34) & "spl" & Chr(34) & "><tr><td><div id=" & Chr(34) & "spl1" & Chr(34) & ">IN</div><div id=" & Chr(34) & "spl2" & Chr(34) & ">verzija " & Session("CashVer") & "</div><div id=" & Chr(34) & "spl3" & Chr(34) & ">" & Session("CashName") & "</div><div id=" & Chr(34) & "spl4" & Chr(34) & ">© 1993-" & Year(Now) & "</div></td></tr></table>"
        End If

        ' bodyread closes the two tables that FrontBack opened. Any message placed between them
        ' lands inside the outer table cell.
        bodyread = "</td></tr></table></body></html>"

        ' The agent string is matched by plain substring tests, so the order of the branches below
        ' decides which browser an agent is treated as.
        UserBrowser = Request.ServerVariables("HTTP_USER_AGENT")
        UserBrowserV = ""
        UserBrowserMV = ""
        UserBrowserOK = True

        ' Example: "...; MSIE 8.0; Windows NT 6.1)" becomes "MSIE 8.0; ...", then "MSIE 8.0", then
        ' "8.0", then 8. That passes, because the minimum here is 7.
        If InStr(UserBrowser, "MSIE") <> 0 Then
            ' Each branch follows the same pattern: cut from the browser token to its delimiter,
            ' take the text after the separator, then take the digits before the first period as
            ' the major version.
            UserBrowserV = Mid(UserBrowser, InStr(UserBrowser, "MSIE"))
            UserBrowserV = Left(UserBrowserV, InStr(UserBrowserV, ";") - 1)
            UserBrowserMV = Mid(UserBrowserV, InStr(UserBrowserV, " ") + 1)
            ' Val turns text that is not numeric into 0, so a version that cannot be parsed falls
            ' below every minimum and the browser is refused.
            UserBrowserMVNum = CInt(Val(Left(UserBrowserMV, InStr(UserBrowserMV, ".") - 1)))
            UserBrowserV = "Internet Explorer"
            If UserBrowserMVNum < 7 Then UserBrowserOK = False
        ElseIf InStr(UserBrowser, "rv:") <> 0 Then
            UserBrowserV = Mid(UserBrowser, InStr(UserBrowser, "rv:"))
            UserBrowserV = Left(UserBrowserV, InStr(UserBrowserV, ")") - 1)
            UserBrowserMV = Mid(UserBrowserV, InStr(UserBrowserV, ":") + 1)
            UserBrowserMVNum = CInt(Val(Left(UserBrowserMV, InStr(UserBrowserMV, ".") - 1)))
            UserBrowserV = "Internet Explorer"
            If UserBrowserMVNum < 7 Then UserBrowserOK = False
        ElseIf InStr(UserBrowser, "Firefox") <> 0 Then
            ' The Firefox token is not cut at a space, because it normally ends the agent string.
            ' "Firefox/20.0" gives "20.0" and then 20.
            UserBrowserV = Mid(UserBrowser, InStr(UserBrowser, "Firefox"))
            UserBrowserMV = Mid(UserBrowserV, InStr(UserBrowserV, "/") + 1)
            UserBrowserMVNum = CInt(Val(Left(UserBrowserMV, InStr(UserBrowserMV, ".") - 1)))
            UserBrowserV = "Firefox"
            If UserBrowserMVNum < 18 Then UserBrowserOK = False
        ElseIf InStr(UserBrowser, "Chrome") <> 0 Then
            ' Agents that contain "Chrome" usually also contain "Safari", so this test must stay
            ' before the Safari one. "Chrome/30.0.1599.101 Safari/537.36" is cut to
            ' "Chrome/30.0.1599.101", which gives 30.
            UserBrowserV = Mid(UserBrowser, InStr(UserBrowser, "Chrome"))
            UserBrowserV = Left(UserBrowserV, InStr(UserBrowserV, " ") - 1)
            UserBrowserMV = Mid(UserBrowserV, InStr(UserBrowserV, "/") + 1)
            UserBrowserMVNum = CInt(Val(Left(UserBrowserMV, InStr(UserBrowserMV, ".") - 1)))
            UserBrowserV = "Chrome"
            If UserBrowserMVNum < 24 Then UserBrowserOK = False
        ElseIf InStr(UserBrowser, "Safari") <> 0 Then
            ' For Safari the version is read from the "Version/" token, not from the Safari token.
            ' "Version/6.0 Safari/536.26" gives "Version/6.0", then 6.
            UserBrowserV = Mid(UserBrowser, InStr(UserBrowser, "Version"))
            UserBrowserV = Left(UserBrowserV, InStr(UserBrowserV, " ") - 1)
            UserBrowserMV = Mid(UserBrowserV, InStr(UserBrowserV, "/") + 1)
            UserBrowserMVNum = CInt(Val(Left(UserBrowserMV, InStr(UserBrowserMV, ".") - 1)))
            UserBrowserV = "Safari"
            If UserBrowserMVNum < 5 Then UserBrowserOK = False
        ElseIf InStr(UserBrowser, "Opera") <> 0 Then
            UserBrowserV = Mid(UserBrowser, InStr(UserBrowser, "Opera"))
            UserBrowserV = Left(UserBrowserV, InStr(UserBrowserV, " ") - 1)
            UserBrowserMV = Mid(UserBrowserV, InStr(UserBrowserV, "/") + 1)
            UserBrowserMVNum = CInt(Val(Left(UserBrowserMV, InStr(UserBrowserMV, ".") - 1)))
            UserBrowserV = "Opera"
            ' Opera is refused whatever its version. The version is parsed only so it can be shown
            ' in the message.
            UserBrowserOK = False
        Else
            ' An agent that matches no branch is refused. A single space is shown as both the name
            ' and the version.
            UserBrowserMV = " "
            UserBrowserV = " "
            UserBrowserOK = False
        End If

        ' Before these values go into the page, the browser name and version are HTML-encoded,
        ' because both come from the request header.
        If UserBrowserOK = False Then
            If LangID = 2 Then
                casherror = "<h1>INTERNET PREGLEDNIK NIJE PODRŽAN!</h1><h3>Upotreba Priručnika nije moguća u ovom Internet pregledniku:<br>" & _
                HttpUtility.HtmlEncode(UserBrowserV) & " (verzije " & HttpUtility.HtmlEncode(UserBrowserMV) & ")</h3><p>Priručnik može raditi unutar sljedećih Internet preglednika:<br>Internet Explorer 7, Firefox 18, Chrome 24, Safari 5<br>(te u novijim verzijama navedenih preglednika).</p>"
            Else
                casherror = "<h1>SPLETNI BRSKALNIK NI PODPRT!</h1><h3>Uporaba Priročnika ni možna v tem spletnem brskalniku:<br>" & _
                HttpUtility.HtmlEncode(UserBrowserV) & " (verzije " & HttpUtility.HtmlEncode(UserBrowserMV) & ")</h3><p>Priročnik lahko deluje znotraj naslednjih spletnih brskalnikov:<br>Internet Explorer 7, Firefox 18, Chrome 24, Safari 5<br>(ter v novejših verzijah spletnih brskalnikov).</p>"
            End If

            ' The refusal page is complete HTML, and Exit Sub skips every check that follows.
            Response.Write(bodystart & FrontBack & casherror & bodyread)
            Exit Sub
        End If

        ClientIP = Request.ServerVariables("REMOTE_ADDR")
        ClientIP = UCase(ClientIP)
        BlockAccess = False
        If Len(CIPEx) > 0 Then
            Dim clipex() As String = Split(CIPEx, ";")
            Dim idx As Integer

            For idx = 0 To UBound(clipex)
                ' Empty entries, such as the one left by a trailing semicolon, are skipped by the
                ' length test. Otherwise a zero-length prefix would match every address.
                If Len(clipex(idx)) > 0 And Left(ClientIP, Len(clipex(idx))) = clipex(idx) Then
                    BlockAccess = True
                End If
            Next
        End If

        ' Admitted addresses are the CIPEx matches, loopback, the private IPv4 ranges 10.x,
        ' 192.168.x and 172.16 to 172.31, IPv4 link-local 169.254.x, and IPv6 addresses starting
        ' FE8 to FEF. All other addresses get the "outside local network" page.
        If BlockAccess = True Or ClientIP = "127.0.0.1" Or Left(ClientIP, 3) = "::1" Or Left(ClientIP, 3) = "FE8" Or Left(ClientIP, 3) = "FE9" Or Left(ClientIP, 3) = "FEA" Or Left(ClientIP, 3) = "FEB" Or Left(ClientIP, 3) = "FEC" Or Left(ClientIP, 3) = "FED" Or Left(ClientIP, 3) = "FEE" Or Left(ClientIP, 3) = "FEF" Or Left(ClientIP, 3) = "10." Or Left(ClientIP, 8) = "192.168." Or Left(ClientIP, 7) = "172.16." Or Left(ClientIP, 7) = "172.17." Or Left(ClientIP, 7) = "172.18." Or Left(ClientIP, 7) = "172.19." Or Left(ClientIP, 7) = "172.20." Or Left(ClientIP, 7) = "172.21." Or Left(ClientIP, 7) = "172.22." Or Left(ClientIP, 7) = "172.23." Or Left(ClientIP, 7) = "172.24." Or Left(ClientIP, 7) = "172.25." Or Left(ClientIP, 7) = "172.26." Or Left(ClientIP, 7) = "172.27." Or Left(ClientIP, 7) = "172.28." Or Left(ClientIP, 7) = "172.29." Or Left(ClientIP, 7) = "172.30." Or Left(ClientIP, 7) = "172.31." Or Left(ClientIP, 8) = "169.254." Then
            ' The reverse lookup may fail for local machines. Errors are suppressed around it and
            ' checked through Err.Number.
            On Error Resume Next 'Probaj kat i grana 'Let me "try" that
            Err.Clear()

            ' A reverse DNS lookup turns the client address into the name that registration and
            ' licensing use as the client identity.
            iphe2 = System.Net.Dns.GetHostEntry(ClientIP)
            ' When the lookup fails, the raw address itself becomes the client name.
            If Err.Number > 0 Then
                On Error GoTo 0 'Kraj proba kat 'End of "try" block
                'Catch grana (Ovo su lokalni racunari) 'Exception (these are local computers)
                hostip = ClientIP
            Else
                On Error GoTo 0 'Kraj proba kat 'End of "try" block
                ' A dotted, fully qualified name is stored in lowercase and a bare machine name in
                ' uppercase. "PC12.corp.local" becomes "pc12.corp.local", while "pc12" becomes
                ' "PC12", so the same machine always maps to one stored form.
                If InStr(iphe2.HostName, ".") <> 0 Then
                    hostip = LCase(iphe2.HostName)
                Else
                    hostip = UCase(iphe2.HostName)
                End If
            End If
        Else
            ' This branch is reached only by addresses outside every allowed range and outside
            ' CIPEx.
            If LangID = 2 Then
                casherror = "<h1>PRISTUP IZVAN LOKALNE MREŽE!</h1><h3>Upotreba Priručnika nije moguća jer nije dozvoljen rad<br>izvan lokalne mreže</h3><p>Priručnik je namijenjen radu samo unutar Intranet mreže (privatnih IP adresa), " & _
                "te ne može raditi na računalima s javnim IP adresama.</p>"
            Else
                casherror = "<h1>DOSTOP ZUNAJ LOKALNEGA OMREŽJA!</h1><h3>Uporaba Priročnika ni možna, ker ni dovoljeno delo<br>izven lokalnega omrežja</h3><p>Priročnik je namenjen za delo samo znotraj Intranet omrežja (privatnih IP naslovov), " & _
                "ter ne more delati na računalnikih z javnimi IP naslovi.</p>"
            End If

            Response.Write(bodystart & FrontBack & casherror & bodyread)
            Exit Sub
        End If

        ' hostip is always set at this point, because every path that does not set it has already
        ' left through Exit Sub.
        Session("ClientIP") = ClientIP
        Session("ClientName") = hostip
        ' This text goes into the still-open title, giving for example "CASH - Start IN v5.2.147 /
        ' PC12".
        bodystart = bodystart & " / " & hostip

        'StartUp & Error Handling
        '**********************************************************
        If Session("StartUp") = 1 Or Session("StartUp") = 2 Then
            If LangID = 2 Then
                casherror = "<p><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "window.location.href='default.aspx'" & Chr(34) & " value=" & Chr(34) & "Otvori Priručnik" & Chr(34) & " name=" & Chr(34) & "btn_opencash" & Chr(34) & "></p>"
                ' In the Croatian text the non-blocker case gets blank filler lines, so the button
                ' page keeps its height.
                If Session("StartUp") = 2 Then
                    casherror = casherror & "<p><b>GREŠKA!</b> Priručnik se nije otvorio jer je u Internet pregledniku uključen Pop-up blocker. Za nastavak, isključite Pop-up blocker i pritisnite tipku Otvori Priručnik, ili se obratite Administratoru Priručnika.</p>"
                Else
                    casherror = casherror & "<p><b>&nbsp;</b><br>&nbsp;<br>&nbsp;</p>"
                End If
            Else
                casherror = "<p><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "window.location.href='default.aspx'" & Chr(34) & " value=" & Chr(34) & "Odpri Priročnik" & Chr(34) & " name=" & Chr(34) & "btn_opencash" & Chr(34) & "></p>"
                If Session("StartUp") = 2 Then
                    casherror = casherror & "<p><b>NAPAKA!</b> Priročnik se ni odprl, ker je v spletnem brskalniku vklopljen Pop-up blocker. Za nadaljevanje, izklopite Pop-up blocker in pritisnite tipko Odpri Priročnik, ali se obrnite na Administratorja Priročnika.</p>"
                End If
            End If

            ' Resetting StartUp to 0 makes the button's reload run the full chain of checks again
            ' and open the window anew.
            Session("StartUp") = 0
            Response.Write(bodystart & FrontBack & casherror & bodyread)
            Exit Sub
        End If

        ' The lock check receives the client address and session ID. A True result is turned into
        ' StartUp 3 so that the next block handles it.
        If clsCashSys.isCashTSLocked(CStr(ClientIP), CStr(Session("SID"))) = True Then
            Session("StartUp") = 3
        End If

        ' A StartUp value of 3 shows that another user already has the manual in use on this
        ' computer.
        If Session("StartUp") = 3 Then
            If LangID = 2 Then
                casherror = "<h1>NEDOSTAJE LICENCA ZA VIŠEKORISNIČKI RAD!</h1><h3>Upotreba Priručnika trenutno nije moguća jer ga na ovom<br>računalu upravo koristi drugi korisnik</h3><p>Istovremena upotreba više instanci Priručnika na ovom računalu " & _
                "nije dozvoljena. Za tu mogućnost potrebno je posjedovati Korporativnu licencu.</p>"
            Else
                casherror = "<h1>MANJKA LICENCA ZA VEČUPORABNIŠKO DELO!</h1><h3>Uporaba Priročnika trenutno ni možna, ker ga na tem računalniku<br>ravnokar uporablja drugi uporabnik</h3><p>Istočasna uporaba več instanc Priročnika na tem računalniku " & _
                "ni dovoljena. Za to možnost je potrebno imeti Korporativno licenco.</p>"
            End If

            ' StartUp is cleared so that a later load runs the lock check again instead of
            ' repeating this message.
            Session("StartUp") = 0
            Response.Write(bodystart & FrontBack & casherror & bodyread)
            Exit Sub
        End If

        'Double Check
        '**********************************************************
        Session("Pass") = 0
        startstatus = 1

        'Search for Server ID
        '**********************************************************
        TmpServer = ""

        ' cashdbase is reread from the registry here even though the session cache exists, so this
        ' check always uses the current path.
        cashdbase = clsCashSys.GetPRIBEZORegistry("CASH", "Paths", "ProgramData", "")
        TypeID = clsCashSys.GetPRIBEZORegistry("CASH", "", "TypeID", "")

        ' A missing database file, or a TypeID other than "2", makes the manual unavailable.
        If Dir(cashdbase & "\cashdb.cdb") = "" Or TypeID <> "2" Then
            ' When this folder test gives a result and the request is local, the local
            ' administrator gets a message about the server's 64-bit mode. Every other case gets
            ' the generic "temporarily disabled" message.
            If Dir("C:\Program Files (x86)\Common Files") <> "" Then
                ' The detailed message is shown only for the loopback addresses, which means a
                ' browser running on the server itself.
                If ClientIP = "127.0.0.1" Or Left(ClientIP, 3) = "::1" Then
                    If LangID = 2 Then
                        casherror = "<h1>GREŠKA - 64-bitni IIS6!</h1><h3>Priručnik ne može raditi na 64-bitnom IIS6 sustavu koji nije prebačen u 32-bitni mod</h3><p><i>Poruka Administratoru:</i> Za rad Priručnika na ovom serveru, potrebno je IIS6 prebaciti u 32-bitni mod " & _
                        "(<a href=" & Chr(34) & "http://support.microsoft.com/kb/894435" & Chr(34) & ">http://support.microsoft.com/kb/894435</a>) ili nadograditi operativni sustav na noviji.</p>"
                    Else
                        casherror = "<h1>NAPAKA - 64-bitni IIS6!</h1><h3>Priročnik ne more delati na 64-bitnem IIS6 sistemu, ki ni preklopljen v 32-bitni mod</h3><p><i>Sporočilo Adminu:</i> Za delovanje Priročnika na tem strežniku je potrebno IIS6 preklopiti v 32-bitni mod " & _
                        "(<a href=" & Chr(34) & "http://support.microsoft.com/kb/894435" & Chr(34) & ">http://support.microsoft.com/kb/894435</a>) ali nadgraditi operativni sistem na novejšega.</p>"
                    End If
                Else
                    If LangID = 2 Then
                        casherror = "<h1>PRIRUČNIK NIJE DOSTUPAN!</h1><h3>Upotreba Priručnika trenutno nije moguća</h3><p>Administrator je privremeno onemogućio pristup Priručniku " & _
                        "na CASH Server računalu. Obratite se Administratoru Priručnika.</p>"
                    Else
                        casherror = "<h1>PRIROČNIK NI DOSEGLJIV!</h1><h3>Uporaba Priročnika trenutno ni možna</h3><p>Administrator je začasno onemogočil dostop do Priročnika " & _
                        "na CASH Server računalniku. Obrnite se na Administratorja Priročnika.</p>"
                    End If
                End If
            Else
                If LangID = 2 Then
                    casherror = "<h1>PRIRUČNIK NIJE DOSTUPAN!</h1><h3>Upotreba Priručnika trenutno nije moguća</h3><p>Administrator je privremeno onemogućio pristup Priručniku " & _
                    "na CASH Server računalu. Obratite se Administratoru Priručnika.</p>"
                Else
                    casherror = "<h1>PRIROČNIK NI DOSEGLJIV!</h1><h3>Uporaba Priročnika trenutno ni možna</h3><p>Administrator je začasno onemogočil dostop do Priročnika " & _
                    "na CASH Server računalniku. Obrnite se na Administratorja Priročnika.</p>"
                End If
            End If

            Response.Write(bodystart & FrontBack & casherror & bodyread)
            Exit Sub
        End If

        'Check for Limited and Corporate Edition
        '**********************************************************
        Session("LimEd") = 0
        ' The licence session values are reset on every full check, so an old limit does not carry
        ' over when CashLimit returns False.
        Session("CorpLic") = 0
        Session("StartDate") = ""
        Session("EndDate") = ""

        ' The LimEd, StartDate, EndDate and CorpLic values are read after this call, and only when
        ' it returns True.
        If clsCashDB.CashLimit(LimEd, StartDate, EndDate, CorpLic) = True Then
            If LimEd = 1 Then
                Session("LimEd") = LimEd
                Session("StartDate") = StartDate.ToShortDateString
                Session("EndDate") = EndDate.ToShortDateString

                ' The expired state sticks. Once State#9 is stored, any non-empty value keeps
                ' startstatus at 2, even if the dates or the clock move back into the allowed
                ' period.
                If StartDate > Now Or EndDate < Now Or Len(clsCashDB.GetAppState("State#9")) > 0 Then
                    ' Each time this branch is entered, the marker is written again.
                    clsCashDB.SaveAppState("State#9", "LimitActive")
                    startstatus = 2
                End If
            End If

            ' CorpLic is stored whether or not the limited edition is active.
            Session("CorpLic") = CorpLic
        End If

        ' A time-limit stop (status 2) is never overridden by the key check.
        If startstatus <> 2 Then
            ' A failing key check leaves status 1, and a passing one moves to 0, which allows the
            ' later checks to run.
            If clsCashDB.CashKeyOk() = False Then
                startstatus = 1
            Else
                startstatus = 0
            End If
        End If

        'Check for Subscription
        '**********************************************************
        If startstatus = 0 Then
            ' The OldDate and NewDate values read after this call are used for both the grace test
            ' and the expiry message.
            If clsCashDB.CashSubscription(OldDate, NewDate) = True Then
                ' There is a grace period of one day plus one month after NewDate. For example, if
                ' NewDate is the 10th of a month, the cutoff is the 11th of the next month, and
                ' any time after the start of that day gives status 7.
                If DateAdd(DateInterval.Month, 1, DateAdd(DateInterval.Day, 1, NewDate)) < Now Then
                    startstatus = 7
                End If
            Else
                ' When no subscription data is available, status 8 is set, showing that the
                ' licence status is unknown.
                startstatus = 8
            End If
        End If

        'Local Server Name
        '**********************************************************
        If startstatus = 0 Then
            ' The key passed is the host name joined to ClientNum with a hyphen. A result of 1
            ' becomes regstatus 2, which shows the message about missing write rights to the
            ' database.
            If clsCashDB.CheckClientAccess(CStr(hostip & "-" & Session("ClientNum")), 2) = 1 Then
                regstatus = 2
            Else
                ' regstatus 1 means the client is not yet registered. In that case the block below
                ' registers it and checks it again.
                regstatus = clsCashDB.CheckInetRegistration(Session("RegNum"), hostip, Session("ClientNum"), Session("strRegDate"))

                ' Automatic registration needs the server serial number for this host. Without it
                ' the status becomes 3.
                If regstatus = 1 Then
                    ' TmpServer is built from the host name. An empty result means no serial
                    ' number was found.
                    TmpServer = clsCashDB.GetServerSerialNum(hostip, "inetcash")

                    ' regstatus stays 1 here, so the mapping below also ends at status 3.
                    If TmpServer = "" Then
                        startstatus = 3
                    Else
                        ' A new RegNum is created from the server serial and saved as an online
                        ' "Intranet Client" entry for this host.
                        Session("RegNum") = clsCashSys.CreateRegNum(TmpServer)
                        clsCashDB.SaveClientReg(hostip, Session("RegNum"), "Intranet Client", "", "IN", "Online", False)
                        ' The second check gives the final regstatus, so a client that has just
                        ' been registered and is not yet activated can end up at 664, which is
                        ' status 6.
                        regstatus = clsCashDB.CheckInetRegistration(Session("RegNum"), hostip, Session("ClientNum"), Session("strRegDate"))
                    End If
                End If
            End If

            ' The mapping is 0 to 0, 1 to 3, 2 to 4, 663 to 5 and 664 to 6. Any other regstatus
            ' value leaves startstatus at 0 and the window opens.
            If regstatus = 0 Then
                startstatus = 0
            ElseIf regstatus = 1 Then
                startstatus = 3
            ElseIf regstatus = 2 Then
                startstatus = 4
            ElseIf regstatus = "663" Then
                startstatus = 5
            ElseIf regstatus = "664" Then
                startstatus = 6
            End If
        End If

        ' Statuses 1, 3 and 4 carry details meant for the administrator.
        If startstatus = 1 Or startstatus = 3 Or startstatus = 4 Then
            ' Only loopback requests from the server itself see the detailed message. Remote
            ' clients see the generic "unavailable" text.
            If ClientIP = "127.0.0.1" Or Left(ClientIP, 3) = "::1" Then
                If startstatus = 1 Then
                    If LangID = 2 Then
                        casherror = "<h2>PRIRUČNIK NIJE REGISTRIRAN!</h1><h3>Upotreba Priručnika nije moguća bez registracije</h3><p><i>Poruka Administratoru:</i> Na CASH Server računalu pokrenite<br>" & _
                        "<b>CASH - Priručnik o novčanicama SR</b> i izvršite registraciju i aktivaciju Priručnika u tvrtki PRIBEZO.</p>"
                    Else
                        casherror = "<h2>PRIROČNIK NI REGISTRIRAN!</h1><h3>Uporaba Priročnika ni možna brez registracije</h3><p><i>Sporočilo Administratorju:</i> Na CASH Server računalniku poženite<br>" & _
                        "<b>CASH - Priročnik o bankovcih SR</b> in izvršite registracijo in aktivacijo Priročnika v podjetju PRIBEZO.</p>"
                    End If
                ElseIf startstatus = 3 Then
                    If LangID = 2 Then
                        casherror = "<h1>GREŠKA PRI PROVJERI REGISTRACIJE!</h1><h3>Priručnik nije dostupan zbog greške</h3><p><i>Poruka Administratoru:</i> Dogodila se neočekivana greška " & _
                        "pri provjeri registracije Priručnika. Molimo kontaktirajte tehničku podršku<br>u tvrtki PRIBEZO.</p>"
                    Else
                        casherror = "<h1>NAPAKA PRI PREVERJANJU REGISTRACIJE!</h1><h3>Priročnik ni dostopen zaradi napake</h3><p><i>Sporočilo Administratorju:</i> Zgodila se je nepričakovana napaka " & _
                        "pri preverjanju registracije Priročnika. Prosimo kontaktirajte tehnično podporo<br>v podjetju PRIBEZO.</p>"
                    End If
                ElseIf startstatus = 4 Then
                    If LangID = 2 Then
                        casherror = "<h1>GREŠKA PRI PROVJERI REGISTRACIJE!</h1><h3>Priručnik nije dostupan zbog greške</h3><p><i>Poruka Administratoru:</i> CASH Intranet aplikacija na CASH Server " & _
                        "računalu nema potrebna prava pisanja u CASH bazu. Molimo kontaktirajte tehničku podršku u tvrtki PRIBEZO.</p>"
                    Else
                        casherror = "<h1>NAPAKA PRI PREVERJANJU REGISTRACIJE!</h1><h3>Priročnik ni dosegljiv zaradi napake</h3><p><i>Sporočilo Administratorju:</i> CASH Intranet aplikacija na CASH Server " & _
                        "računalniku nima potrebnih pravic za pisanje v CASH bazo. Prosimo kontaktirajte tehnično podporo v podjetju PRIBEZO.</p>"
                    End If
                End If
            Else

                If LangID = 2 Then
                    casherror = "<h1>PRIRUČNIK NIJE DOSTUPAN!</h1><h3>Upotreba Priručnika trenutno nije moguća</h3><p>Administrator je privremeno onemogućio pristup Priručniku " & _
                    "na CASH Server računalu. Obratite se Administratoru Priručnika.</p>"
                Else
                    casherror = "<h1>PRIROČNIK NI DOSEGLJIV!</h1><h3>Uporaba Priročnika trenutno ni možna</h3><p>Administrator je začasno onemogočil dostop do Priročnika " & _
                    "na CASH Server računalniku. Obrnite se na Administratorja Priročnika.</p>"
                End If
            End If
        ElseIf startstatus = 2 Then
            ' Status 2 shows the allowed period using the short dates from CashLimit.
            If LangID = 2 Then
                casherror = "<h1>RAZDOBLJE RADA PRIRUČNIKA JE ZAVRŠILO!</h1><h3>Upotreba Priručnika više nije moguća</h3><p>Upotreba Priručnika vremenski je ograničena.<br>" & _
                "Razdoblje rada je od <b>" & StartDate.ToShortDateString & "</b> do <b>" & EndDate.ToShortDateString & "</b>.</p>"
            Else
                casherror = "<h1>OBDOBJE DELOVANJA PRIROČNIKA SE JE KONČALO!</h1><h3>Uporaba Priročnika ni več možna</h3><p>Uporaba Priročnika je časovno omejena.<br>" & _
                "Obdobje delovanja je od <b>" & StartDate.ToShortDateString & "</b> do <b>" & EndDate.ToShortDateString & "</b>.</p>"
            End If

            ' When the short date format itself ends in a period, the sentence end "</b>." would
            ' show two periods. The Replace removes the second one.
            casherror = Replace(casherror, ".</b>.", ".</b>")
        ElseIf startstatus = 5 Then
            ' Status 5 shows that the client licence for this workstation was removed. The host
            ' name and RegNum are shown so the administrator can find the entry.
            If LangID = 2 Then
                casherror = "<h1>NEDOSTAJE LICENCA MREŽNE STANICE!</h1><h3>Upotreba Priručnika na ovoj mrežnoj stanici više nije moguća</h3><p>Administrator je ovoj mrežnoj stanici na CASH Server računalu obrisao<br>" & _
                "Client licencu. Za nastavak rada na ovoj mrežnoj stanici obratite se Administratoru Priručnika.<br><br>Ime mrežne stanice: <b>" & hostip & "</b><br>Registracijsi broj: <b>" & Session("RegNum") & "</b></p>"
            Else
                casherror = "<h1>MANJKA LICENCA OMREŽNE POSTAJE!</h1><h3>Uporaba Priročnika na tej omrežni postaji ni več možna</h3><p>Administrator je tej omrežni postaji na CASH Server računalniku pobrisal<br>" & _
                "Client licenco. Za nadaljevanje dela na tej omrežni postaji se obrnite na Administratorja Priročnika.<br><br>Ime omrežne postaje: <b>" & hostip & "</b><br>Registracijska številka: <b>" & Session("RegNum") & "</b></p>"
            End If
        ElseIf startstatus = 6 Then
            ' Status 6 shows that the workstation is registered but not yet activated with a
            ' client licence.
            If LangID = 2 Then
                casherror = "<h2>MREŽNA STANICA NIJE AKTIVIRANA LICENCOM!</h2><h3>Upotreba Priručnika moguća je tek nakon aktivacije</h3><p>Ova mrežna stanica uspješno je registrirana na CASH Server računalu, ali " & _
                "Administrator Priručnika još nije izvršio njenu aktivaciju Client licencom. Za nastavak rada na ovoj mrežnoj stanici obratite se Administratoru Priručnika.<br><br>Ime mrežne stanice: <b>" & hostip & "</b><br>Registracijsi broj: <b>" & Session("RegNum") & "</b></p>"
            Else
                casherror = "<h2>OMREŽNA POSTAJA NI AKTIVIRANA Z LICENCO!</h2><h3>Uporaba Priročnika je možna šele po aktivaciji</h3><p>Ta omrežna postaja je uspešno registrirana na CASH Server računalniku, toda " & _
                "njena aktivacija z Client licenco še ni izvršena s strani Administratorja Priročnika. Za nadaljevanje dela na tej omrežni postaji se obrnite na Administratorja Priročnika.<br><br>Ime omrežne postaje: <b>" & hostip & "</b><br>Registracijska številka: <b>" & Session("RegNum") & "</b></p>"
            End If
        ElseIf startstatus = 7 Then
            ' Status 7 shows the licence period from OldDate to NewDate. The grace month is not
            ' mentioned in the text.
            If LangID = 2 Then
                casherror = "<h2>LICENCA PRIRUČNIKA JE ISTEKLA!</h2><h3>Upotreba Priručnika više nije moguća radi isteka produženog razdoblja trajanja Licence</h3><p>Upotreba Priručnika vremenski je ograničena na razdoblje trajanja Licence <br>" & _
                "od <b>" & OldDate.ToShortDateString & "</b> do <b>" & NewDate.ToShortDateString & "</b>. Za nastavak rada obratite se Administratoru Priručnika radi obnove Licence.</p>"
            Else
                casherror = "<h2>LICENCA PRIROČNIKA JE POTEKLA!</h2><h3>Uporaba Priročnika ni več možna zaradi poteka podaljšanega obdobja trajanja Licence</h3><p>Uporaba Priročnika je časovno omejena na obdobje trajanja Licence <br>" & _
                "od <b>" & OldDate.ToShortDateString & "</b> do <b>" & NewDate.ToShortDateString & "</b>. Za nadaljevanje dela se obrnite na Administratorja Priročnika zaradi obnove Licence.</p>"
            End If

            casherror = Replace(casherror, ".</b>.", ".</b>")
        ElseIf startstatus = 8 Then
            ' Status 8 has no dates to show, because CashSubscription returned False.
            If LangID = 2 Then
                casherror = "<h2>STATUS LICENCE PRIRUČNIKA JE NEPOZNAT!</h2><h3>Upotreba Priručnika više nije moguća</h3><p>Upotreba Priručnika vremenski je ograničena na razdoblje trajanja Licence. Za nastavak rada obratite se Administratoru Priručnika.</p>"
            Else
                casherror = "<h2>STATUS LICENCE PRIROČNIKA JE NEZNAN!</h2><h3>Uporaba Priročnika ni več možna</h3><p>Uporaba Priročnika je časovno omejena na obdobje trajanja Licence. Za nadaljevanje dela se obrnite na Administratorja Priročnika.</p>"
            End If
        End If

        'Start CASH IN window
        '**********************************************************
        If startstatus = 0 Then
            Session("Pass") = 1
            Session("StartUp") = 1
            ' The success page is a separate document with no splash layout. Its title takes the
            ' client name from the session, not from bodystart.
            casherror = "<!DOCTYPE html><html><head><meta http-equiv=" & Chr(34) & "X-UA-Compatible" & Chr(34) & " content=" & Chr(34) & "IE=edge" & Chr(34) & "><meta content=" & Chr(34) & "text/html; charset=utf-8" & Chr(34) & " http-equiv=" & Chr(34) & "Content-Type" & Chr(34) & "><link rel=" & Chr(34) & "SHORTCUT ICON" & Chr(34) & " href=" & Chr(34) & "img/cash16.ico" & Chr(34) & "><title>CASH - Start IN v" & Session("CashVer") & " / " & Session("ClientName") & "</title><link rel=" & Chr(34) & "stylesheet" & Chr(34) & " type=" & Chr(34) & "text/css" & Chr(34) & " href=" & Chr(34) & "img/splash_in.css" & Chr(34) & "><script type=" & Chr(34) & "text/javascript" & Chr(34) & ">"
            ' Setting location.href to an empty string reloads default.aspx. With StartUp now 1,
            ' that reload shows the button page.
            casherror = casherror & "function opencash(){window.location.href='';var isopen=0;var ct=0;var cl=0;var cw=1024;var ch=728;"
            ' The target window is 1024 by 728. Screens up to 768 high use the full available
            ' height. Larger screens centre the window and take 31 from its height, so on an
            ' available height of 1040 the top is 520-364=156 and the height is 697.
            casherror = casherror & "if((screen.height)<=768){ch=screen.availHeight;}else{ct=((screen.availHeight/2)-(ch/2));ch=ch-31}"
            casherror = casherror & "if((screen.width)<=1024){cw=screen.availWidth;}else{cl=((screen.availWidth/2)-(cw/2));cw=cw-12}"
            ' The window is opened under the fixed name "cash", so a second start reuses the same
            ' window instead of opening a new one.
            casherror = casherror & "cash=window.open('cashinet.aspx','cash','height='+ch+'px,width='+cw+'px,top='+ct+'px,left='+cl+'px,scrollbars=no,resizable=yes,status=no,toolbar=no,menubar=no,location=no');"
            ' The sizes are reset to 1024 by 728 before moveTo and resizeTo, because these set the
            ' outer window size, unlike the inner size asked for in window.open.
            casherror = casherror & "ch=728;ct=(screen.availHeight/2)-(ch/2);"
            casherror = casherror & "cw=1024;cl=(screen.availWidth/2)-(cw/2);"
            ' If a pop-up blocker stopped window.open, cash is null. Reading cash.closed then
            ' throws, and control jumps to the catch block.
            casherror = casherror & "try{if(cash.closed){}else{"
            casherror = casherror & "if((screen.height)<=768 && (screen.width)<=1024){cash.moveTo(0,0);cash.resizeTo(screen.availWidth,screen.availHeight);}else{"
            casherror = casherror & "if((screen.height)<=768){cash.moveTo(cl,0);cash.resizeTo(cw,screen.availHeight);}else{"
            casherror = casherror & "if((screen.width)<=1024){cash.moveTo(0,ct);cash.resizeTo(screen.availWidth,ch);}else{"
            casherror = casherror & "cash.moveTo(cl,ct);cash.resizeTo(cw,ch);}}}"
            ' The catch block makes a synchronous GET to cashinet.aspx with a ts value built
            ' around the session ID. A timestamp is added so the URL is always new, and then the
            ' page is reloaded.
            casherror = casherror & "cash.focus();}}catch(err){var call_Ses=new XMLHttpRequest(); var dt=new Date(); call_Ses.open('GET', 'cashinet.aspx?ts=3" & Session("SID") & "2?'+dt.getTime(), false); call_Ses.send(null); window.location.href='';}"
            casherror = casherror & "}</script></head>"
            ' opencash runs when the page loads. Selection and the context menu are disabled, as
            ' on the splash pages.
            casherror = casherror & "<body onload=" & Chr(34) & "opencash();" & Chr(34) & " onselectstart=" & Chr(34) & "return(false);" & Chr(34) & " oncontextmenu=" & Chr(34) & "return(false);" & Chr(34) & ">"
            casherror = casherror & "</body></html>"
            ' casherror holds a complete document on this path, so bodystart, FrontBack and
            ' bodyread are not added.
            Response.Write(casherror)
        Else
            ' Every non-zero startstatus ends here. Each has its message already built, placed
            ' inside the splash layout.
            Response.Write(bodystart & FrontBack & casherror & bodyread)
        End If

    End Sub
#End Region

End Class
