' Evaluates one line of calculator input given as text. CalculateLine resets the literal tables
' and runs 数据提取. 数据还原 later looks for markers made of an index followed by €, $ or ?, and puts the
' matching NumberV, StrV and DateV values back in their place. CalculateLine also normalizes the
' text, strips comments and recodes function names, then passes the text to CalculateLineB.
' CalculateLineB checks that only known tokens remain and rewrites constants and operators as
' single-character codes before calling 打开括号. 最终处理 then turns error state into ERROR# text and
' restores the literals. StrN, DateN, NumberN, ERRORN, ERRORTF and Lj are class state shared by
' these routines.
Option Strict Off
Option Explicit On
Partial Public Class Calculator
#Region "计算式处理"
    Function CalculateLine(ByVal X As String) As String
        '计算式处理
        '-----中间值
        StrN = -1
        DateN = -1
        NumberN = -1
        ReDim StrV(0)
        ReDim DateV(0)
        ReDim NumberV(0)
        HSSTRCSH()
        X = 数据提取(X, 0)
        ' Any ?, $ or € in 数据提取B rejects the line with ERROR#3; these are the same characters 数据还原
        ' treats as literal markers.
        If InStr(数据提取B, "?") <> 0 Or InStr(数据提取B, "$") <> 0 Or InStr(数据提取B, "€") <> 0 Then
            Return "ERROR#3"
        End If
        X = UCase(X)
        ' A typed & becomes Chr(20) so it cannot be confused with the & that later encodes AND;
        ' the validity scan treats Chr(20) as an operator.
        X = Replace(X, "&", Chr(20)) '考虑XSL的参数传递问题 
        X = Replace(X, Chr(-23646), """")
        X = Replace(X, "，", ",")
        ' Full-width commas are folded first, then every comma becomes @, which 最终处理 turns back
        ' into a comma.
        X = Replace(X, ",", "@")
        '-----去注释'
        Dim j1 As Integer
        Dim ZX2 As String
        Dim ZX1 As Integer
        Dim ZX3 As Integer
        ' Each pass cuts from an apostrophe to the next CrLf or to the end, for example "1+2 'sum"
        ' becomes "1+2 ". Replace drops every copy of that text, and each pass removes at least
        ' one apostrophe, so the loop ends.
        While InStr(X, "'") <> 0
            ZX1 = InStr(X, "'")
            ZX3 = InStr(ZX1, X, vbCrLf)
            If ZX3 = 0 Then
                ZX3 = Len(X) + 1
            End If
            ZX2 = Mid(X, ZX1, ZX3 - ZX1)
            X = Replace(X, ZX2, "")
        End While
        For j1 = 0 To FunMax
            ' Function names get their NTN form, which is lowercase, so the later uppercase
            ' keyword and E substitutions cannot alter them.
            If InStr(X, FunStr(j1)) <> 0 Then
                X = Replace(X, FunStr(j1), NTN(FunStr(j1)))
            End If
        Next
        Return 最终处理(CalculateLineB(X))
    End Function
    Private Function CalculateLineB(ByVal X As String) As String
        ' When ERRORN is already 9999 the text passes through unchanged, and 最终处理 maps 9999 to 13.
        If ERRORN = 9999 Then
        Else
            If Mid(X, 1, 6) = "ERROR#" Then
                Return X
            End If
            X = "( " & X & " )"
            '----除回车,换行符
            X = Replace(X, vbCr, "")
            X = Replace(X, vbLf, "")
            '-----
            Lj = False
            ERRORTF = False
            ERRORN = 0
            Dim ZX As Object
            ' ZX is a scratch copy used only for checking; dropping the markers leaves each
            ' literal as its digit index, so it is checked like a number.
            ZX = X
            ZX = Replace(ZX, "$", "")
            ZX = Replace(ZX, "?", "")
            ZX = Replace(ZX, "€", "") '代表一段数字
            ZX = Replace(ZX, "&", Chr(20))   '考虑XSL的参数传递问题 
            '考虑逻辑运算
            If X = "TRUE" Then
                Return "-1"
            End If
            If X = "FALSE" Then
                Return "0"
            End If
            If InStr(X, "NOT") <> 0 _
                Or InStr(X, "TRUE") <> 0 _
                Or InStr(X, "FALSE") <> 0 Then
                Lj = True
            End If
            '------表达式完整性检查---------
            X = Replace(X, ",", "")
            ' Brackets with only spaces inside mean an empty expression, which gives ERROR#7.
            If Replace(ZX, " ", "") = "()" Then
                Return "ERROR#7"
            End If
            If Len(X) = 0 Then
                ERRORN = 4
                X = Replace("ERROR#" & Str(ERRORN), " ", "")
            Else
                '函数名检查
                ZX = 函数名替换2(ZX)
                '--@ < >换为空格
                ZX = Replace(ZX, "@", "  ")
                ' Operators and brackets become double spaces, and each digit becomes 0 plus two
                ' spaces, so keywords stand between spaces and the " AND "-style removals match
                ' only whole words. Example: "( 2*X )" leaves "X" after all removals and gives
                ' ERROR#3.
                ZX = Replace(ZX, "<", "  ")
                ZX = Replace(ZX, ">", "  ")
                ZX = Replace(ZX, "+", "  +  ")
                ZX = Replace(ZX, "-", "  -  ")
                ZX = Replace(ZX, "*", "  ")
                ZX = Replace(ZX, "/", "  ")
                ZX = Replace(ZX, "=", "  ")
                ZX = Replace(ZX, Chr(20), "  ")
                ZX = Replace(ZX, Chr(19), "  ")
                ZX = Replace(ZX, "%", "  ")
                ZX = Replace(ZX, "^", "  ")
                ZX = Replace(ZX, "\", "  ")
                ZX = Replace(ZX, "(", "  ")
                ZX = Replace(ZX, ")", "  ")
                ZX = Replace(ZX, "1", "0  ")
                ZX = Replace(ZX, "2", "0  ")
                ZX = Replace(ZX, "3", "0  ")
                ZX = Replace(ZX, "4", "0  ")
                ZX = Replace(ZX, "5", "0  ")
                ZX = Replace(ZX, "6", "0  ")
                ZX = Replace(ZX, "7", "0  ")
                ZX = Replace(ZX, "8", "0  ")
                ZX = Replace(ZX, "9", "0  ")
                ZX = Replace(ZX, "NOT ", "NOT  ")
                ZX = Replace(ZX, " TRUE ", "")
                ZX = Replace(ZX, " FALSE ", "")
                ZX = Replace(ZX, " NOT ", "")
                ZX = Replace(ZX, " AND ", "")
                ZX = Replace(ZX, " XOR ", "")
                ZX = Replace(ZX, " OR", "")
                ZX = Replace(ZX, " LIKE ", "")
                ZX = Replace(ZX, " MOD ", "")
                ZX = Replace(ZX, " PI ", "")
                ZX = Replace(ZX, "0", " ") '数字重新别换
                '数字内常数e
                ZX = Replace(ZX, "E+", "")
                ZX = Replace(ZX, "E-", "")
                ZX = Replace(ZX, " E ", "")
                ZX = Replace(ZX, "+", "")
                ZX = Replace(ZX, "-", "")
                ZX = Replace(ZX, " ", "")
                ZX = Replace(ZX, ".", "")
                ' Any leftover text is an unrecognized token.
                If Len(ZX) <> 0 Then
                    ERRORN = 3
                    X = Replace("ERROR#" & Str(ERRORN), " ", "")
                Else
                    '---替换常数和运算符
                    X = Replace(X, "PI", "3.1415926535897932")
                    ' XOR is replaced before OR; otherwise the OR inside XOR would turn it into
                    ' "X|".
                    X = Replace(X, "TRUE", "-1")
                    X = Replace(X, "FALSE", "0")
                    X = Replace(X, "NOT", "`")
                    X = Replace(X, "AND", "&")
                    X = Replace(X, "XOR", "!")
                    X = Replace(X, "OR", "|")
                    X = Replace(X, "LIKE", Chr(19))
                    X = Replace(X, " ", "")
                    ' A digit followed by (E)+ or (E)- is scientific notation and becomes EA or
                    ' EB, and any remaining (E) is Euler's number. For example "1.5E+3" becomes
                    ' "1.5EA3", while "E*2" becomes "2.71828182845905*2".
                    X = Replace(X, "E", "(E)")

                    X = Replace(X, "1(E)+", "1EA")
                    X = Replace(X, "2(E)+", "2EA")
                    X = Replace(X, "3(E)+", "3EA")
                    X = Replace(X, "4(E)+", "4EA")
                    X = Replace(X, "5(E)+", "5EA")
                    X = Replace(X, "6(E)+", "6EA")
                    X = Replace(X, "7(E)+", "7EA")
                    X = Replace(X, "8(E)+", "8EA")
                    X = Replace(X, "9(E)+", "9EA")
                    X = Replace(X, "0(E)+", "0EA")
                    X = Replace(X, "(E)(E)+", "(E)EA")
                    X = Replace(X, "1(E)-", "1EB")
                    X = Replace(X, "2(E)-", "2EB")
                    X = Replace(X, "3(E)-", "3EB")
                    X = Replace(X, "4(E)-", "4EB")
                    X = Replace(X, "5(E)-", "5EB")
                    X = Replace(X, "6(E)-", "6EB")
                    X = Replace(X, "7(E)-", "7EB")
                    X = Replace(X, "8(E)-", "8EB")
                    X = Replace(X, "9(E)-", "9EB")
                    X = Replace(X, "0(E)-", "0EB")
                    X = Replace(X, "(E)(E)-", "(E)EB")

                    X = Replace(X, "(E)", "2.71828182845905")
                    Dim K1 As String
                    K1 = X
                    ' Every EA and EB must be followed by a digit, so "1E+(2)" becomes "1EA(2)"
                    ' and gives ERROR#4.
                    While InStr(K1, "EA") <> 0
                        If Not IsNumeric(Mid(K1, InStr(K1, "EA") + 2, 1)) Then
                            Return "ERROR#4"
                        End If
                        K1 = Mid(K1, InStr(K1, "EA") + 2)
                    End While
                    K1 = X
                    While InStr(K1, "EB") <> 0
                        If Not IsNumeric(Mid(K1, InStr(K1, "EB") + 2, 1)) Then
                            Return "ERROR#4"
                        End If
                        K1 = Mid(K1, InStr(K1, "EB") + 2)
                    End While
                    ' <> is coded first so its < is not taken by <=, and =< is folded into <=
                    ' before <= becomes ;.
                    X = Replace(X, "<>", "}")
                    X = Replace(X, ">=", ":")
                    X = Replace(X, "=<", "<=")
                    X = Replace(X, "<=", ";")
                    While InStr(X, "  ") <> 0
                        X = Replace(X, "  ", "")
                    End While
                    If 日期字符串连续错误检验(X) = True Then
                        Return "ERROR#4"
                    End If
                    '------展开括号------
                    X = 打开括号(X)
                End If
            End If
        End If
        Return X
    End Function
    Private Function 最终处理(ByVal X As String) As String
        ' The bracket strip turns { into a minus sign, for example "{5]" becomes "[-5]" and then
        ' "-5".
        X = Replace(X, "{", "[-")
        X = Replace(X, "[", "")
        X = Replace(X, "]", "")
        ' The mapped number is shown only when ERRORTF is set. Because 13 becomes 8 before 9999
        ' becomes 13, a 9999 ends as 13 and not 8.
        If ERRORN = 0 Then ERRORN = 4
        If ERRORN = 13 Then ERRORN = 8
        If ERRORN = 9999 Then ERRORN = 13
        If ERRORTF Then X = "ERROR#" + Trim(Str(ERRORN))
        X = Replace(X, " ", "")
        X = Replace(X, "@", ",")
        X = 数据还原(X)
        If Lj And Replace(X, " ", "") = "-1" Then
            X = "True"
        End If
        If Lj And Replace(X, " ", "") = "0" Then
            X = "False"
        End If
        Return X
    End Function
#End Region
#Region "小函数"
    ''' <summary>
    ''' For example, if NameLenMax were 6, "SIN" would become "sin" plus three Chr(14). Longer names
    ''' set ERRORTF and ERRORN 14, and the function returns Nothing.
    ''' </summary>
    Private Function NTN(ByVal N As String) As String
        '名称转变，单位值为NameLenMax,全为小写。。
        '最大长度为NameLenMax
        If Len(N) <= NameLenMax Then
            NTN = N + New String(Chr(14), NameLenMax - Len(N))
            NTN = LCase(NTN)
        Else
            ERRORTF = True
            ERRORN = 14
        End If
    End Function
#End Region
#Region "函数名替换"
    Private Function 数据还原(ByVal A) As Object
        Dim X As Object
        X = A
        Dim j1 As Object
        ' Indices run from highest down because "1€" is also the tail of "11€"; replacing index 1
        ' first would leave "1" followed by value 1. The loop stops once no € remains.
        For j1 = NumberN To 0 Step -1
            If InStr(CStr(X), Trim(Str(j1)) + "€") Then
                ' Str puts a leading space before non-negative numbers, and this space stays
                ' because spaces were already stripped.
                X = Replace(CStr(X), Trim(Str(j1)) + "€", Str(NumberV(j1)))
            End If
            If InStr(CStr(X), "€") = 0 Then
                Exit For
            End If
        Next
        For j1 = StrN To 0 Step -1
            If InStr(CStr(X), Trim(Str(j1)) + "$") Then
                ' Strings are restored inside double quotes, and dates below inside # signs using
                ' Format with an empty pattern.
                X = Replace(CStr(X), Trim(Str(j1)) + "$", """" + StrV(j1) + """")
            End If
            If InStr(CStr(X), "$") = 0 Then
                Exit For
            End If
        Next
        For j1 = DateN To 0 Step -1
            If InStr(CStr(X), Trim(Str(j1)) + "?") Then
                X = Replace(CStr(X), Trim(Str(j1)) + "?", "#" + Format(DateV(j1), "") + "#")
            End If
            If InStr(CStr(X), "?") = 0 Then
                Exit For
            End If
        Next
        Return X
    End Function
#End Region
End Class
