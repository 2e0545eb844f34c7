Imports System.IO
Imports Xunit

''' <summary>
''' The registry values and database that clsCashDB reads in this process, set before its first use.
''' </summary>
Public Class LocalDb
    Implements IDisposable

    ''' <summary>
    ''' Each CashDBTests instance gets this one database through the class fixture, so all tests in
    ''' that class share its file and any rows that the constructor does not delete.
    ''' </summary>
    Public ReadOnly Db As TestDb
    ''' <summary>
    ''' A fresh GUID folder per fixture keeps runs from sharing files, and Dispose can delete the
    ''' whole tree at once.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "cashdb-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' Mono's file-backed registry keeps each key as a folder holding values.xml, and paths is
        ' a subkey folder under that key.
        Dim key As String = Path.Combine(root, "registry", "LocalMachine", "software", "da-kom", "cash")
        Directory.CreateDirectory(Path.Combine(key, "paths"))
        ' Both values are stored as strings, as a registry string value would be.
        File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""LangID"" type=""string"">2</value><value name=""TypeID"" type=""string"">2</value></values>")
        ' ProgramData points at root/data, the same folder that TestDb fills below, so clsCashDB
        ' opens the database these tests write to.
        File.WriteAllText(Path.Combine(key, "paths", "values.xml"), "<values><value name=""Locale"" type=""string"">hr</value><value name=""ProgramData"" type=""string"">" & Path.Combine(root, "data") & "</value></values>")
        ' This points Mono's registry at the folder built above; the class summary already says it
        ' must happen before clsCashDB is first used.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(root, "registry"))
        Db = New TestDb(Path.Combine(root, "data"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive, so the registry tree and the database both go with the folder.
        Directory.Delete(root, True)
    End Sub
End Class

''' <summary>
''' clsCashDB called as default.aspx calls it, each test on emptied tables.
''' </summary>
Public Class CashDBTests
    Implements IClassFixture(Of LocalDb)

    Private ReadOnly _Db As TestDb

    Public Sub New(ByVal local As LocalDb)
        _Db = local.Db
        ' xUnit builds a new class instance for each test, so each test starts with these five
        ' tables empty; Files is not emptied, so pages added by one test stay for the next.
        _Db.Exec("DELETE FROM [Spisak klijenata]; DELETE FROM [Podaci o korisniku]; DELETE FROM AppState; DELETE FROM Ogranicenje; DELETE FROM Pretplata;")
    End Sub

    Private Sub AddClient(ByVal name As String, ByVal regNum As String, ByVal active As Boolean, ByVal deleted As Boolean, Optional ByVal isNew As Boolean = False)
        ' The values bind to the question marks in this order: name, regNum, active, deleted,
        ' isNew. Tip and Datum are fixed for every client added.
        _Db.Exec("INSERT INTO [Spisak klijenata] ([Ime klijenta], [Registracijski broj], Tip, Aktivan, Brisan, NovaIzmjena, Datum) VALUES (?, ?, 'IN', ?, ?, ?, '2026-02-01')", name, regNum, active, deleted, isNew)
    End Sub

    <Fact>
    Public Sub CheckInetRegistrationTellsActiveInactiveDeletedAndUnknownClients()
        AddClient("pc-active", "r1", True, False)
        AddClient("pc-inactive", "r2", False, False)
        AddClient("pc-deleted", "r3", True, True)
        Dim regNum As String = ""
        Dim clientNum As Long = 0
        Dim regDate As String = ""

        ' A return of 0 means an active client, and it fills all three ByRef values; the expected
        ' regDate is CStr of a Date, so it follows the process culture.
        Assert.Equal(0, clsCashDB.CheckInetRegistration(regNum, "pc-active", clientNum, regDate))
        Assert.Equal("r1", regNum)
        Assert.Equal(CLng(_Db.Scalar("SELECT KlijentID FROM [Spisak klijenata] WHERE [Ime klijenta] = 'pc-active'")), clientNum)
        Assert.Equal(CStr(New Date(2026, 2, 1)), regDate)
        Assert.Equal(664, clsCashDB.CheckInetRegistration(regNum, "pc-inactive", clientNum, regDate))
        ' A deleted client still returns its registration number through regNum, with a code of
        ' its own.
        Assert.Equal(663, clsCashDB.CheckInetRegistration(regNum, "pc-deleted", clientNum, regDate))
        Assert.Equal("r3", regNum)
        Assert.Equal(1, clsCashDB.CheckInetRegistration(regNum, "pc-unknown", clientNum, regDate))
    End Sub

    <Fact>
    Public Sub GetServerSerialNumGivesTheSerialOrWhatItKnowsOfTheClient()
        AddClient("pc-x", "inetcash", True, False)
        AddClient("pc-y", "inetcash", True, True)
        ' With no row in [Podaci o korisniku], an unknown client gets an empty string rather than
        ' a serial.
        Assert.Equal("", clsCashDB.GetServerSerialNum("pc-new", "inetcash"))

        _Db.Exec("INSERT INTO [Podaci o korisniku] (ID, [Serijski broj]) VALUES (1, '1234567890')")
        Assert.Equal("1234567890", clsCashDB.GetServerSerialNum("pc-new", "inetcash"))
        ' An active client with a matching registration number, one with a different (empty)
        ' number, and a deleted client each get a resource name of their own instead of the
        ' serial.
        Assert.Equal("resClientExist", clsCashDB.GetServerSerialNum("pc-x", "inetcash"))
        Assert.Equal("resClientExistChange", clsCashDB.GetServerSerialNum("pc-x", ""))
        Assert.Equal("resDeletedClient", clsCashDB.GetServerSerialNum("pc-y", "inetcash"))
    End Sub

    <Fact>
    Public Sub SaveClientRegSavesInactiveAtTheLimitAndActiveUnderItWithAutoAktIN()
        ' Row 1 holds the client limit of 2 with 0 installed, and row 2's counts are null; row 2's
        ' new-client column is then set to -1.
        _Db.Exec("INSERT INTO [Podaci o korisniku] (ID, [Broj klijenata], [Broj instaliranih klijenata]) VALUES (1, 2, 0), (2, NULL, NULL)")
        _Db.Exec("UPDATE [Podaci o korisniku] SET [Broj novih klijenata] = -1 WHERE ID = 2")
        _Db.Exec("INSERT INTO AppState VALUES ('AutoAktIN', '1')")
        AddClient("pc-a", "r1", True, False)

        Assert.True(clsCashDB.SaveClientReg("pc-b", "r2", "Intranet Client", "", "IN", "Online", False))
        ' Row 2's new-client column at -1 makes pc-b save inactive.
        Assert.Equal(False, _Db.Scalar("SELECT Aktivan FROM [Spisak klijenata] WHERE [Ime klijenta] = 'pc-b'"))

        ' The only change before the second save is this column going from -1 to 0, and that alone
        ' makes pc-c save active with the given computer name and message.
        _Db.Exec("UPDATE [Podaci o korisniku] SET [Broj novih klijenata] = 0 WHERE ID = 2")
        Assert.True(clsCashDB.SaveClientReg("pc-c", "r3", "Intranet Client", "", "IN", "Online", False))
        Assert.Equal(True, _Db.Scalar("SELECT Aktivan FROM [Spisak klijenata] WHERE [Ime klijenta] = 'pc-c' AND [Ime racunala] = 'Intranet Client' AND Poruka = 'Online'"))
        ' AddClient never writes this count, so the value of 2 comes from SaveClientReg.
        Assert.Equal(2L, _Db.Scalar("SELECT [Broj instaliranih klijenata] FROM [Podaci o korisniku] WHERE ID = 1"))
    End Sub

    <Fact>
    Public Sub CheckClientAccessWritesReadsAndRemovesItsTestRow()
        ' A return of 0 together with an empty AppState shows that the row written during the
        ' check was removed again.
        Assert.Equal(0, clsCashDB.CheckClientAccess("pc-1-0", 2))
        Assert.Equal(0L, _Db.Scalar("SELECT COUNT(*) FROM AppState"))
    End Sub

    <Fact>
    Public Sub GetObjectLoadsAgainAfterALoadFailedWithoutTheDatabase()
        ' The first call runs before the page exists and gets Nothing.
        Assert.Null(clsCashDB.GetObject("\hr\x.htm"))
        _Db.AddPage("\hr\x.htm", "X")
        ' With the file moved away, the stub connection's FailIfMissing makes the open fail;
        ' Finally puts the file back even when the assertion fails.
        IO.File.Move(_Db.File, _Db.File & ".away")
        Try
            Assert.ThrowsAny(Of Exception)(Function() clsCashDB.GetObject("\hr\x.htm"))
        Finally
            IO.File.Move(_Db.File & ".away", _Db.File)
        End Try
        ' The load runs on a task with a 10-second wait, so a load that hangs after the failure
        ' fails the test instead of blocking the run.
        Dim load As Task(Of DataRow) = Task.Run(Function() clsCashDB.GetObject("\hr\x.htm"))
        Assert.True(load.Wait(10000))
        Assert.Equal("X", load.Result("PageText"))
    End Sub

    <Fact>
    Public Sub CheckIfNewReportsAChangeOnce()
        AddClient("pc-n", "r1", True, False, True)
        Dim clientNum As Long = CLng(_Db.Scalar("SELECT KlijentID FROM [Spisak klijenata]"))
        ' NovaIzmjena is true, so the first call reports a change; the second call returns False
        ' and Sync is now True, so the change is reported once.
        Assert.True(clsCashDB.CheckIfNew(clientNum))
        Assert.False(clsCashDB.CheckIfNew(clientNum))
        ' No WHERE clause is needed because the table holds only the one client.
        Assert.Equal(True, _Db.Scalar("SELECT Sync FROM [Spisak klijenata]"))
    End Sub

    <Fact>
    Public Sub SaveAppStateInsertsThenUpdates()
        Assert.Equal("", clsCashDB.GetAppState("CIPEx"))
        clsCashDB.SaveAppState("CIPEx", "10.1.")
        ' The second save updates the row and returns the new value; the row count of 1 proves it
        ' did not insert a second row.
        Assert.Equal("192.168.", clsCashDB.SaveAppState("CIPEx", "192.168."))
        Assert.Equal("192.168.", clsCashDB.GetAppState("CIPEx"))
        Assert.Equal(1L, _Db.Scalar("SELECT COUNT(*) FROM AppState"))
    End Sub

    <Fact>
    Public Sub CashKeyOkRefusesAMissingOrEmptyKey()
        Assert.False(clsCashDB.CashKeyOk())
        _Db.Exec("INSERT INTO [Podaci o korisniku] (ID, Kljuc) VALUES (1, '')")
        ' A row whose key is empty is refused just as a missing row is.
        Assert.False(clsCashDB.CashKeyOk())
    End Sub

    <Fact>
    Public Sub CashSubscriptionReadsBothDatesOrNone()
        ' Nothing for a Date is Date.MinValue.
        Dim startDate As Date = Nothing
        Dim endDate As Date = Nothing
        Assert.False(clsCashDB.CashSubscription(startDate, endDate))
        _Db.Exec("INSERT INTO Pretplata VALUES ('2026-01-01', NULL)")
        ' A start date with a null end date still returns False.
        Assert.False(clsCashDB.CashSubscription(startDate, endDate))
        _Db.Exec("UPDATE Pretplata SET [Kraj pretplate] = '2026-12-31'")
        Assert.True(clsCashDB.CashSubscription(startDate, endDate))
        Assert.Equal(New Date(2026, 1, 1), startDate)
        Assert.Equal(New Date(2026, 12, 31), endDate)
    End Sub

    <Fact>
    Public Sub CashLimitSetsTheLimitedEditionOnlyWithBothDates()
        ' limEd starts at 5 so the test can see whether CashLimit writes it at all.
        Dim limEd As Integer = 5
        Dim startDate As Date = Nothing
        Dim endDate As Date = Nothing
        Dim corpLic As Integer = 0
        Assert.False(clsCashDB.CashLimit(limEd, startDate, endDate, corpLic))
        ' With no row, CashLimit returns False and leaves limEd untouched.
        Assert.Equal(5, limEd)
        _Db.Exec("INSERT INTO Ogranicenje VALUES (NULL, '2026-12-31', NULL)")
        ' A row with only the end date returns True but sets limEd to 0; once Pocetak is set too,
        ' limEd becomes 1 and both dates come back.
        Assert.True(clsCashDB.CashLimit(limEd, startDate, endDate, corpLic))
        Assert.Equal(0, limEd)
        _Db.Exec("UPDATE Ogranicenje SET Pocetak = '2026-01-01'")
        Assert.True(clsCashDB.CashLimit(limEd, startDate, endDate, corpLic))
        Assert.Equal(1, limEd)
        Assert.Equal(New Date(2026, 1, 1), startDate)
        Assert.Equal(New Date(2026, 12, 31), endDate)
    End Sub
End Class
