Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The site in Croatian (LangID 2, locale hr) with a few handbook pages, shared by the tests of
''' SiteTests, which run one after another.
''' </summary>
Public Class HrSite
    Inherits Site

    Public Sub New()
        MyBase.New(2, "hr")
        ' cashtype=0 and cashclient='' are the values the viewer test expects replaced, and the
        ' relative link is expected to be rewritten to cashinet.aspx?id=.
        Db.AddPage("\hr\frmain.htm", "<html><head><title></title><script>var cashtype=0; var cashclient='';</script></head><body><a href=""../hr/123/123a.htm"">a</a></body></html>")
        Db.AddPage("\hr\frmcpv001.htm", "<html><body id=""opisPage"">v</body></html>")
        ' Search results are filled into this template: RecordCount becomes the text and hit
        ' count, and each MultiRow row takes two results by catNum and description.
        Db.AddPage("\hr\frmcpt.htm", "<table>SpisakRjeci: RecordCount<tr id=""MultiRow""><td catNum=""KatBroj1"">OpisStranice1</td><td catNum=""KatBroj2"" >OpisStranice2</td></tr></table>")
        Db.AddPage("\hr\frmcrs.htm", "[RegNum] [LicNum] [RegDate] [ClientName] [CashType] showcorplic=0")
        Db.AddPage("\hr\info\iggrp.htm", "showlstchk=0 [LastCheckTime]")
        ' alpha is indexed in pages a and b, beta in a and d, and gamma in c, so alpha alone finds
        ' two pages and alpha AND beta finds only a.
        Db.AddPage("\hr\123\123a.htm", "A", "alpha beta", "Page A")
        Db.AddPage("\hr\123\123b.htm", "B", "alpha", "Page B")
        Db.AddPage("\hr\123\123c.htm", "C", "gamma", "Page C")
        Db.AddPage("\hr\123\123d.htm", "D", "beta", "Page D")
        Db.AddPage("\hr\cashhlp\cashhlp.htm", "<title>CASH - Upute o uporabi</title><iframe src=""../hr/cashhlp/con000.htm""></iframe>")
        ' The viewer tests show a binary page coming back as these six bytes after the headers.
        Db.AddPage("\hr\cashhlp\con005.htm", "<img src=""../../shared/h.gif"">")
        Db.Exec("INSERT INTO Files (FileName, FileTypeID, BinValue) VALUES ('\shared\123\x.gif', 3, ?)", New Byte() {71, 73, 70, 56, 57, 97})
        ' LastInfo is stored month first; the message box shows it day first, and the cookie
        ' comparison uses the stored text.
        Db.Exec("INSERT INTO AppState VALUES ('LastInfo', '11/30/2026'), ('LastCheckTime', '14.12.2026 10:00')")
    End Sub
End Class

