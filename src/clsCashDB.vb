' Serves page content from the cashdb.cdb database to web requests, and keeps client registration,
' licence and key/value state in the same database. Page rows are cached in one shared DataTable.
' The shared constructor builds that table's schema and calls FlushCache, which reloads the
' \system\ pages, while GetObject adds other pages on demand and rewrites relative links in text
' pages into cashinet.aspx?id= addresses. Search builds a results page from the locale's
' frmcpt.htm template and stores it in SearchResults, where GetObject's frmcpr branch reads it
' back. CashLimit sets the shared corporate licence flag that CheckInetRegistration and
' SaveClientReg read, so it must run before them for that flag to count; CheckIfNew flushes the
' cache when a client's change flag is set.
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports CashInet.clsCashSys

''' <summary>
''' Shared data access for all requests. Pages are cached in one DataTable keyed by FileName and
''' guarded by its lock and the _CacheWrite and _CacheFlush flags.
''' </summary>
Public Class clsCashDB

    ''' <summary>
    ''' OLE DB connection string built once in the shared constructor; each database method opens a
    ''' new OleDbConnection from it for its own call.
    ''' </summary>
    Private Shared _conn As String
    ''' <summary>
    ''' In this class it only reads the Files schema into _ObjectData, so the cache gets the table's
    ''' columns and key information.
    ''' </summary>
    Private Shared _DataAdapter As OleDbDataAdapter
    ''' <summary>
    ''' True while GetObject is loading rows into the cache; FlushCache spins until it turns False
    ''' before starting a rebuild.
    ''' </summary>
    Private Shared _CacheWrite As Boolean = False
    ''' <summary>
    ''' True while FlushCache rebuilds the cache; GetObject sleeps in 20 ms steps until it clears.
    ''' </summary>
    Private Shared _CacheFlush As Boolean = False
    ''' <summary>
    ''' The page cache, one row per FileName; also the object FlushCache and GetObject lock with
    ''' Monitor.
    ''' </summary>
    Private Shared _ObjectData As New DataTable("sysCache")
    ''' <summary>
    ''' Set by CashLimit from CorporateLicenca. While True, SaveClientReg skips the licence count
    ''' check, and CheckInetRegistration returns 1 instead of 663 for deleted but still active
    ''' registrations.
    ''' </summary>
    Private Shared _CorpLicM As Boolean = False
    Private Shared _LangID As Integer = 2     '0=engleski, 1=hrvatski, 2=deutsch
    ''' <summary>
    ''' Locale segment used in page paths, e.g. the \hr\ in \hr\frmcpt.htm; replaced from the
    ''' registry in the shared constructor.
    ''' </summary>
    Private Shared _Locale As String = "hr"     'hr, en, de

    ''' <summary>
    ''' Runs once before the class is first used: builds the connection string, copies the Files
    ''' schema into the cache, keys the cache by FileName, reads language and locale, then preloads
    ''' the cache. The schema must exist before FlushCache runs, because FlushCache creates its rows
    ''' with NewRow from that schema.
    ''' </summary>
    Shared Sub New()
        Dim _connO As OleDbConnection
        Dim _Key(1) As DataColumn

        ' The database file is cashdb.cdb inside the ProgramData path read through
        ' GetPRIBEZORegistry.
        _conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & GetPRIBEZORegistry("CASH", "Paths", "ProgramData", "") & "\cashdb.cdb;Persist Security Info=False;Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"
        _connO = New OleDbConnection(_conn)

        _DataAdapter = New OleDbDataAdapter("SELECT * FROM Files", _connO)   'Upisujemo sistemske stranice
        ' AddWithKey makes FillSchema copy key information along with the columns.
        _DataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
        _DataAdapter.SelectCommand.CommandTimeout = 200
        _DataAdapter.FillSchema(_ObjectData, SchemaType.Source)

        ' FileName is made the primary key so Rows.Find in GetObject looks rows up by file name;
        ' adding a second row with the same name makes Rows.Add throw.
        _Key(0) = _ObjectData.Columns("FileName")
        _Key(0).Unique = True
        _ObjectData.PrimaryKey = _Key

        ' This connection was never opened here; FillSchema opens and closes a closed connection
        ' by itself.
        _connO = Nothing

        ' Registry values replace the field defaults, so _Locale is already set when FlushCache
        ' rewrites links with it.
        _LangID = GetPRIBEZORegistry("CASH", "", "LangID", "")
        _Locale = GetPRIBEZORegistry("CASH", "Paths", "Locale", "")

        FlushCache()
    End Sub

    ''' <summary>
    ''' Binds the next positional ? placeholder. OleDb matches parameters by order, not by name, so
    ''' calls must follow the placeholder order in the SQL. A Nothing value is bound as an empty
    ''' string.
    ''' </summary>
    Private Shared Sub AddTextParam(ByVal _cmd As OleDbCommand, ByVal _Value As String)
        _cmd.Parameters.AddWithValue("?", If(_Value, ""))
    End Sub

    ''' <summary>
    ''' Empties the cache and reloads only the rows whose FileName starts with \system\; other pages
    ''' drop out and are reloaded by GetObject on their next request. It first waits for any running
    ''' GetObject load, then holds the table's lock for the whole rebuild.
    ''' </summary>
    Public Shared Sub FlushCache()
        If _CacheWrite Then
            Do
            Loop Until Not _CacheWrite
        End If

        ' Set before taking the lock, so GetObject calls that arrive now wait in their polling
        ' loop.
        _CacheFlush = True
        ' The table is rebuilt under its lock. FlushFailed lets the lock go again when the rebuild
        ' fails.
        System.Threading.Monitor.Enter(_ObjectData)
        ' The handler is set after Enter, so every path that reaches FlushFailed holds the lock
        ' that the handler releases.
        On Error GoTo FlushFailed

        ' Clear drops every cached row, including pages that GetObject added.
        _ObjectData.Clear()
        _ObjectData.Dispose()

        Dim _connO As New OleDbConnection(_conn)
        Dim _cmdReadO As OleDbCommand
        Dim _objRdrO As OleDbDataReader
        Dim _drO As DataRow = Nothing
        Dim strText As String

        _connO.Open()
        ' Left 8 = '\system\' restricts the preload to the system pages.
        _cmdReadO = New OleDbCommand("SELECT FileName, FileTypeID, PageText, BinValue FROM Files WHERE Left([FileName],8)='\system\';", _connO)   'Upisujemo sistemske stranice
        _objRdrO = _cmdReadO.ExecuteReader()
        While _objRdrO.Read()
            _drO = _ObjectData.NewRow
            _drO.Item("FileName") = _objRdrO("FileName")
            _drO.Item("FileTypeID") = _objRdrO("FileTypeID")
            ' Rows with FileTypeID below 3 get their PageText rewritten; other types are copied
            ' unchanged.
            If _objRdrO("FileTypeID") < 3 Then
                strText = _objRdrO("PageText")
                ' The order matters: ../../ is collapsed first so nested links match the later
                ' patterns. With locale hr, ../../hr/a.htm becomes ../hr/a.htm and then
                ' cashinet.aspx?id=/hr/a.htm; ../shared and ../system are mapped the same way.
                strText = Replace(strText, "../../", "../")
                strText = Replace(strText, "../" & _Locale, "cashinet.aspx?id=/" & _Locale)
                strText = Replace(strText, "../shared", "cashinet.aspx?id=/shared")
                strText = Replace(strText, "../system", "cashinet.aspx?id=/system")
                strText = Replace(strText, "</script>", "</script><script type=""text/javascript"">if(window.top.name!='cash'){top.location.href='default.aspx';}</script>")
                _drO.Item("PageText") = strText
            Else
                _drO.Item("PageText") = _objRdrO("PageText")
            End If
            _drO.Item("BinValue") = _objRdrO("BinValue")
            _ObjectData.Rows.Add(_drO)
            ' AcceptChanges leaves each cached row in the Unchanged state.
            _ObjectData.AcceptChanges()
        End While
        _objRdrO.Close()

        _connO.Close()
        _connO = Nothing

        ' On a normal exit the flag is cleared before the lock is released.
        _CacheFlush = False
        System.Threading.Monitor.Exit(_ObjectData)
        Exit Sub
