' Runs a small multi-line script and returns the printed results as text. Calculate first fills
' the function-name table and resets the variable stores, then cleans the input and walks it one
' statement at a time. PRINT lines are evaluated and their results collected, while assignments go
' into the parallel BLName and BLValue arrays. 四则运算 evaluates one operator class by calling 四则运算执行
' repeatedly, and 打开括号 resolves parentheses through 解括号. Failures are passed back through the
' shared ERRORTF and ERRORN flags and "ERROR#n" strings.
Imports System
Imports Microsoft.VisualBasic

Partial Public Class Calculator
    '
    '加减乘除乘方运算    
    '
    Private Function 四则运算(ByVal str1 As String, ByVal str2 As String) As Object
        ' Any runtime error jumps to L1, which returns "ERROR#" plus the error number and sets
        ' ERRORN and ERRORTF for the caller.
        On Error GoTo L1
        Dim Strjg As String
        While InStr(str1, "  ") <> 0
            str1 = Replace(str1, "  ", "")
        End While

        str1 = Replace(str1, " ", "")
        ' "[-" is held as "{" during evaluation, and 打开括号 turns "{" back into "[-" at the end.
        str1 = Replace(str1, "[-", "{")

        ' Sign pairs collapse in this order, so "3--+-2" becomes "3++-2", then "3+-2", then "3-2".
        While InStr(str1, "--") <> 0
            str1 = Replace(str1, "--", "+")
        End While

        While InStr(str1, "++") <> 0
            str1 = Replace(str1, "++", "+")
        End While

        While InStr(str1, "+-") <> 0
            str1 = Replace(str1, "+-", "-")
        End While


        While InStr(str1, "-+") <> 0
            str1 = Replace(str1, "-+", "-")
        End While


        ' Exponent signs are hidden as "EA"/"EB" so that "1E-5" is not taken as a subtraction;
        ' 打开括号 restores them.
        str1 = Replace(str1, "E+", "EA")
        str1 = Replace(str1, "E-", "EB")

        ' Booleans become numbers, with TRUE as -1 and FALSE as 0.
        str1 = Replace(str1, "TRUE", "-1")
        str1 = Replace(str1, "FALSE", "0")

        strjg = str1
        If str2 = "+-" Then
            ' An expression with no "+" and no "-" except a single leading minus, such as "-5", is
            ' returned unchanged; Mid from position 2 checks the rest of the text for another
            ' minus.
            If InStr(strjg, "+") = 0 And (InStr(strjg, "-") = 0 Or (InStr(strjg, "-") = 1 And InStr(Mid(Replace(strjg, "E-", "EB"), 2), "-") = 0)) Then GoTo L0
            ' The loop ends only once the text returned by 四则运算执行 holds no "+" or "-".
            While InStr(strjg, "+") <> 0 Or InStr(strjg, "-") <> 0
                strjg = 四则运算执行(strjg, str2)
                ' A failed step returns Nothing and leaves ERRORTF set for the caller.
                If ERRORTF Then Return Nothing
            End While
        ElseIf str2 = "*/" Then
            If InStr(strjg, "*") = 0 And InStr(strjg, "/") = 0 Then GoTo L0
            While InStr(strjg, "*") <> 0 Or InStr(strjg, "/") <> 0
                strjg = 四则运算执行(strjg, str2)
                If ERRORTF Then Return Nothing
            End While
        ElseIf str2 = "比较" Then
            ' The comparison class covers all seven symbols listed here, and the text is skipped
            ' unless at least one of them appears.
            If InStr(strjg, "=") = 0 And InStr(strjg, ">") = 0 And InStr(strjg, "<") = 0 And InStr(strjg, "}") = 0 And InStr(strjg, ":") = 0 And InStr(strjg, ";") = 0 And InStr(strjg, Chr(19)) = 0 Then GoTo L0
            While InStr(strjg, "=") <> 0 Or InStr(strjg, ">") <> 0 Or InStr(strjg, "<") <> 0 Or InStr(strjg, "}") <> 0 Or InStr(strjg, ":") <> 0 Or InStr(strjg, ";") <> 0 Or InStr(strjg, Chr(19)) <> 0
                Lj = True
                strjg = 四则运算执行(strjg, str2)
                If ERRORTF Then Return Nothing
            End While
        Else
            ' Any other str2 is searched for as a literal operator string.
            If InStr(strjg, str2) = 0 Then GoTo L0
            While InStr(strjg, str2) <> 0
                strjg = 四则运算执行(strjg, str2)
                If ERRORTF Then Return Nothing
            End While
        End If
