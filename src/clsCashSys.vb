' Provides shared helpers for a cash system: it reads a string value from a fixed subkey under
' HKEY_LOCAL_MACHINE, builds and checks registration numbers with mod-11 based check digits,
' substitutes HTML placeholders, and keeps an in-memory lock table keyed by IP. CashTSLock,
' CashTSUnlock and isCashTSLocked all scan the shared _CashTS table from row 0 and stop at the
' first empty IP. Each of them first waits on the _CashTSWrite flag, sets it while scanning and
' clears it at the end.
Imports Microsoft.Win32

Public Class clsCashSys
    Private Const RegPathPRIBEZO As String = "SOFTWARE\DA-KOM"

    ''' <summary>
    ''' Each row holds IP in column 0, owner id in column 1, last lock time as Now.ToString in
    ''' column 2, and lock flag 1 or 0 in column 3. Rows are only appended and never removed.
    ''' </summary>
    Private Shared _CashTS(100000, 3) As String
    ''' <summary>
    ''' Set while one of the table functions is scanning or changing _CashTS, so the others spin
    ''' until it is cleared.
    ''' </summary>
    Private Shared _CashTSWrite As Boolean = False

    Public Shared Function GetPRIBEZORegistry(ByVal _AppName As String, ByVal _Section As String, ByVal _ValueName As String, Optional ByRef _DefaultValue As String = "") As String
        Dim rKey As RegistryKey = Registry.LocalMachine
        Dim rSubPath As String = RegPathPRIBEZO & "\" & _AppName & "\" & _Section
        Dim rSub As RegistryKey
        Dim ret As String

        ' Errors from opening, reading or closing the key are skipped, so the function returns
        ' whatever ret holds at that point.
        On Error Resume Next
        rSub = rKey.OpenSubKey(rSubPath)
        ret = rSub.GetValue(_ValueName, _DefaultValue)
        rSub.Close()
        On Error GoTo 0

        Return ret
    End Function

    ''' <summary>
    ''' The result has 19 characters: a two-digit random number, its check digit, a dash, the
    ''' 10-character serial, a dash, a three-digit random number, and a final check digit over
    ''' everything before it. Any other serial length gives "".
    ''' </summary>
    Public Shared Function CreateRegNum(ByVal _SerialNum As String) As String
        Dim _check As String
        Dim _check2 As String
        Dim _chkrand As String
        Dim _randset As String
        Dim _ret As String

        If Len(_SerialNum) = 10 Then
            Randomize()
            _chkrand = Format(Int((100 * Rnd())), "00")
            _check = GetChecksum(_chkrand & _SerialNum)
            _randset = Format(Int((1000 * Rnd())), "000")
            _check2 = GetChecksum(_chkrand & _check & _SerialNum & _randset)

            _ret = _chkrand & _check & "-" & _SerialNum & "-" & _randset & _check2
        Else
            _ret = ""
        End If

        Return _ret
    End Function

    ''' <summary>
    ''' Weights run from 2 upward starting at the rightmost character, and non-digits count as 0.
    ''' For "12": 2*2 + 1*3 = 7, the next multiple of 11 is 11, and (11 - 7) Mod 10 = 4.
    ''' </summary>
    Public Shared Function GetChecksum(ByVal _Num As String) As String
        Dim mult As Integer
        Dim i As Integer
        Dim _TotalSum As Long
        Dim _div As Integer
        Dim divs As Integer
        Dim _x As Long

        _TotalSum = 0
        mult = 2

        For i = Len(_Num) To 1 Step -1
            _TotalSum = _TotalSum + (Val(Mid(_Num, i, 1)) * mult)
            mult = mult + 1
        Next

        _div = 11
        divs = 1
        _x = 0

        ' Finds the smallest multiple of 11 that is not below the total. A total of 0 skips the
        ' loop and yields 0.
        Do Until _x >= _TotalSum
            _x = _div * divs
            divs = divs + 1
        Loop

        Return (_x - _TotalSum) Mod 10
    End Function

    Public Shared Sub NullReplace(ByRef _String As String, ByVal _Find As String, ByVal _Replace As String)
        ' An empty replacement becomes &nbsp; so the HTML cell still renders.
        If Len(_Replace) = 0 Or _Replace = "" Then
            _Replace = "&nbsp;"
        End If

        ' A bare "><" replacement gets a non-breaking space between the tags.
        If _Replace = "><" Then
            _Replace = ">&nbsp;<"
        End If

        _String = Replace(_String, _Find, _Replace)
    End Sub

    ''' <summary>
    ''' Returns True when another id has locked this IP within the last 300 seconds. Otherwise it
    ''' creates, refreshes or takes over the row for _id and returns False.
    ''' </summary>
    Public Shared Function CashTSLock(ByVal _ip As String, ByVal _id As String) As Boolean
        If _CashTSWrite Then
            Do Until _CashTSWrite = False
            Loop
        End If

        _CashTSWrite = True
        Dim i As Integer = 0
        Dim locked As Boolean = False
        Dim newloc As Boolean = True

        For i = 0 To UBound(_CashTS)
            If _CashTS(i, 0) = "" Then
                'не найден ip в табл. - добавляем
                Exit For
            ElseIf _CashTS(i, 0) = _ip Then
                'ip найден...
                newloc = False

                'проверяем lock
                If _CashTS(i, 3) = 1 Then
                    'таблица locked
                    If _CashTS(i, 1) = _id Then
                        'id - он же - поновляем время
                        _CashTS(i, 2) = Now.ToString
                    Else
                        'id - другой
                        If DateDiff(DateInterval.Second, CDate(_CashTS(i, 2)), Now) > 300 Then
                            'время вышло - коды счётчиков осбождаем
                            _CashTS(i, 3) = 0
                        Else
                            'locked
                            locked = True
                        End If
                    End If
                End If

                ' Also covers a lock that expired above, so this id takes it over.
                If _CashTS(i, 3) = 0 And locked = False Then
                    'блокируем
                    _CashTS(i, 1) = _id
                    _CashTS(i, 2) = Now.ToString
                    _CashTS(i, 3) = 1
                End If

                Exit For
            End If
        Next

        ' newloc stays True only when the scan ended at an empty row, and i is that row.
        If newloc = True Then
            'ip не найдено - добавляем записи
            _CashTS(i, 0) = _ip
            _CashTS(i, 1) = _id
            _CashTS(i, 2) = Now.ToString
            _CashTS(i, 3) = 1
        End If

        CashTSLock = locked
        _CashTSWrite = False
    End Function

    ''' <summary>
    ''' Returns True only when the IP's row exists and belongs to _id. It clears just the flag and
    ''' keeps the id and time.
    ''' </summary>
    Public Shared Function CashTSUnlock(ByVal _ip As String, ByVal _id As String) As Boolean
        If _CashTSWrite Then
            Do Until _CashTSWrite = False
            Loop
        End If

        _CashTSWrite = True
        Dim i As Integer = 0
        Dim err As Boolean = False

        For i = 0 To UBound(_CashTS)
            If _CashTS(i, 0) = "" Then
                Exit For
            ElseIf _CashTS(i, 0) = _ip Then
                'ip найден...

                If _CashTS(i, 1) = _id Then
                    'если id - он же - разблокируем ip
                    _CashTS(i, 3) = 0
                    err = True
                End If

                Exit For
            End If
        Next

        CashTSUnlock = err
        _CashTSWrite = False
    End Function

    ''' <summary>
    ''' Like CashTSLock but changes nothing. The caller's own id is never reported as locked, and a
    ''' flag older than 300 seconds counts as free.
    ''' </summary>
    Public Shared Function isCashTSLocked(ByVal _ip As String, ByVal _id As String) As Boolean
        If _CashTSWrite Then
            Do Until _CashTSWrite = False
            Loop
        End If

        _CashTSWrite = True
        Dim i As Integer = 0
        Dim locked As Boolean = False

        For i = 0 To UBound(_CashTS)
            If _CashTS(i, 0) = "" Then
                Exit For
            ElseIf _CashTS(i, 0) = _ip Then
                'ip найден...

                If _CashTS(i, 3) = 1 Then
                    'таблица locked
                    If _CashTS(i, 1) <> _id Then
                        'id - другой
                        If DateDiff(DateInterval.Second, CDate(_CashTS(i, 2)), Now) <= 300 Then
                            'лочка наше всё
                            locked = True
                        End If
                    End If
                End If

                Exit For
            End If
        Next

        isCashTSLocked = locked
        _CashTSWrite = False
    End Function

End Class