' Clears the flag and releases the lock before rethrowing, so waiting GetObject calls and later
' flushes are not blocked.
FlushFailed:
        _CacheFlush = False
        System.Threading.Monitor.Exit(_ObjectData)
        If Not _connO Is Nothing Then _connO.Close()
        Throw Err.GetException()
    End Sub

    ''' <summary>
    ''' Returns the cached row for a file name, loading it from the database on a miss, and returns
    ''' Nothing when no row matches. It waits while FlushCache runs, then holds the table's lock for
    ''' the lookup and any load, so one request at a time reads or writes the cache.
    ''' </summary>
    Public Shared Function GetObject(ByVal _FileName As String) As DataRow
        If _CacheFlush Then
            Do
                System.Threading.Thread.Sleep(20)
            Loop Until Not _CacheFlush
        End If

        ' The table is read and loaded under its lock, by one request at a time. LoadFailed lets
        ' the lock go again when a lookup or load fails.
        System.Threading.Monitor.Enter(_ObjectData)
        On Error GoTo LoadFailed
        ' Find uses the FileName primary key set in the shared constructor.
        Dim _dr As DataRow = _ObjectData.Rows.Find(_FileName)
        If _dr Is Nothing Then
            ' Makes FlushCache wait until this load ends.
            _CacheWrite = True
            Dim _dr2 As DataRow = Nothing
            Dim strText As String

            Dim _connO As New OleDbConnection(_conn)
            Dim _cmdReadO As OleDbCommand
            Dim _objRdrO As OleDbDataReader
            Dim strSBCNum As String
            Dim strUL As String

            _connO.Open()

            ' Names containing \frmcpr are result pages saved by Search in SearchResults, e.g.
            ' \hr\frmcpr42.htm.
            If InStr(_FileName, "\frmcpr") Then
                strUL = _FileName
                _cmdReadO = New OleDbCommand("SELECT FileName, PageText FROM SearchResults WHERE (FileName=?)", _connO)   'Traženje klijenta
                AddTextParam(_cmdReadO, strUL)
                _objRdrO = _cmdReadO.ExecuteReader()
                ' If no saved result exists, the template \<locale>\frmcpr.htm is read from Files
                ' instead; that row is cached under the template's own name.
                If Not _objRdrO.HasRows Then
                    strUL = "\" & _Locale & "\frmcpr.htm"
                    _cmdReadO = New OleDbCommand("SELECT FileName, FileTypeID, PageText, BinValue FROM Files WHERE (FileName=?)", _connO)
                    AddTextParam(_cmdReadO, strUL)
                    _objRdrO = _cmdReadO.ExecuteReader()
                End If
                If _objRdrO.HasRows Then
                    _objRdrO.Read()
                    _dr2 = _ObjectData.NewRow
                    _dr2.Item("FileName") = _objRdrO("FileName")
                    ' The row is given type 2 whichever query supplied it; its BinValue is not
                    ' set.
                    _dr2.Item("FileTypeID") = "2"
                    strText = _objRdrO("PageText")
                    strText = Replace(strText, "../../", "../")
                    strText = Replace(strText, "../" & _Locale, "cashinet.aspx?id=/" & _Locale)
                    strText = Replace(strText, "../shared", "cashinet.aspx?id=/shared")
                    strText = Replace(strText, "../system", "cashinet.aspx?id=/system")
                    ' Here the count argument 1 limits the redirect script to the first </script>.
                    strText = Replace(strText, "</script>", "</script><script type=""text/javascript"">if(window.top.name!='cash'){top.location.href='default.aspx';}</script>", , 1)
                    _dr2.Item("PageText") = strText
                    _dr = _dr2
                End If
                _objRdrO.Close()
            Else
                ' Pages of one group are loaded together. A name qualifies when it starts with
                ' \shared\, or when its 3 characters from position 5 equal those from position 9,
                ' and it does not end in _500.jpg or _600.jpg. Example: \hr\123\123ab.htm has 123
                ' at both positions, so strSBCNum is 123.
                If (Left(_FileName, 8) = "\shared\" Or Mid(_FileName, 5, 3) = Mid(_FileName, 9, 3)) And Not (Right(_FileName, 8) = "_500.jpg" Or Right(_FileName, 8) = "_600.jpg") Then
                    If Left(_FileName, 8) = "\shared\" Then
                        strSBCNum = Mid(_FileName, 9, 3)
                    Else
                        strSBCNum = Mid(_FileName, 5, 3)
                    End If
                    ' For that example, this matches every file starting with \shared\123 (11
                    ' characters) or \hr\123 (7 characters with a two-letter locale), again
                    ' leaving out the _500 and _600 images, so one request caches the whole group.
                    _cmdReadO = New OleDbCommand("SELECT FileName, FileTypeID, PageText, BinValue FROM Files WHERE ((LEFT(FileName,11)=?) OR (LEFT(FileName,7)=?)) AND NOT ((RIGHT(FileName,8)='_500.jpg') OR (RIGHT(FileName,8)='_600.jpg'))", _connO)   'Traženje zaglavlja proizvoda (_SB)
                    AddTextParam(_cmdReadO, "\shared\" & strSBCNum)
                    AddTextParam(_cmdReadO, "\" & _Locale & "\" & strSBCNum)
                Else
                    ' Any other name is loaded alone, by exact match.
                    _cmdReadO = New OleDbCommand("SELECT FileName, FileTypeID, PageText, BinValue FROM Files WHERE (FileName=?)", _connO)   'Traženje klijenta
                    AddTextParam(_cmdReadO, _FileName)
                End If
                _objRdrO = _cmdReadO.ExecuteReader()
                ' Resume Next keeps the loop going when Rows.Add throws because a row of the group
                ' is already cached, so only the missing rows are added.
                On Error Resume Next
                While _objRdrO.Read()
                    _dr2 = _ObjectData.NewRow
                    _dr2.Item("FileName") = _objRdrO("FileName")
                    _dr2.Item("FileTypeID") = _objRdrO("FileTypeID")
                    ' Files whose name contains cashhlp keep their text unchanged even when their
                    ' type is below 3.
                    If _objRdrO("FileTypeID") < 3 And InStr(_objRdrO("FileName"), "cashhlp") = 0 Then
                        strText = _objRdrO("PageText")
                        strText = Replace(strText, "../../", "../")
                        strText = Replace(strText, "../" & _Locale, "cashinet.aspx?id=/" & _Locale)
                        strText = Replace(strText, "../shared", "cashinet.aspx?id=/shared")
                        strText = Replace(strText, "../system", "cashinet.aspx?id=/system")
                        strText = Replace(strText, "</script>", "</script><script type=""text/javascript"">if(window.top.name!='cash'){top.location.href='default.aspx';}</script>", , 1)
                        _dr2.Item("PageText") = strText
                    Else
                        _dr2.Item("PageText") = _objRdrO("PageText")
                    End If
                    _dr2.Item("BinValue") = _objRdrO("BinValue")
                    ' Only the row whose name equals the requested one is returned; the other rows
                    ' of the group are just cached.
                    If _objRdrO("FileName") = _FileName Then
                        _dr = _dr2
                    End If
                    _ObjectData.Rows.Add(_dr2)
                    _ObjectData.AcceptChanges()
                End While
                ' Errors after the loop go to LoadFailed again.
                On Error GoTo LoadFailed
                _objRdrO.Close()
            End If

            _connO.Close()
            _connO = Nothing

            ' The flag is cleared and the lock released before the new row is returned.
            _CacheWrite = False
            System.Threading.Monitor.Exit(_ObjectData)
            Return _dr
LoadFailed:
            ' A failed load clears its flag and closes its connection, so later requests load again.
            _CacheWrite = False
            System.Threading.Monitor.Exit(_ObjectData)
            If Not _connO Is Nothing Then _connO.Close()
            Throw Err.GetException()
        End If

        ' Cache hit: the lock is released and the cached row returned.
        System.Threading.Monitor.Exit(_ObjectData)
        Return _dr
    End Function

    ''' <summary>
    ''' Finds pages whose IndexedPageText contains the space-separated words of _FindText: all of
    ''' them when _FindAnd is True, any of them otherwise. It renders the matches into the locale's
    ''' frmcpt.htm template and saves the page in SearchResults as frmcpr&lt;_ClientNum&gt;.htm, for
    ''' GetObject to serve. AND mode narrows the matches through tmpWordPagesSearch rows tagged with
    ''' _UserID, so different users keep separate rows.
    ''' </summary>
    Public Shared Function Search(ByVal _FindText As String, ByVal _FindAnd As Boolean, ByVal _UserID As Long, ByVal _ClientNum As Long) As Integer
        Dim _aText() As String
        Dim strSQL As String
        Dim strFindText As String = ""
        Dim _connW As New OleDbConnection(_conn)
        Dim _cmdReadW As OleDbCommand
        Dim _objRdrW As OleDbDataReader
        Dim intPoc As Integer
        Dim intKraj As Integer
        Dim lngRes As Long
        Dim strSearchFile As String
        Dim _objRdrS As OleDbDataReader
        Dim strHtml As String = ""
        Dim strItem As String
        Dim strTemp As String
        Dim _objRdrC As OleDbDataReader
        Dim intZ As Integer
        Dim strText As String
        Dim strSep As String
        Dim i As Integer
        Dim strKatBroj As String
        Dim _aLike As New List(Of String)


        _connW.Open()
        ' Consecutive spaces yield empty words, which become %% and match any non-null text.
        _aText = Split(_FindText, " ")
        'Upisivanje stranica koje sadrže traženi pojam u tabelu
        intZ = UBound(_aText)
        strText = _aText(0)
        strFindText = strText
        ' Each word is wrapped in % so Like does a contains match.
        strText = "%" & strText & "%"

        If _FindAnd Then
            ' Removes this user's leftover rows from an earlier AND search before step 0 is
            ' written.
            strSQL = "DELETE tmpWordPagesSearch.* FROM tmpWordPagesSearch WHERE tmpWordPagesSearch.UserID=" & _UserID & ";"
            _cmdReadW = New OleDbCommand(strSQL, _connW)
            _cmdReadW.ExecuteNonQuery()

            ' Step 0 holds every file that contains the first word.
            strSQL = "INSERT INTO tmpWordPagesSearch (UserID, Step, FileID ) SELECT DISTINCT  " & _UserID & " as UserID, 0 as Step, Files.FileID FROM Files WHERE (IndexedPageText Like ?);"
            _cmdReadW = New OleDbCommand(strSQL, _connW)
            AddTextParam(_cmdReadW, strText)
            lngRes = _cmdReadW.ExecuteNonQuery()

            ' Each step keeps the files of the previous step that also contain word i, then
            ' deletes the previous step, so only the last step remains after the loop. Example:
            ' for a b c, step 0 has the files with a, step 1 those with a and b, and step 2 those
            ' with all three.
            For i = 1 To intZ
                strText = _aText(i)
                strFindText = strFindText & " " & strText
                strText = "%" & strText & "%"
                ' Once a step inserts no rows, no file can contain all the words. Later steps are
                ' skipped, and this user's rows are already empty.
                If lngRes <> 0 Then         ' Slični pojmovi, pojam nije prazan
                    strSQL = " INSERT INTO tmpWordPagesSearch ( UserID, Step, FileID) SELECT DISTINCT " & _UserID & " as UserID, " & i & " AS Step,Files.FileID FROM tmpWordPagesSearch INNER JOIN Files ON tmpWordPagesSearch.FileID = Files.FileID WHERE ((IndexedPageText Like ?) AND (tmpWordPagesSearch.Step=" & i - 1 & ") AND (tmpWordPagesSearch.UserID=?));"
                    _cmdReadW = New OleDbCommand(strSQL, _connW)
                    AddTextParam(_cmdReadW, strText)
                    _cmdReadW.Parameters.AddWithValue("?", _UserID)
                    lngRes = _cmdReadW.ExecuteNonQuery()
                    strSQL = "DELETE tmpWordPagesSearch.* FROM tmpWordPagesSearch WHERE tmpWordPagesSearch.UserID=" & _UserID & " AND tmpWordPagesSearch.Step=" & i - 1 & ";"
                    _cmdReadW = New OleDbCommand(strSQL, _connW)
                    _cmdReadW.ExecuteNonQuery()
                End If
            Next


            ' DISTINCTROW with the join returns each remaining file once, ordered by group and
            ' description.
            strSQL = "SELECT DISTINCTROW Files.* FROM Files INNER JOIN tmpWordPagesSearch ON Files.FileID = tmpWordPagesSearch.FileID WHERE (tmpWordPagesSearch.UserID=?) ORDER BY GroupDescription, FileDescription;"

        Else

            ' OR mode uses one Like per word. The patterns are collected in _aLike in placeholder
            ' order and bound later. In AND mode _aLike stays empty because the final query's only
            ' placeholder is the UserID, bound after them.
            Dim strSQL1 As String = "SELECT DISTINCTROW Files.* FROM Files"
            Dim strSQL2 As String = " WHERE (IndexedPageText Like ?)"
            _aLike.Add(strText)

            For i = 1 To intZ
                strText = _aText(i)
                strFindText = strFindText & " " & strText
                strText = "%" & strText & "%"
                strSQL2 = strSQL2 & " OR (IndexedPageText Like ?) "
                _aLike.Add(strText)
            Next

            ' OR mode orders the results by FileName instead.
            strSQL = strSQL1 & strSQL2 & " ORDER BY FileName;"

        End If


        'Zamjena [s-k-h-cnt] u stranici sa listom stranica i brojanje
        strSearchFile = "\" & _Locale & "\frmcpt.htm"
        ' Reads the locale's results template, which holds the placeholders filled in below.
        _cmdReadW = New OleDbCommand("SELECT PageText FROM Files WHERE (FileName=?)", _connW)   'Traženje stranice
        AddTextParam(_cmdReadW, strSearchFile)

        _objRdrS = _cmdReadW.ExecuteReader(CommandBehavior.SingleRow)
        If _objRdrS.HasRows Then
            _objRdrS.Read()
            strHtml = _objRdrS("PageText")
            ' SpisakRjeci is replaced by the HTML-encoded search words.
            strHtml = Replace(strHtml, "SpisakRjeci", System.Web.HttpUtility.HtmlEncode(strFindText))
        End If
        _objRdrS.Close()


        ' The row template runs from the last <tr id="MultiRow"> to its closing </tr>; the +5 is
        ' the length of </tr>. This span is later replaced by the generated rows.
        intPoc = InStrRev(strHtml, "<tr id=""MultiRow"">")
        If intPoc = 0 Then intPoc = 1
        intKraj = InStr(intPoc, strHtml, "</tr>") + 5
        strItem = Mid(strHtml, intPoc, intKraj - intPoc)

        strTemp = ""

        ' The Like patterns are bound first, in word order, then the UserID in AND mode; this
        ' matches the placeholder order of either query.
        _cmdReadW = New OleDbCommand(strSQL, _connW)   'Traženje stranica
        For Each strLike As String In _aLike
            AddTextParam(_cmdReadW, strLike)
        Next
        If _FindAnd Then _cmdReadW.Parameters.AddWithValue("?", _UserID)
        _objRdrW = _cmdReadW.ExecuteReader()

        intZ = 0
        strSep = ""
        While _objRdrW.Read()
            intZ = intZ + 1
            ' strKatBroj is the file name after the last backslash, minus its last four
            ' characters, e.g. \hr\123\123ab.htm gives 123ab.
            strKatBroj = Mid(_objRdrW("FileName"), InStrRev(_objRdrW("FileName"), "\") + 1)
            strKatBroj = Left(strKatBroj, Len(strKatBroj) - 4)

            ' Each template row holds two results. An odd count starts a new copy, numbers its
            ' MultiRow id with the count and fills slot 1; an even count fills slot 2 and appends
            ' the row. Example: results 1 and 2 form row MultiRow1, and result 3 starts MultiRow3.
            If Int(intZ / 2) * 2 <> intZ Then
                strSep = strItem
                NullReplace(strSep, "MultiRow", "MultiRow" & intZ)
                NullReplace(strSep, "KatBroj1", strKatBroj)
                NullReplace(strSep, "OpisStranice1", _objRdrW("FileDescription"))
            Else
                NullReplace(strSep, "KatBroj2", strKatBroj)
                NullReplace(strSep, "OpisStranice2", _objRdrW("FileDescription"))
                strTemp = strTemp & vbNewLine & strSep
            End If
        End While
        _objRdrW.Close()

        ' With an odd total, the last row has only slot 1 filled; its catNum attribute and second
        ' description are blanked before it is appended.
        If Int(intZ / 2) * 2 <> intZ Then
            NullReplace(strSep, " catNum=""KatBroj2"" ", " ")
            NullReplace(strSep, "OpisStranice2", "")
            strTemp = strTemp & vbNewLine & strSep
        End If

        ' The generated rows take the place of the template row in the page.
        strHtml = Left(strHtml, intPoc - 1) & strTemp & Mid(strHtml, intKraj)

        ' The first RecordCount becomes the number of results.
        strHtml = Replace(strHtml, "RecordCount", intZ, , 1)

        ' In AND mode the page's option is switched to its checked state.
        If _FindAnd Then
            strHtml = Replace(strHtml, "checked=0", "checked=1")
            strHtml = Replace(strHtml, "CheckOFF", "CheckON")
        End If

        'Smještanje rezultata u stranicu s nazivom frmcpr<ClientNum>.htm
        strSearchFile = "\" & _Locale & "\frmcpr" & _ClientNum & ".htm"
        _cmdReadW = New OleDbCommand("SELECT * FROM SearchResults WHERE (FileName=?)", _connW)   'Traženje stranice
        AddTextParam(_cmdReadW, strSearchFile)
        _objRdrC = _cmdReadW.ExecuteReader()

        ' An existing saved page for this client is updated; otherwise a new one is inserted.
        If _objRdrC.HasRows Then
            strSQL = "UPDATE SearchResults SET SearchResults.PageText = @PageText WHERE SearchResults.FileName = @FileName;"
        Else
            strSQL = "INSERT INTO SearchResults (PageText, FileName) VALUES (@PageText, @FileName);"
        End If
        _objRdrC.Close()

        _cmdReadW = New OleDbCommand(strSQL, _connW)   'Traženje stranice
        ' OleDb binds by position, so PageText first and FileName second is the order both
        ' statements use.
        _cmdReadW.Parameters.AddWithValue("@PageText", strHtml)
        AddTextParam(_cmdReadW, strSearchFile)
        _cmdReadW.ExecuteNonQuery()

        If _FindAnd Then
            ' This user's staging rows are removed once the page is saved.
            _cmdReadW = New OleDbCommand("DELETE tmpWordPagesSearch.* FROM tmpWordPagesSearch WHERE tmpWordPagesSearch.UserID=" & _UserID & ";", _connW)
            _cmdReadW.ExecuteNonQuery()
        End If

        _connW.Close()
        _connW = Nothing

    End Function

    ''' <summary>
    ''' Reads the first Ogranicenje row into the ByRef arguments and returns True when a row exists.
    ''' _LimEd is 1 with both dates filled when Pocetak and Kraj are both set; otherwise it is 0 and
    ''' the dates keep their passed values. A non-null CorporateLicenca sets both _CorpLic and the
    ''' shared _CorpLicM; a null one leaves them unchanged.
    ''' </summary>
    Public Shared Function CashLimit(ByRef _LimEd As Integer, ByRef _StartDate As DateTime,
                                     ByRef _EndDate As DateTime, ByRef _CorpLic As Integer) As Boolean
        Dim _connO As New OleDbConnection(_conn)
        Dim _cmdReadO As OleDbCommand
        Dim _objRdrO As OleDbDataReader

        _connO.Open()

        _cmdReadO = New OleDbCommand("SELECT Pocetak, Kraj, CorporateLicenca FROM Ogranicenje", _connO)
        _objRdrO = _cmdReadO.ExecuteReader()
        _objRdrO.Read()
        If _objRdrO.HasRows Then
            If Not (IsDBNull(_objRdrO("Pocetak")) Or IsDBNull(_objRdrO("Kraj"))) Then
                _LimEd = 1
                _StartDate = _objRdrO("Pocetak")
                _EndDate = _objRdrO("Kraj")
            Else
                _LimEd = 0
            End If
            If Not IsDBNull(_objRdrO("CorporateLicenca")) Then
                If _objRdrO("CorporateLicenca") = True Then
                    _CorpLicM = True
                    _CorpLic = 1
                Else
                    _CorpLicM = False
                    _CorpLic = 0
                End If
            End If

            CashLimit = True
        Else
            CashLimit = False
        End If
        _objRdrO.Close()
        _connO.Close()
        _connO = Nothing
    End Function

    ''' <summary>
    ''' Returns True and fills both dates when the Pretplata table has a row with both dates set;
    ''' otherwise the arguments are left as passed.
    ''' </summary>
    Public Shared Function CashSubscription(ByRef _StartSubscr As DateTime, ByRef _EndSubscr As DateTime) As Boolean
        Dim _connO As New OleDbConnection(_conn)
        Dim _cmdReadO As OleDbCommand
        Dim _objRdrO As OleDbDataReader

        _connO.Open()

        _cmdReadO = New OleDbCommand("SELECT [Pocetak pretplate], [Kraj pretplate] FROM Pretplata", _connO)
        _objRdrO = _cmdReadO.ExecuteReader()
        _objRdrO.Read()
        If _objRdrO.HasRows Then
            If Not (IsDBNull(_objRdrO("Pocetak pretplate")) Or IsDBNull(_objRdrO("Kraj pretplate"))) Then
                _StartSubscr = _objRdrO("Pocetak pretplate")
                _EndSubscr = _objRdrO("Kraj pretplate")
                CashSubscription = True
            Else
                CashSubscription = False
            End If
        Else
            CashSubscription = False
        End If
        _objRdrO.Close()
        _connO.Close()
        _connO = Nothing
    End Function

    ''' <summary>
    ''' True when user row ID 1 exists and its Kljuc value is neither empty nor XX; ToString turns a
    ''' null Kljuc into an empty string, which gives False.
    ''' </summary>
    Public Shared Function CashKeyOk() As Boolean
        Dim strLicKey As String
        Dim _connO As New OleDbConnection(_conn)
        Dim _cmdReadO As OleDbCommand
        Dim _objRdrO As OleDbDataReader

        _connO.Open()

        _cmdReadO = New OleDbCommand("SELECT * FROM [Podaci o korisniku] WHERE ID=1", _connO)
        _objRdrO = _cmdReadO.ExecuteReader()
        _objRdrO.Read()
        If _objRdrO.HasRows() Then
            strLicKey = _objRdrO("Kljuc").ToString
            If strLicKey = "" Or strLicKey = "XX" Then
                CashKeyOk = False
            Else
                CashKeyOk = True
            End If
        Else
            CashKeyOk = False
        End If
        _objRdrO.Close()
        _connO.Close()
        _connO = Nothing

        Return CashKeyOk
    End Function

    ''' <summary>
    ''' Returns 0 when a row keyed by _ClientName can be inserted into AppState and read back with
    ''' value WriteTest, else 1. On success the test row is deleted again.
    ''' </summary>
    Public Shared Function CheckClientAccess(ByVal _ClientName As String, ByVal intType As Integer) As Integer
        Dim _connO As New OleDbConnection(_conn)
        Dim _cmdReadO As OleDbCommand
        Dim _objRdrO As OleDbDataReader
        Dim lngErr As Long

        _connO.Open()

        lngErr = 1

        ' Resume Next covers the delete of any leftover row and the insert; a failing insert shows
        ' up in Err.Number.
        On Error Resume Next
        ' Provjera da li je stanica ListOwner-ica
        _cmdReadO = New OleDbCommand("DELETE FROM AppState WHERE KeyName = ?;", _connO)
        AddTextParam(_cmdReadO, _ClientName)
        _cmdReadO.ExecuteNonQuery()

        _cmdReadO = New OleDbCommand("INSERT INTO AppState (KeyName, KeyValue) VALUES (?, 'WriteTest');", _connO)
        AddTextParam(_cmdReadO, _ClientName)
        Err.Clear()
        _cmdReadO.ExecuteNonQuery()

        ' Err was cleared just before the insert, so a number above zero means the insert failed
        ' and the result stays 1.
        If Err.Number <= 0 Then
            'Upit presretnut u slučaju da ga ListOwner stanica prvi presretne
            On Error GoTo 0
            _cmdReadO = New OleDbCommand("SELECT * FROM AppState WHERE KeyName = ?;", _connO)
            AddTextParam(_cmdReadO, _ClientName)
            _objRdrO = _cmdReadO.ExecuteReader()
            _objRdrO.Read()
            If _objRdrO.HasRows Then
                If _objRdrO("KeyValue") = "WriteTest" Then
                    lngErr = 0
                    _cmdReadO = New OleDbCommand("DELETE FROM AppState WHERE KeyName = ?;", _connO)
                    AddTextParam(_cmdReadO, _ClientName)
                    _cmdReadO.ExecuteNonQuery()
                End If
            End If
            _objRdrO.Close()
        End If
        _connO.Close()
        _connO = Nothing

        CheckClientAccess = lngErr
    End Function

    ''' <summary>
    ''' Looks up a client of type IN by name and fills the ByRef registration fields from its row.
    ''' It returns 0 for an active client, 664 when the row has Aktivan False, 663 for a deleted but
    ''' still active client without a corporate licence, and 1 when nothing matches or a query
    ''' fails.
    ''' </summary>
    Public Shared Function CheckInetRegistration(ByRef _RegNum As String, ByVal _ClientName As String, ByRef _ClientNum As Long,
                                                 ByRef _RegDate As String) As Integer
        If _ClientName <> "" Then
            On Error Resume Next

            Err.Clear()

            Dim _connO As New OleDbConnection(_conn)
            Dim _cmdReadO As OleDbCommand
            Dim _objRdrO As OleDbDataReader
            Dim lngErr As Long

            _connO.Open()

            _cmdReadO = New OleDbCommand("SELECT * FROM [Spisak klijenata] WHERE [Ime klijenta]= ? AND [Brisan]=False AND [Tip]='IN'", _connO)
            AddTextParam(_cmdReadO, _ClientName)
            _objRdrO = _cmdReadO.ExecuteReader()     'Traženje IN klijenta
            ' A failed query returns 1 directly.
            If Err.Number > 0 Then
                CheckInetRegistration = 1
                Exit Function
            End If
            On Error GoTo 0
            _objRdrO.Read()
            If _objRdrO.HasRows Then
                _ClientNum = _objRdrO("KlijentID")
                _RegNum = _objRdrO("Registracijski broj")
                _RegDate = _objRdrO("Datum")
                If Not _objRdrO("Aktivan") Then
                    lngErr = 664           ' "Registracija ukinuta!"
                Else
                    lngErr = 0
                End If
            Else
                _cmdReadO = New OleDbCommand("SELECT * FROM [Spisak klijenata] WHERE [Ime klijenta]= ? AND [Brisan]=True AND [Aktivan]=True AND [Tip]='IN'", _connO)
                AddTextParam(_cmdReadO, _ClientName)
                _objRdrO = _cmdReadO.ExecuteReader()     'Traženje IN klijenta (koji je deaktiviran, a nije obrisan)
                If Err.Number > 0 Then
                    CheckInetRegistration = 1
                    Exit Function
                End If
                On Error GoTo 0
                _objRdrO.Read()
                ' Under a corporate licence (_CorpLicM, set by CashLimit) a deleted row is ignored
                ' and 1 is returned.
                If _objRdrO.HasRows And Not _CorpLicM Then
                    _ClientNum = _objRdrO("KlijentID")
                    _RegNum = _objRdrO("Registracijski broj")
                    _RegDate = _objRdrO("Datum")
                    lngErr = 663        ' "Registracija deaktivirana!"
                Else
                    lngErr = 1
                End If
            End If
            _objRdrO.Close()

            _connO.Close()
            _connO = Nothing

            CheckInetRegistration = lngErr
        End If
    End Function

    ''' <summary>
    ''' Returns the server's serial number from user row ID 1, or a status string when a matching
    ''' client already exists. When there is no serial, it returns an empty string and clients are
    ''' not checked.
    ''' </summary>
    Public Shared Function GetServerSerialNum(ByVal _ClientName As String, ByVal _RegNum As String) As String
        Dim _connO As New OleDbConnection(_conn)
        Dim _cmdReadO As OleDbCommand
        Dim _objRdrO As OleDbDataReader
        Dim _cmdReadS As OleDbCommand
        Dim strServerSN As String
        Dim _objRdrS As OleDbDataReader

        _connO.Open()

        _cmdReadS = New OleDbCommand("SELECT * From [Podaci o korisniku] WHERE (ID=1);", _connO)
        ' With a registration number, name and number must both match and deleted rows are
        ' included; without one, only non-deleted rows match, so resDeletedClient can come only
        ' from the first query.
        If Len(_RegNum) > 0 Then
            _cmdReadO = New OleDbCommand("SELECT * FROM [Spisak klijenata] WHERE [Ime klijenta]= ? AND [Registracijski broj]=?", _connO)     'Traženje klijenta s istim nazivom i RegBr
            AddTextParam(_cmdReadO, _ClientName)
            AddTextParam(_cmdReadO, _RegNum)
        Else
            _cmdReadO = New OleDbCommand("SELECT * FROM [Spisak klijenata] WHERE [Ime klijenta]= ? AND (Brisan=false)", _connO)     'Traženje klijenta s istim nazivom
            AddTextParam(_cmdReadO, _ClientName)
        End If

        _objRdrS = _cmdReadS.ExecuteReader()
        _objRdrS.Read()
        If _objRdrS.HasRows Then
            strServerSN = _objRdrS("Serijski broj")
        Else
            strServerSN = ""
        End If
        _objRdrS.Close()

        If strServerSN <> "" Then
            _objRdrO = _cmdReadO.ExecuteReader()
            _objRdrO.Read()
            If _objRdrO.HasRows Then
                If _objRdrO("Brisan") = True Then
                    strServerSN = "resDeletedClient"
                ElseIf Len(_RegNum) > 0 Then
                    strServerSN = "resClientExist"      'Klijent postoji
                Else
                    strServerSN = "resClientExistChange"
                End If
            End If
            _objRdrO.Close()
        End If

        _connO.Close()
        _connO = Nothing

        GetServerSerialNum = strServerSN
    End Function

    ''' <summary>
    ''' Inserts a client row with today's date and NovaIzmjena True, active when blnActivate is
    ''' True, then increments the installed-client count on user row ID 1. Returns False if any step
    ''' raised an error.
    ''' </summary>
    Public Shared Function SaveClientReg(ByVal _ClientName As String, ByVal _RegNum As String, ByVal strComputerName As String,
                                         ByVal strClientGroup As String, ByVal strClientType As String, ByVal strSBCName As String,
                                         ByRef blnActivate As Boolean) As Boolean
        Dim intClientType As Integer
        Dim _cmdReadA As OleDbCommand
        Dim intActive As Integer
        Dim _connO As OleDbConnection
        Dim _cmdReadO As OleDbCommand
        Dim intLicLimit As Integer
        Dim _objRdrO As OleDbDataReader
        Dim intTempLim As Integer

        ' For TypeID 2, blnActivate is decided below from the licence limit and the AutoAktIN
        ' setting; for other types the caller's value is used.
        intClientType = Val(GetPRIBEZORegistry("CASH", "", "TypeID", ""))

        On Error Resume Next

        Err.Clear()

        _connO = New OleDbConnection(_conn)
        _connO.Open()

        If intClientType = 2 Then
            _cmdReadO = New OleDbCommand("SELECT [Broj klijenata] FROM [Podaci o korisniku] WHERE ID = 1;", _connO)
            _objRdrO = _cmdReadO.ExecuteReader()
            _objRdrO.Read()
            If _objRdrO.HasRows Then
                intLicLimit = _objRdrO("Broj klijenata")
            End If

            _cmdReadO = New OleDbCommand("SELECT [Broj novih klijenata] FROM [Podaci o korisniku] WHERE ID = 2;", _connO)
            _objRdrO = _cmdReadO.ExecuteReader()
            _objRdrO.Read()
            If _objRdrO.HasRows Then
                intTempLim = _objRdrO("Broj novih klijenata")
                ' A negative value on row ID 2 lowers the limit, e.g. 10 with -3 gives 7; zero or
                ' positive values are ignored.
                If intTempLim < 0 Then
                    intLicLimit = intLicLimit + intTempLim
                End If
            End If

            _cmdReadO = New OleDbCommand("SELECT COUNT(Aktivan) AS AktivniKlijenti FROM [Spisak klijenata] WHERE (Aktivan = true) AND (Brisan=false);", _connO)
            _objRdrO = _cmdReadO.ExecuteReader()
            _objRdrO.Read()
            If _objRdrO.HasRows Then
                intActive = _objRdrO("AktivniKlijenti")
            End If
            _objRdrO.Close()

            ' At or above the limit, activation is refused unless the corporate licence flag is
            ' set.
            If intActive >= intLicLimit And Not _CorpLicM Then
                blnActivate = False
            Else

                _cmdReadA = New OleDbCommand("SELECT * From AppState WHERE (KeyName=""AutoAktIN"");", _connO)
                _objRdrO = _cmdReadA.ExecuteReader()
                _objRdrO.Read()
                If _objRdrO.HasRows Then
                    ' AutoAktIN 1 turns activation on; otherwise blnActivate keeps the value
                    ' passed in.
                    If _objRdrO("KeyValue") = "1" Then
                        blnActivate = True
                    End If
                End If
                _objRdrO.Close()
            End If
        End If

        If blnActivate Then
            _cmdReadO = New OleDbCommand("INSERT INTO [Spisak klijenata]([Ime klijenta],[Registracijski broj],Grupa,Tip,Aktivan,Brisan,NovaIzmjena,Datum,[Ime racunala],Poruka)  VALUES(?, ?, ?, ?, True, False, True, Date(),?,?)", _connO)     'Upisivanje klijenta
        Else
            _cmdReadO = New OleDbCommand("INSERT INTO [Spisak klijenata]([Ime klijenta],[Registracijski broj],Grupa,Tip,Aktivan,Brisan,NovaIzmjena,Datum,[Ime racunala],Poruka)  VALUES(?, ?, ?, ?, False, False, True, Date(),?,?)", _connO)     'Upisivanje klijenta
        End If
        ' Bound in placeholder order: name, registration number, group, type, then strComputerName
        ' into [Ime racunala] and strSBCName into Poruka.
        AddTextParam(_cmdReadO, _ClientName)
        AddTextParam(_cmdReadO, _RegNum)
        AddTextParam(_cmdReadO, strClientGroup)
        AddTextParam(_cmdReadO, strClientType)
        AddTextParam(_cmdReadO, strComputerName)
        AddTextParam(_cmdReadO, strSBCName)
        _cmdReadO.ExecuteNonQuery()

        _cmdReadO = New OleDbCommand("UPDATE [Podaci o korisniku] SET [Podaci o korisniku].[Broj instaliranih klijenata] = [Podaci o korisniku].[Broj instaliranih klijenata]+1 WHERE [Podaci o korisniku].[ID]=1", _connO)
        _cmdReadO.ExecuteNonQuery()

        ' Errors from any step since Err.Clear are caught here, once, after both writes have been
        ' attempted.
        If Err.Number > 0 Then GoTo Err_SaveClientReg

        _connO.Close()
        _connO = Nothing

        Return True

Err_SaveClientReg:

        Return False

    End Function


    ''' <summary>
    ''' Returns the client's NovaIzmjena flag, and False for an unknown client. When the flag is
    ''' set, it clears it, sets Sync and flushes the page cache so pages are reloaded.
    ''' </summary>
    Public Shared Function CheckIfNew(ByVal _ClientNum As Long) As Boolean
        Dim _connO As New OleDbConnection(_conn)
        Dim _cmdReadO As OleDbCommand
        Dim _objRdrO As OleDbDataReader

        _connO.Open()

        CheckIfNew = False
        _cmdReadO = New OleDbCommand("SELECT * FROM [Spisak klijenata] WHERE KlijentID=" & _ClientNum, _connO)
        _objRdrO = _cmdReadO.ExecuteReader()
        _objRdrO.Read()
        If _objRdrO.HasRows Then
            CheckIfNew = _objRdrO("NovaIzmjena")
        Else
            CheckIfNew = False
        End If
        _objRdrO.Close()

        If CheckIfNew Then
            _cmdReadO = New OleDbCommand("UPDATE [Spisak klijenata] SET NovaIzmjena=False, Sync=True WHERE KlijentID=" & _ClientNum, _connO)
            _cmdReadO.ExecuteNonQuery()
        End If

        _connO.Close()
        _connO = Nothing

        If CheckIfNew Then
            ' The flush runs after this connection is closed; FlushCache opens its own.
            FlushCache()
        End If

    End Function

    ''' <summary>
    ''' Returns the KeyValue for a key, or an empty string when the key is missing or its value is
    ''' null.
    ''' </summary>
    Public Shared Function GetAppState(ByVal _KeyName As String) As String
        Dim _connO As New OleDbConnection(_conn)
        Dim _cmdReadO As OleDbCommand
        Dim _objRdrO As OleDbDataReader

        _connO.Open()

        _cmdReadO = New OleDbCommand("SELECT * FROM [AppState] WHERE KeyName=?", _connO)
        AddTextParam(_cmdReadO, _KeyName)
        _objRdrO = _cmdReadO.ExecuteReader()
        _objRdrO.Read()
        If _objRdrO.HasRows Then
            GetAppState = _objRdrO("KeyValue").ToString
        Else
            GetAppState = ""
        End If
        _objRdrO.Close()

        _connO.Close()
        _connO = Nothing
    End Function

    ''' <summary>
    ''' Updates the key's value if the key exists, else inserts it, and returns the value passed in.
    ''' </summary>
    Public Shared Function SaveAppState(ByVal _KeyName As String, ByVal _KeyValue As String) As String
        Dim _connO As New OleDbConnection(_conn)
        Dim _cmdReadO As OleDbCommand
        Dim _objRdrO As OleDbDataReader

        _connO.Open()

        _cmdReadO = New OleDbCommand("SELECT * FROM [AppState] WHERE KeyName=?", _connO)
        AddTextParam(_cmdReadO, _KeyName)

        _objRdrO = _cmdReadO.ExecuteReader()
        _objRdrO.Read()
        If _objRdrO.HasRows Then
            _cmdReadO = New OleDbCommand("UPDATE AppState SET KeyValue=? WHERE KeyName=?;", _connO)
            AddTextParam(_cmdReadO, _KeyValue)
            AddTextParam(_cmdReadO, _KeyName)
        Else
            _cmdReadO = New OleDbCommand("INSERT INTO AppState (KeyName, KeyValue) VALUES (?, ?);", _connO)
            AddTextParam(_cmdReadO, _KeyName)
            AddTextParam(_cmdReadO, _KeyValue)
        End If
        ' The reader is closed before the write runs, because OleDb allows no other command on a
        ' connection while a reader is open on it.
        _objRdrO.Close()

        _cmdReadO.ExecuteNonQuery()
        SaveAppState = _KeyValue

        _connO.Close()
        _connO = Nothing
    End Function

End Class