''' <summary>
''' All tests share one running site and database, so a test that changes shared rows restores them
''' in Finally.
''' </summary>
Public Class SiteTests
    Implements IClassFixture(Of HrSite)

    ''' <summary>
    ''' This is the start page's heading for an unregistered copy, and several tests look for it.
    ''' </summary>
    Private Const NotRegistered As String = "PRIRUČNIK NIJE REGISTRIRAN!"
    Private ReadOnly _Site As HrSite

    Public Sub New(ByVal site As HrSite)
        _Site = site
    End Sub

    Private Function NewBrowser() As Browser
        Return New Browser(_Site)
    End Function

    ' One test a job

    <Fact>
    Public Sub StartPageFromThisComputerSaysNotRegistered()
        Dim page As String = NewBrowser().GetPage("default.aspx")
        Assert.Contains(NotRegistered, page)
        ' The version and computer name vary, so only their shape is matched.
        Assert.Matches("<title>CASH - Start IN v\d+\.\d+\.\d+ / \S+</title>", page)
    End Sub

    <Fact>
    Public Sub ViewerServesTheMainPageWithItsValuesAndTheLockScript()
        Dim page As String = NewBrowser().LogIn("viewer").GetPage("cashinet.aspx?id=/hr/frmain.htm")
        Assert.Contains("<title>CASH - Priručnik o novčanicama IN v1.0.0 / LOCALHOST</title>", page)
        ' The 4 and the 7 replace the page's placeholders; 7 is LogIn's default ClientNum, and the
        ' lock script is appended after them.
        Assert.Contains("var cashtype=4; var cashclient=7;function lockcash()", page)
        Assert.Contains("<a href=""cashinet.aspx?id=/hr/123/123a.htm"">", page)
    End Sub

    <Fact>
    Public Sub SecondSessionIsRefusedWhileTheFirstHoldsTheLock()
        Dim first As Browser = NewBrowser()
        Dim second As Browser = NewBrowser()
        first.GetPage("default.aspx")
        ' The ts value is 3, then the session id, then a digit and a query; digit 1 takes the
        ' lock, 0 releases it and 2 is the popup case.
        first.GetPage("cashinet.aspx?ts=3" & first.SessionID & "1?123")
        Assert.Contains("NEDOSTAJE LICENCA ZA VIŠEKORISNIČKI RAD!", second.GetPage("default.aspx"))
        first.GetPage("cashinet.aspx?ts=3" & first.SessionID & "0?124")
        Assert.Contains(NotRegistered, second.GetPage("default.aspx"))
    End Sub

    <Fact>
    Public Sub SearchWritesTheResultPageThatTheViewerServes()
        Dim browser As Browser = NewBrowser().LogIn("search")
        ' Image buttons post their click coordinates as .x and .y fields, which is how the page
        ' knows which button was pressed.
        Dim answer As String = browser.PostBack("search.aspx", "txtSearchText=alpha", "btnSearch.x=1", "btnSearch.y=1")
        Assert.Single(Regex.Matches(answer, "location\.href="))
        ' Results land in frmcpr plus the client number, here 7.
        Dim page As String = browser.GetPage("cashinet.aspx?id=/hr/frmcpr7.htm")
        Assert.Contains("alpha: 2", page)
        Assert.Contains("<td catNum=""123a"">Page A</td><td catNum=""123b"" >Page B</td>", page)
    End Sub

    <Fact>
    Public Sub NewChangesMessageShowsTheDate()
        Assert.Contains("objavljenom dana 30.11.2026.", NewBrowser().LogIn("msg").GetPage("msgbox.aspx?m=1"))
    End Sub

    <Fact>
    Public Sub HelpServesTheFrontPageAtTheAskedSection()
        Dim page As String = NewBrowser().GetPage("help.aspx?id=chelp-012-abc")
        Assert.Contains("<title>CASH - Upute o uporabi v", page)
        Assert.Contains("src=""help.aspx?id=/hr/cashhlp/con012.htm#abc""", page)
        ' A quote in the section is HTML-encoded in the rendered src.
        Assert.Contains("src=""help.aspx?id=/hr/cashhlp/con012.htm#a&quot;b""", NewBrowser().GetPage("help.aspx?id=chelp-012-a%22b"))
    End Sub

    ' Start page

    <Fact>
    Public Sub StartPageRefusesAnUnsupportedBrowser()
        Dim browser As Browser = NewBrowser()
        browser.Agent = ""
        Assert.Contains("INTERNET PREGLEDNIK NIJE PODRŽAN!", browser.GetPage("default.aspx"))
    End Sub

    <Fact>
    Public Sub StartPageRefusesOutsideAddressesUnlessCIPExNamesThem()
        Dim outside As Browser = NewBrowser()
        ' The other loopback address counts as outside until CIPEx names it; the page then passes
        ' the address check and shows a different refusal.
        outside.From = "127.0.0.2"
        Assert.Contains("PRISTUP IZVAN LOKALNE MREŽE!", outside.GetPage("default.aspx"))

        _Site.Db.Exec("INSERT INTO AppState VALUES ('CIPEx', '127.0.0.2')")
        Try
            Dim excepted As Browser = NewBrowser()
            excepted.From = "127.0.0.2"
            Dim page As String = excepted.GetPage("default.aspx")
            Assert.DoesNotContain("IZVAN LOKALNE", page)
            Assert.Contains("PRIRUČNIK NIJE DOSTUPAN!", page)
        Finally
            _Site.Db.Exec("DELETE FROM AppState WHERE KeyName = 'CIPEx'")
        End Try
    End Sub

    <Fact>
    Public Sub StartPageSaysWhenTheLimitedPeriodIsOver()
        _Site.Db.Exec("INSERT INTO Ogranicenje (Pocetak, Kraj) VALUES ('2020-01-01', '2020-12-31')")
        Try
            ' Both dates are formatted with the test process's culture, so this assumes the site
            ' runs under the same one.
            Assert.Contains("ZAVRŠILO!</h1><h3>Upotreba Priručnika više nije moguća</h3><p>Upotreba Priručnika vremenski je ograničena.<br>Razdoblje rada je od <b>" &
                            New Date(2020, 1, 1).ToShortDateString() & "</b> do <b>" & New Date(2020, 12, 31).ToShortDateString(), NewBrowser().GetPage("default.aspx"))
        Finally
            ' The limit row and State#9 are both cleared, so later start pages in the shared site
            ' see neither.
            _Site.Db.Exec("DELETE FROM Ogranicenje; DELETE FROM AppState WHERE KeyName = 'State#9'")
        End Try
    End Sub

    <Fact>
    Public Sub StartPageSaysNotAvailableWithoutTheDatabase()
        ' Without the file, the stub connection fails to open, and the start page reports that the
        ' handbook is unavailable.
        IO.File.Move(_Site.Db.File, _Site.Db.File & ".away")
        Try
            Assert.Contains("PRIRUČNIK NIJE DOSTUPAN!", NewBrowser().GetPage("default.aspx"))
        Finally
            IO.File.Move(_Site.Db.File & ".away", _Site.Db.File)
        End Try
    End Sub

    <Fact>
    Public Sub StartPageOffersToReopenAndTellsOfThePopupBlocker()
        Dim page As String = NewBrowser().LogIn("reopen").GetPage("default.aspx")
        Assert.Contains("value=""Otvori Priručnik""", page)
        Assert.DoesNotContain("Pop-up blocker", page)

        Dim blocked As Browser = NewBrowser()
        blocked.GetPage("default.aspx")
        blocked.GetPage("cashinet.aspx?ts=3" & blocked.SessionID & "2?125")
        ' Sending digit 2 in ts after a fresh start page makes the next start page report the
        ' popup blocker.
        Assert.Contains("<b>GREŠKA!</b> Priručnik se nije otvorio jer je u Internet pregledniku uključen Pop-up blocker.", blocked.GetPage("default.aspx"))
    End Sub

    ' Viewer

    <Fact>
    Public Sub ViewerSaysWhichPageIsMissing()
        Dim page As String = NewBrowser().LogIn("viewer").GetPage("cashinet.aspx?id=/hr/nope.htm")
        Assert.Contains("Priručnik trenutno nije dostupan.", page)
        ' The slashes of the id come back as backslashes in the file name shown.
        Assert.Contains("File: \hr\nope.htm", page)
    End Sub

    <Fact>
    Public Sub ViewerSendsASessionWithoutPassToTheStartPage()
        ' Without Pass in the session the viewer redirects; -i makes the Location header visible
        ' in the answer.
        Assert.Matches("Location: \S*default\.aspx", NewBrowser().GetPage("cashinet.aspx?id=/hr/frmain.htm"))
    End Sub

    <Fact>
    Public Sub ViewerServesAnImageAsItsBytes()
        Dim answer As Byte() = NewBrowser().LogIn("viewer").Fetch("cashinet.aspx?id=/shared/123/x.gif")
        ' ASCII decoding is enough because both the headers and the checked bytes are ASCII.
        Dim answerText As String = System.Text.Encoding.ASCII.GetString(answer)
        Assert.Contains("Content-Type: image/gif", answerText)
        Assert.EndsWith(vbCrLf & vbCrLf & "GIF89a", answerText)
    End Sub

    <Fact>
    Public Sub ViewerShowsTheNewChangesBoxOnlyWhenLastInfoDiffersFromTheCookie()
        Dim seen As Browser = NewBrowser().LogIn("viewer")
        ' The Cash cookie's LastInfo subkey matches the stored value here, so no box appears; an
        ' older value brings the message-box iframe.
        seen.SetCookie("Cash", "LastInfo=11/30/2026")
        Assert.DoesNotContain("msgbox.aspx?m=1", seen.GetPage("cashinet.aspx?id=/hr/frmcpv001.htm"))

        Dim older As Browser = NewBrowser().LogIn("viewer")
        older.SetCookie("Cash", "LastInfo=10/01/2026")
        Assert.Contains("<iframe name='msgBox_content' src='msgbox.aspx?m=1'", older.GetPage("cashinet.aspx?id=/hr/frmcpv001.htm"))
    End Sub

    <Fact>
    Public Sub ViewerFillsTheInfoAndRegistrationPages()
        Dim browser As Browser = NewBrowser().LogIn("viewer")
        ' Once LastCheckTime is present, showlstchk flips to 1 and the time is filled in.
        Assert.Contains("showlstchk=1 14.12.2026 10:00", browser.GetPage("cashinet.aspx?id=/hr/info/iggrp.htm"))
        Assert.Contains("12-1234567890-1234 1 CLIENT (IN) 01.02.2026 LOCALHOST IN showcorplic=0", browser.GetPage("cashinet.aspx?id=/hr/frmcrs.htm"))
    End Sub

    ' Search

    <Fact>
    Public Sub SearchForAllWordsKeepsPagesWithEveryWordAndBlanksTheOddSlot()
        ' Client number 8 keeps this result page apart from the other search tests, which use 7
        ' and 9.
        Dim browser As Browser = NewBrowser().LogIn("search", 8)
        ' Another user's search, under way, holds a first-step row of a page with "beta" alone.
        _Site.Db.Exec("INSERT INTO tmpWordPagesSearch (UserID, Step, FileID) SELECT 99, 0, FileID FROM Files WHERE FileName = '\hr\123\123d.htm'")
        browser.PostBack("search.aspx", "txtSearchText=alpha  beta", "chkAnd=on", "btnSearch.x=1", "btnSearch.y=1")
        Dim page As String = browser.GetPage("cashinet.aspx?id=/hr/frmcpr8.htm")
        ' The text is echoed as typed, with its double space, and only page a holds both words;
        ' the empty second slot is rendered as a blank cell.
        Assert.Contains("alpha  beta: 1", page)
        Assert.Contains("<td catNum=""123a"">Page A</td><td >&nbsp;</td>", page)
        ' Only user 99's row remains, so this search removed its own rows and left the other
        ' search's row alone.
        Assert.Equal("99", _Site.Db.Scalar("SELECT group_concat(UserID) FROM tmpWordPagesSearch"))
        _Site.Db.Exec("DELETE FROM tmpWordPagesSearch")
    End Sub

    <Fact>
    Public Sub SearchRunsNoSearchForEmptyTextOrClose()
        Dim browser As Browser = NewBrowser().LogIn("search", 9)
        ' Whitespace-only text produces no redirect, and Close only hides the panel and returns
        ' focus; neither one writes results.
        Assert.DoesNotContain("location.href=", browser.PostBack("search.aspx", "txtSearchText=   ", "btnSearch.x=1", "btnSearch.y=1"))
        Assert.Contains("style.display='none';top.document.getElementById('radni').contentWindow.document.getElementById('opisPage').focus();",
                        browser.PostBack("search.aspx", "txtSearchText=alpha", "btnClose.x=1", "btnClose.y=1"))
        Assert.Equal(0L, _Site.Db.Scalar("SELECT COUNT(*) FROM SearchResults WHERE FileName = '\hr\frmcpr9.htm'"))
    End Sub

    ' Message box

    <Fact>
    Public Sub MessageBoxFallsBackToLastChangeAndRedirectsOtherMessages()
        Dim browser As Browser = NewBrowser().LogIn("msg")
        ' Any message number other than 1 redirects to the start page.
        Assert.Matches("Location: \S*default\.aspx", browser.GetPage("msgbox.aspx?m=2"))
        ' With LastInfo empty, the message box falls back to LastChange; Finally restores LastInfo
        ' and removes LastChange.
        _Site.Db.Exec("UPDATE AppState SET KeyValue = '' WHERE KeyName = 'LastInfo'; INSERT INTO AppState VALUES ('LastChange', '01/15/2026')")
        Try
            Assert.Contains("objavljenom dana 15.01.2026.", browser.GetPage("msgbox.aspx?m=1"))
        Finally
            _Site.Db.Exec("UPDATE AppState SET KeyValue = '11/30/2026' WHERE KeyName = 'LastInfo'; DELETE FROM AppState WHERE KeyName = 'LastChange'")
        End Try
    End Sub

    ' Help

    <Fact>
    Public Sub HelpRewritesTheLinksOfAnotherItemAndNamesAMissingOne()
        Dim browser As Browser = NewBrowser()
        ' The ../../ prefix of the help page's image is rewritten to a help.aspx id rooted at
        ' /shared.
        Assert.Contains("<img src=""help.aspx?id=/shared/h.gif"">", browser.GetPage("help.aspx?id=/hr/cashhlp/con005.htm"))
        Dim page As String = browser.GetPage("help.aspx?id=/hr/cashhlp/nope.htm")
        Assert.Contains("Upute za Priručnik trenutno nisu dostupane.", page)
        Assert.Contains("File: \hr\cashhlp\nope.htm", page)
    End Sub
End Class

Public Class SloveneSiteTests
    <Fact>
    Public Sub StartPageSpeaksSloveneWithLangID3()
        ' This test starts its own site with LangID 3 and locale sl, and Using stops it when the
        ' test ends.
        Using site As New Site(3, "sl")
            Assert.Contains("PRIROČNIK NI REGISTRIRAN!", New Browser(site).GetPage("default.aspx"))
        End Using
    End Sub
End Class