L0:
        Return strjg
' Str puts a space before a non-negative number, so error 5 gives "ERROR# 5".
L1:         四则运算 = "ERROR#" & Str(Err().Number)
        ERRORN = Err().Number
        ERRORTF = True
    End Function
    '
    '括号处理
    '
    Private Function 打开括号(ByVal str1 As String) As Object
        On Error GoTo L0
        Dim Strjg As String
        ' Spaces are collapsed as in 四则运算, and MOD becomes "%" before sign cleanup.
        While InStr(str1, "  ") <> 0
            str1 = Replace(str1, "  ", "")
        End While
        str1 = Replace(str1, "MOD", "%")
        Strjg = str1

        Strjg = Replace(Strjg, "--", "+")

        ' Backtick pairs are removed here and again in the loop below, once the sign pairs are
        ' gone.
        Strjg = Replace(Strjg, "``", "")

        Strjg = Replace(Strjg, "++", "+")


        While InStr(Strjg, "+-") <> 0
            Strjg = Replace(Strjg, "+-", "-")
        End While


        While InStr(Strjg, "-+") <> 0
            Strjg = Replace(Strjg, "-+", "-")
        End While

        While InStr(Strjg, "``") <> 0
            Strjg = Replace(Strjg, "``", "")
        End While

        ' 解括号 runs while any ")" remains. On failure, the space that Str adds is stripped from the
        ' error text.
        While InStr(Strjg, ")") <> 0
            Strjg = 解括号(Strjg)
            If ERRORTF Then
                打开括号 = Replace("ERROR#" & Str(ERRORN), " ", "")
                ERRORTF = True
                Return 打开括号
            End If
        End While
        ' A "(" still present after every ")" is gone means the parentheses were unbalanced, which
        ' gives error 2.
        If InStrRev(Strjg, "(") <> 0 Then
            ERRORN = 2
            打开括号 = Replace("ERROR#" & Str(ERRORN), " ", "")
            ERRORTF = True
            Return 打开括号
        End If
        ' Undoes the markers set by 四则运算, then drops square brackets entirely.
        Strjg = Replace(Strjg, "EA", "E+")
        Strjg = Replace(Strjg, "EB", "E-")
        Strjg = Replace(Strjg, "{", "[-")
        Strjg = Replace(Strjg, "[", "")
        Strjg = Replace(Strjg, "]", "")
        打开括号 = Strjg
        ' A surviving Chr(14) sets error 3, but the text is still returned.
        If InStr(打开括号, Chr(14)) Then
            ERRORTF = True
            ERRORN = 3
            Return 打开括号
        End If
        Return 打开括号

