Imports System.Reflection
Imports Xunit

''' <summary>
''' These tests share clsCashSys's static lock table, so each lock test uses an IP key of its own.
''' </summary>
Public Class CashSysTests
    <Fact>
    Public Sub CreateRegNumWrapsTheSerialInTwoCheckDigits()
        Dim regNum As String = clsCashSys.CreateRegNum("1234567890")
        ' The result has the form ddd-serial-dddd: the digit at index 2 checks the first two
        ' digits plus the serial, and the digit at index 18 checks the first three digits, the
        ' serial and digits 15 to 17.
        Assert.Matches("^\d{3}-1234567890-\d{4}$", regNum)
        Assert.Equal(clsCashSys.GetChecksum(regNum.Substring(0, 2) & "1234567890"), regNum.Substring(2, 1))
        Assert.Equal(clsCashSys.GetChecksum(regNum.Substring(0, 3) & "1234567890" & regNum.Substring(15, 3)), regNum.Substring(18, 1))
        ' A serial one digit short gives an empty string.
        Assert.Equal("", clsCashSys.CreateRegNum("123456789"))
    End Sub

    <Fact>
    Public Sub GetChecksumRoundsUpToTheNextMultipleOfEleven()
        Assert.Equal("4", clsCashSys.GetChecksum("12"))
        Assert.Equal("0", clsCashSys.GetChecksum("0"))
    End Sub

    <Fact>
    Public Sub LockIsRenewedByItsOwnerRefusedToOthersAndReleasedOnlyByTheOwner()
        ' CashTSLock returns False when it grants or renews the lock and True when it refuses;
        ' CashTSUnlock returns True only when the owner releases.
        Assert.False(clsCashSys.CashTSLock("ip-a", "one"))
        Assert.False(clsCashSys.CashTSLock("ip-a", "one"))
        Assert.True(clsCashSys.CashTSLock("ip-a", "two"))
        Assert.True(clsCashSys.isCashTSLocked("ip-a", "two"))
        Assert.False(clsCashSys.isCashTSLocked("ip-a", "one"))
        Assert.False(clsCashSys.CashTSUnlock("ip-a", "two"))
        Assert.True(clsCashSys.CashTSUnlock("ip-a", "one"))
        Assert.False(clsCashSys.CashTSLock("ip-a", "two"))
    End Sub

    <Fact>
    Public Sub AnotherIdTakesOverALockOlderThan300Seconds()
        clsCashSys.CashTSLock("ip-b", "one")
        ' Reflection reads the private static _CashTS table: column 0 holds the IP and column 2
        ' the lock time as text.
        Dim table As String(,) = CType(GetType(clsCashSys).GetField("_CashTS", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), String(,))
        Dim row As Integer = 0
        Do Until table(row, 0) = "ip-b"
            row = row + 1
        Loop
        ' Setting the time 301 seconds back ages the lock past 300 seconds; ToString uses the
        ' current culture, the same one the code reads the time back with.
        table(row, 2) = Now.AddSeconds(-301).ToString()
        ' Once expired, the lock no longer counts against another id, the new id takes it over,
        ' and the former owner is then refused.
        Assert.False(clsCashSys.isCashTSLocked("ip-b", "two"))
        Assert.False(clsCashSys.CashTSLock("ip-b", "two"))
        Assert.True(clsCashSys.isCashTSLocked("ip-b", "one"))
    End Sub
End Class