L0:
        打开括号 = "ERROR#" & Str(Err().Number)
        ERRORTF = True
        Return 打开括号
    End Function
    '
    '处理函数
    '
    Private Sub HSSTRCSH()


        ' Slots are filled from the longest name to the shortest, so a name such as INSTRREV comes
        ' before INSTR, which it contains. Index 0 is never set.
        FunStr(1) = "FORMATDATETIME"
        FunStr(2) = "FORMATCURRENCY"
        FunStr(3) = "FORMATPERCENT"
        FunStr(4) = "FORMATNUMBER"
        FunStr(5) = "WEEKDAYNAME"
        FunStr(6) = "STRREVERSE"
        FunStr(7) = "DATESERIAL"
        FunStr(8) = "TIMESERIAL"

        ' When Professional is False, these slots are not assigned here and keep whatever they
        ' already held.
        If Professional = True Then FunStr(9) = "HARCCOSEC"
        If Professional = True Then FunStr(10) = "HARCCOTAN"

        FunStr(11) = "PARTITION"
        FunStr(12) = "DATEVALUE"
        FunStr(13) = "MONTHNAME"
        FunStr(14) = "TIMEVALUE"
        FunStr(15) = "ISNUMERIC"
        If Professional = True Then FunStr(16) = "ARCCOSEC"
        If Professional = True Then FunStr(17) = "ARCCOTAN"

        FunStr(18) = "INSTRREV"
        FunStr(19) = "DATEDIFF"
        FunStr(20) = "DATEPART"
        FunStr(21) = "INPUTBOX"

        If Professional = True Then FunStr(22) = "HARCSIN"
        If Professional = True Then FunStr(23) = "HARCCOS"
        If Professional = True Then FunStr(24) = "HARCTAN"
        If Professional = True Then FunStr(25) = "HARCSEC"

        FunStr(26) = "QBCOLOR"
        If Professional = True Then FunStr(27) = "AVERAGE"
        FunStr(28) = "REPLACE"
        FunStr(29) = "STRCOMP"
        FunStr(30) = "DATEADD"
        FunStr(31) = "WEEKDAY"


        If Professional = True Then FunStr(32) = "HCOTAN"

        If Professional = True Then FunStr(33) = "COUNTA"
        If Professional = True Then FunStr(34) = "STDEVP"

        FunStr(35) = "FORMAT"

        If Professional = True Then FunStr(36) = "ARCCOS"


        FunStr(37) = "SWITCH"
        FunStr(38) = "STRING"

        If Professional = True Then FunStr(39) = "HCOSEC"
        If Professional = True Then FunStr(40) = "ARCSEC"

        FunStr(41) = "MINUTE"
        FunStr(42) = "SECOND"
        FunStr(43) = "CHOOSE"
        FunStr(44) = "MSGBOX"
        FunStr(45) = "ISDATE"

        If Professional = True Then FunStr(46) = "ARCSIN"
        If Professional = True Then FunStr(47) = "STDEV"

        FunStr(48) = "INSTR"
        FunStr(49) = "LCASE"
        FunStr(50) = "UCASE"
        FunStr(51) = "RIGHT"
        FunStr(52) = "LTRIM"
        FunStr(53) = "RTRIM"
        FunStr(54) = "SPACE"

        If Professional = True Then FunStr(55) = "COTAN"


        FunStr(56) = "ROUND"
        FunStr(57) = "MONTH"
        FunStr(58) = "TIMER"

        If Professional = True Then FunStr(59) = "COSEC"
        If Professional = True Then FunStr(60) = "COUNT"


        FunStr(61) = "TRIM"

        If Professional = True Then FunStr(62) = "HTAN"
        If Professional = True Then FunStr(63) = "HSEC"


        FunStr(64) = "DATE"
        FunStr(65) = "HOUR"

        If Professional = True Then FunStr(66) = "VARP"

        FunStr(67) = "TIME"
        FunStr(68) = "LEFT"
        FunStr(69) = "YEAR"
        FunStr(70) = "IPMT"
        FunStr(71) = "MIRR"
        FunStr(72) = "NPER"
        FunStr(73) = "PPMT"
        FunStr(74) = "RATE"

        If Professional = True Then FunStr(75) = "HSIN"
        If Professional = True Then FunStr(76) = "HCOS"

        FunStr(77) = "DAY"
        FunStr(78) = "ABS"
        FunStr(79) = "OCT"

        If Professional = True Then FunStr(80) = "VAR"

        FunStr(81) = "HEX"

        If Professional = True Then FunStr(82) = "SEC"

        FunStr(83) = "NOW"

        If Professional = True Then FunStr(84) = "MAX"

        FunStr(85) = "ASC"
        FunStr(86) = "RND"
        FunStr(87) = "FIX"
        FunStr(88) = "CHR"
        FunStr(89) = "SIN"
        FunStr(90) = "SQR"
        FunStr(91) = "TAN"
        FunStr(92) = "DDB"
        FunStr(93) = "LOG"
        FunStr(94) = "EXP"
        FunStr(95) = "IRR"
        FunStr(96) = "MID"
        FunStr(97) = "COS"
        FunStr(98) = "NPV"
        FunStr(99) = "PMT"

        If Professional = True Then FunStr(100) = "ATN"

        FunStr(101) = "RGB"
        FunStr(102) = "SLN"
        FunStr(103) = "SYD"

        If Professional = True Then FunStr(104) = "MIN"

        FunStr(105) = "IIF"
        FunStr(106) = "INT"
        FunStr(107) = "SGN"
        FunStr(108) = "LEN"
        FunStr(109) = "STR"
        FunStr(110) = "VAL"
        FunStr(111) = "FV"
        FunStr(112) = "PV"

    End Sub
    '
    '命令行
    '
    Public Function Calculate(ByVal X As String) As String
        Dim i, j, k As Integer
        Dim s1, s2 As String
        Dim Pr1, Pr2 As String
        Dim BLNBZ As Boolean
        Dim BLNo As Integer
        Dim BLNameM As Object
        '命令行
        HSSTRCSH()

        ' Each call starts with no variables. Names are stored from index 1, and slot 0 is never
        ' written by assignments.
        StrN = -1
        DateN = -1
        NumberN = -1




        BLN = 0
        ReDim StrV(0)
        ReDim DateV(0)
        ReDim NumberV(0)
        ReDim BLValue(0)
        ReDim BLName(0)

        ' Text that is already an error string is returned as it is.
        If Mid(X, 1, 6) = "ERROR#" Then Calculate = X : GoTo L1

        ' X and 数据提取B get the same rewrites below so that their line offsets stay aligned; Pr2 is
        ' cut from 数据提取B using X's offset j.
        X = 数据提取(X, 0)
        '全部转换成大写
        X = UCase(X)
        '& 转换成 Chr(20)
        X = Replace(X, "&", Chr(20))
        X = Replace(X, Chr(-23646), """")
        X = Replace(X, "，", ",")
        ' Full-width commas are first made ASCII, and then every comma becomes "@".
        X = Replace(X, ",", "@")


        数据提取B = UCase(数据提取B)
        '& 转换成 Chr(20)
        数据提取B = Replace(数据提取B, "&", Chr(20))
        数据提取B = Replace(数据提取B, Chr(-23646), """")
        数据提取B = Replace(数据提取B, "，", ",")
        数据提取B = Replace(数据提取B, ",", "@")

        ' Removes text from a ' up to the line break in both strings. For example, "A=1 'x" +
        ' vbCrLf + "PRINT A" loses "'x". Replace removes every copy of that text.
        While InStr(X, "'") <> 0
            j = InStr(X, "'")
            k = InStr(j, X, vbCrLf)
            If k = 0 Then k = Len(X) + 1
            s2 = Mid(X, j, k - j)
            X = Replace(X, s2, "")
            数据提取B = Replace(数据提取B, s2, "")
        End While
        ' ":" splits statements and " _" joins continued lines. The trailing vbCrLf lets the loop
        ' reach the last statement.
        X = Replace(X, ":", vbCrLf)
        X = Replace(X, " _" & vbCrLf, "")

        X = X & vbCrLf
        数据提取B = Replace(数据提取B, ":", vbCrLf)
        数据提取B = Replace(数据提取B, " _" & vbCrLf, "")
        数据提取B = 数据提取B & vbCrLf
        Pr1 = ""
        Calculate = ""
        语句号 = 0
        While InStr(X, vbCrLf) <> 0
            j = InStr(X, vbCrLf)


            '当前行
            Pr1 = Trim(Mid(X, 1, j - 1))
            Pr2 = Trim(Mid(数据提取B, 1, j - 1))
            If Pr1 = "" Then GoTo L0


            语句号 = 语句号 + 1
            ' Errors are reported as "ERROR#n,statement number", and the loop stops at the first
            ' error.
            If InStr(Pr2, "?") <> 0 Or InStr(Pr2, "$") <> 0 Or InStr(Pr2, "€") <> 0 Then Calculate = "ERROR#3" & "," & Trim(语句号) : Exit While

            '曾加
            If InStr(Pr1, "=") = 0 And InStr(Pr1, "PRINT ") = 0 Then Pr1 = "PRINT " & Pr1
            If InStr(Pr1, "PRINT ") = 1 Then
                ' Mid from 6 keeps everything after "PRINT", including the space.
                s1 = 最终处理(CalculateLineB(标识附还原(Mid(Pr1, 6))))

                If InStr(s2, "(") <> 0 Then s2 = "ERROR#2"
                If Mid(s1, 1, 6) = "ERROR#" Then Calculate = s1 & "," & Trim(语句号) : Exit While
                ' Each result is followed by vbCrLf, and the last one is trimmed at the end.
                Calculate = Calculate & s1 & vbCrLf
            ElseIf InStr(Pr1, "=") <> 0 Then
                ' The name is the text before the first "=", and everything after it is evaluated.
                s1 = Trim(Mid(Pr1, 1, InStr(Pr1, "=") - 1))
                ' Together these ranges and the backtick check reject every ASCII character except
                ' letters, digits and underscore (code 95). Codes above 128 are not checked here.
                For i = 0 To 47          '检查变量名是否合法
                    If InStr(s1, Chr(i)) <> 0 Then Calculate = "ERROR#15" & "," & Trim(语句号) : Exit While
                Next
                For i = 58 To 64        '检查变量名是否合法
                    If InStr(s1, Chr(i)) <> 0 Then Calculate = "ERROR#15" & "," & Trim(语句号) : Exit While
                Next

                For i = 91 To 94        '检查变量名是否合法
                    If InStr(s1, Chr(i)) <> 0 Then Calculate = "ERROR#15" & "," & Trim(语句号) : Exit While
                Next

                If InStr(s1, "`") <> 0 Then Calculate = "ERROR#15" & "," & Trim(语句号) : Exit While


                For i = 123 To 128      '检查变量名是否合法
                    If InStr(s1, Chr(i)) <> 0 Then Calculate = "ERROR#15" & "," & Trim(语句号) : Exit While
                Next

                ' If the first character is a digit or underscore, removing it leaves "", so "1A"
                ' fails and "A1" passes.
                BLNameM = Mid(s1, 1, 1)
                For i = 48 To 57
                    BLNameM = Replace(BLNameM, Chr(i), "")
                Next
                BLNameM = Replace(BLNameM, "_", "")
                If BLNameM = "" Then Calculate = "ERROR#15" & "," & Trim(语句号) : Exit While

                If Len(s1) > BLMax Then Calculate = "ERROR#16" & "," & Trim(语句号) : Exit While

                If 变量名合法性检查(s1) = False Then Calculate = "ERROR#15" & "," & Trim(语句号) : Exit While

                ' A "(" left in the result means parentheses were not resolved and is reported as
                ' error 2.
                s2 = CalculateLineB(标识附还原(Mid(Pr1, InStr(Pr1, "=") + 1)))
                If InStr(s2, "(") <> 0 Then s2 = "ERROR#2"
                If Mid(s2, 1, 6) = "ERROR#" Then Calculate = Replace(s2, vbCrLf, "") & "," & Trim(语句号) : Exit While
                BLNBZ = False
                ' Searches the existing names. A match is overwritten; otherwise both arrays grow
                ' together by one, so the first assignment "A=5" gives BLN=1 and BLName(1)="A".
                If BLN > 0 Then
                    For i = 0 To BLN
                        If BLName(i) = s1 Then BLNBZ = True : BLNo = i
                    Next
                End If
                If BLNBZ = True Then
                    BLValue(BLNo) = s2
                Else

                    BLN = BLN + 1
                    ReDim Preserve BLValue(BLN)
                    ReDim Preserve BLName(BLN)
                    BLName(BLN) = s1
                    BLValue(BLN) = s2
                End If


            Else
                ' This is reached when "PRINT " appears somewhere other than the start and there
                ' is no "=", for example "X PRINT Y", which gives error 17.
                If Pr1 <> "" Then Calculate = "ERROR#17" & "," & Trim(语句号) : Exit While
            End If
L0:
            ' Skips the statement and its two-character line break in both strings.
            X = Mid(X, j + 2)
            数据提取B = Mid(数据提取B, j + 2)
        End While

L1:
        X = Calculate
        ' Drops the final vbCrLf, so "5" + vbCrLf (length 3, break at 2) becomes "5". An empty
        ' result makes InStrRev return 0 and is left unchanged.
        If InStrRev(X, vbCrLf) = Len(X) - 1 Then X = Mid(X, 1, Len(X) - 2)
        Return X
    End Function
End Class
