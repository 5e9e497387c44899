' Resolves the innermost bracket of an encoded expression string on each call and returns the
' string with that bracket replaced. The bracket text goes through a fixed chain of 四则运算 passes,
' one operator class at a time. If a fixed-width function name stands just before the "(", the
' result is then split on "@" into arguments and handed to that function. Intermediate values live
' in the shared tables NumberV, StrV and DateV, written in the text as an index followed by "€",
' "$" or "?", and NumberN, StrN and DateN grow with each stored value. Failures are reported
' through the shared ERRORTF and ERRORN fields, and Option Strict Off permits the late-bound
' conversions of Object and String values used throughout.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Math

Partial Public Class Calculator

    ''' <summary>
    ''' Takes the whole expression and picks the first ")" and the last "(" before it, so the chosen
    ''' pair never encloses another bracket. The result is the spliced expression, a rewritten
    ''' bracket when a backtick operator is found, "ERROR#" text for a caught runtime error, or
    ''' Nothing when a check or pass sets ERRORTF and the method exits before assigning a result.
    ''' </summary>
    Private Function 解括号(ByVal str1 As String) As Object
        JD = JD + 1
        If JD = 5 Then
            JD = 0
        End If
        ' Installed after the JD update, so every runtime error from here on ends up in the
        ' handler at the bottom.
        On Error GoTo ErrorHandler
        ' tempI and tempI1 first hold the ")" and "(" positions, and the final splice still relies
        ' on them; tempI2 is reused later as the count of "@" separators.
        Dim I, tempI, tempI1, tempI2, Temp As Integer
        Dim tempstr, Fname, str2, Stemp1 As String
        Dim Xtemp, Stemp As Object
        Dim tempI3 As Integer
        Dim s1 As Double
        Dim HSName As String = ""
        ' For "2*(3+(4))" the first ")" is at 8 and the last "(" before it is at 6, which selects
        ' "(4)" and gives str2 = "4".
        tempI = InStr(str1, ")")
        tempstr = Mid(str1, 1, tempI)
        tempI1 = InStrRev(tempstr, "(")
        ' A missing ")" makes tempI 0, so tempstr is empty and this check fires as well. Str(1)
        ' keeps a leading space, so the result is "ERROR# 1".
        If tempI1 = 0 Then
            ERRORN = 1
            Fname = "ERROR#" & Str(ERRORN)
            ERRORTF = True
            解括号 = Fname
            Exit Function
        End If
        str2 = Mid(str1, tempI1 + 1, tempI - tempI1 - 1)
        ' Each InStrRev returns 0 when its pair is absent, so the sum is nonzero exactly when some
        ' operator character is directly followed by a backtick.
        tempI2 = InStrRev(str2, "^`") + InStrRev(str2, "*`") + InStrRev(str2, "/`") + InStrRev(str2, "\`") + InStrRev(str2, "%`") + InStrRev(str2, "+`") + InStrRev(str2, "-`") + InStrRev(str2, "=`") + InStrRev(str2, ">`") + InStrRev(str2, "<`") + InStrRev(str2, ":`") + InStrRev(str2, ";`")
        If tempI2 <> 0 Then
            tempI = InStrRev(str2, "`")
            tempI1 = InStrRev(str2, "&")
            tempI2 = InStrRev(str2, "!")
            tempI3 = InStrRev(str2, "|")
            Temp = Len(str2) + 1
            If tempI1 < Temp And tempI1 > tempI Then Temp = tempI1
            If tempI2 < Temp And tempI2 > tempI Then Temp = tempI2
            If tempI3 < Temp And tempI3 > tempI Then Temp = tempI3
            ' For "1+`2&3" the backtick is at 3 and "&" at 5, giving "1+(`2)&3", which is then
            ' wrapped as "(1+(`2)&3)". Only this bracket text is returned; the parts of str1
            ' around it are not included.
            If Temp > tempI Then
                解括号 = Mid(str2, 1, tempI - 1) & "(`" & Mid(str2, tempI + 1, Temp - tempI - 1) & ")" & Mid(str2, Temp)
            Else
                解括号 = Mid(str2, 1, tempI - 1) & "(`" & Mid(str2, tempI + 1) & ")"
            End If
            解括号 = "(" & 解括号 & ")"
            Exit Function
        Else
            str2 = 四则运算(str2, ChrW(20))
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, "^")
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, "*/")
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, "\")
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, "%")
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, "+-")
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, "比较")
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, "`")
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, "&")
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, ChrW(20))
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, "|")
            If ERRORTF Then
                Exit Function
            End If
            str2 = 四则运算(str2, "!")
            If ERRORTF Then
                Exit Function
            End If

            ' Reverses the markers written at the end of this method. "{" stands for "[-", so an
            ' earlier negative result gets its leading minus back, and the "[" and "]" that
            ' wrapped earlier results are then dropped.
            str2 = Replace(str2, "{", "[-")
            str2 = Replace(str2, "[", "")
            str2 = Replace(str2, "]", "")
            ' The passes above work on the EA/EB form, which keeps the sign inside exponent
            ' notation apart from the "+" and "-" operators. IsNumeric and the number table need
            ' the real "E+"/"E-" form.
            str2 = Replace(str2, "EA", "E+")
            str2 = Replace(str2, "EB", "E-")

            HS = False
            ' A function name takes exactly NameLenMax characters just before the "(". With
            ' NameLenMax 6 and "(" at 10, characters 4 to 9 are read. A "(" too near the start
            ' means there is no name. In a single-line If the Else covers both statements after
            ' it.
            If tempI1 > NameLenMax Then HSName = Mid(str1, tempI1 - NameLenMax, NameLenMax) Else HSName = "" : HS = False

            ' "@" separates arguments, so it only makes sense after a name. This sets the error
            ' flag but does not exit here.
            If HSName = "" And InStr(str2, "@") <> 0 Then
                ERRORTF = True
                ERRORN = 4
            End If

            ' Only these names may be called with empty brackets. For any other name, and for a
            ' plain bracket, "()" is error 10.
            If HSName <> NTN("TIME") And HSName <> NTN("TIMER") And HSName <> NTN("RND") And HSName <> NTN("NOW") And HSName <> NTN("DATE") And HSName <> NTN("COUNTA") And HSName <> NTN("COUNT") Then
                If str2 = "" Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
            End If
            ' tempI2 ends as the number of separators, so M gets one slot per argument: "1@2@3"
            ' gives tempI2 = 2 and three pieces.
            tempI2 = 0
            Stemp1 = str2
            Do While InStr(Stemp1, "@") <> 0
                Stemp1 = Mid(Stemp1, InStr(Stemp1, "@") + 1)
                tempI2 = tempI2 + 1
            Loop
            ReDim M(tempI2)
            Stemp1 = str2
            For I = 0 To tempI2
                If InStr(Stemp1, "@") = 0 Then
                    M(I) = Stemp1
                Else
                    M(I) = Mid(Stemp1, 1, InStr(Stemp1, "@") - 1)
                End If
                ' When no "@" is left, InStr is 0 and Mid from position 1 keeps the whole piece,
                ' so Stemp1 ends up holding the last argument.
                Stemp1 = Mid(Stemp1, InStr(Stemp1, "@") + 1)
                ' A numeric piece that has no table suffix yet is stored in NumberV and replaced
                ' by Str(NumberN) & "€". Str keeps a leading space for positive numbers, so slot 7
                ' becomes " 7€".
                If InStr(M(I), "$") = 0 And InStr(M(I), "?") = 0 And InStr(M(I), "€") = 0 And IsNumeric(M(I)) Then
                    NumberN = NumberN + 1
                    ReDim Preserve NumberV(NumberN)
                    NumberV(NumberN) = M(I)
                    M(I) = Str(NumberN) & "€"
                End If
            Next
            If HSName <> "" Then
                Do While InStr(Stemp1, "@") <> 0
                    Stemp1 = Mid(Stemp1, InStr(Stemp1, "@") + 1)
                    tempI2 = tempI2 + 1
                Loop
                ' M is rebuilt from the raw str2, so the function cases below read the original
                ' argument text rather than the tokens made above.
                ReDim M(tempI2)
                Stemp1 = str2
                For I = 0 To tempI2
                    If InStr(Stemp1, "@") = 0 Then
                        M(I) = Stemp1
                    Else
                        M(I) = Mid(Stemp1, 1, InStr(Stemp1, "@") - 1)
                    End If
                    Stemp1 = Mid(Stemp1, InStr(Stemp1, "@") + 1)
                Next
                ' Stemp starts as the first argument, and it is the result for names whose case
                ' does not replace it.
                Stemp = M(0)
                Select Case HSName
                    Case NTN("MSGBOX")
                        HS = True
                        ' Accepts up to three arguments. An empty last argument is error 14, and
                        ' an empty middle one becomes "0" when a third is present.
                        If tempI2 > 2 Then ERRORTF = True : ERRORN = 5 : Exit Function
                        If M(tempI2) = "" Then ERRORTF = True : ERRORN = 14 : Exit Function
                        If tempI2 > 1 Then If M(1) = "" Then M(1) = "0"

                        ' 解括号辅助 runs on each argument index before the MsgBox call reads M.
                        For I = 0 To tempI2
                            解括号辅助(I)
                        Next
                        If tempI2 = 2 Then
                            Stemp = MsgBox(M(0), M(1), M(2))
                        ElseIf tempI2 = 1 Then
                            Stemp = MsgBox(M(0), M(1))
                        Else
                            Stemp = MsgBox(M(0))
                        End If
                    Case NTN("DATEDIFF")
                        HS = True
                        ' Takes three to five arguments. The first three must be non-empty, and
                        ' any later empty one becomes "1".
                        If tempI2 < 2 Then ERRORTF = True : ERRORN = 10 : Exit Function
                        If tempI2 > 4 Then ERRORTF = True : ERRORN = 5 : Exit Function
                        If M(tempI2) = "" Then ERRORTF = True : ERRORN = 14 : Exit Function

                        For I = 0 To tempI2
                            If M(I) = "" And I < 3 Then ERRORTF = True : ERRORN = 10 : Exit Function
                            If M(I) = "" Then M(I) = "1"
                            解括号辅助(I)
                        Next
                        ' Trailing arguments are appended as "1" until M has five slots. That
                        ' value matches FirstDayOfWeek.Sunday and FirstWeekOfYear.Jan1.
                        If tempI2 < 4 Then
                            For I = tempI2 + 1 To 4
                                ReDim Preserve M(I)
                                tempI2 = tempI2 + 1
                                M(I) = "1"
                            Next
                        End If
                        ' CStr makes DateDiff take its String interval overload instead of the
                        ' DateInterval one.
                        Stemp = DateDiff(CStr(M(0)), M(1), M(2), M(3), M(4))
                    Case NTN("PARTITION")
                        HS = True
                        ' Takes at most four arguments, and every one must be non-empty.
                        If tempI2 > 3 Then ERRORTF = True : ERRORN = 5 : Exit Function
                        If M(tempI2) = "" Then ERRORTF = True : ERRORN = 14 : Exit Function

                        For I = 0 To tempI2
                            If M(I) = "" Then ERRORTF = True : ERRORN = 10 : Exit Function
                            解括号辅助(I)
                        Next
                        Stemp = Partition(M(0), M(1), M(2), M(3))
                        ' The string result goes into StrV. Trim removes the leading space from
                        ' Str, so slot 3 is written as "3$".
                        StrN = StrN + 1
                        ReDim Preserve StrV(StrN)
                        StrV(StrN) = Stemp
                        Stemp = Trim(Str(StrN)) & "$"
                    Case NTN("DATEPART")
                        HS = True
                        ' Takes two to four arguments. The first two are required, later empty
                        ' ones become "1", and missing ones are padded up to four below.
                        If tempI2 < 1 Then ERRORTF = True : ERRORN = 10 : Exit Function
                        If tempI2 > 3 Then ERRORTF = True : ERRORN = 5 : Exit Function
                        If M(tempI2) = "" Then ERRORTF = True : ERRORN = 14 : Exit Function
                        For I = 0 To tempI2
                            If M(I) = "" And I < 2 Then ERRORTF = True : ERRORN = 10 : Exit Function
                            If M(I) = "" Then M(I) = "1"
                            解括号辅助(I)
                        Next
                        If tempI2 < 3 Then
                            For I = tempI2 + 1 To 3
                                ReDim Preserve M(I)
                                tempI2 = tempI2 + 1
                                M(I) = "1"
                            Next
                        End If
                        Stemp = DatePart(CStr(M(0)), M(1), M(2), M(3))
                    Case NTN("DATEADD"), NTN("DATESERIAL")
                        HS = True
                        ' Both names require exactly three non-empty arguments, and both results
                        ' are stored in DateV with a "?" token.
                        If tempI2 > 2 Then ERRORTF = True : ERRORN = 5 : Exit Function
                        If tempI2 < 2 Then ERRORTF = True : ERRORN = 10 : Exit Function
                        For I = 0 To 2
                            If M(I) = "" Then ERRORTF = True : ERRORN = 10 : Exit Function
                            解括号辅助(I)
                        Next
                        Select Case HSName
                            Case NTN("DATEADD")
                                Stemp = DateAdd(CStr(M(0)), M(1), M(2))
                            Case NTN("DATESERIAL")
                                Stemp = DateSerial(M(0), M(1), M(2))
                        End Select
                        DateN = DateN + 1
                        ReDim Preserve DateV(DateN)
                        DateV(DateN) = Stemp
                        Stemp = Trim(Str(DateN)) & "?"
                    Case NTN("CHOOSE")
                        HS = True
                        ' Needs at least two arguments. For "2@a@b", tempI2 is 2 and index 2
                        ' passes both range tests, so the result is "b".
                        If tempI2 < 1 Then ERRORTF = True : ERRORN = 10 : Exit Function
                        If M(0) = "" Or M(1) = "" Then ERRORTF = True : ERRORN = 10 : Exit Function
                        If M(tempI2) = "" Then ERRORTF = True : ERRORN = 14 : Exit Function
                        Xtemp = M(0)
                        ' Xtemp holds M(0) as text. With Option Strict Off the comparisons convert
                        ' it to a number, and M(Xtemp) uses it as an index.
                        If Xtemp >= tempI2 + 1 OrElse Xtemp < 1 OrElse M(Xtemp) = "" Then
                            ERRORN = 5 : ERRORTF = True
                            Exit Function
                        End If
                        ' The chosen argument's raw text becomes the result, and 解括号辅助 is not run
                        ' on it.
                        Stemp = M(Xtemp)
                    Case NTN("SIN"), NTN("COS"), NTN("ABS"), NTN("ATN"), NTN("EXP"), NTN("FIX"), NTN("INT"), NTN("LOG"), NTN("RND"), NTN("SGN"), NTN("SQR"), NTN("TAN"), NTN("SEC"), NTN("COSEC"), NTN("COTAN"), NTN("ARCSIN"), NTN("ARCCOS"), NTN("ARCSEC"), NTN("ARCCOSEC"), NTN("ARCCOTAN"), NTN("HSIN"), NTN("HCOS"), NTN("HTAN"), NTN("HSEC"), NTN("HCOSEC"), NTN("HCOTAN"), NTN("HARCSIN"), NTN("HARCCOS"), NTN("HARCTAN"), NTN("HARCSEC"), NTN("HARCCOSEC"), NTN("HARCCOTAN"), NTN("QBCOLOR"), NTN("ISDATE"), NTN("ISNUMERIC"), NTN("VAL")
                        HS = True
                        ' These functions take exactly one argument.
                        If tempI2 > 0 Then ERRORTF = True : ERRORN = 5 : Exit Function
                        ' A "?", "€" or "$" in the argument marks an index into DateV, NumberV or
                        ' StrV. Left drops the suffix and Val reads the index, so " 7€" gives
                        ' NumberV(7); other text is used as it stands.
                        If InStr(M(0), "?") <> 0 Then
                            Xtemp = DateV(Val(Left(M(0), Len(M(0)) - 1)))
                        Else
                            If InStr(M(0), "€") <> 0 Then
                                Xtemp = NumberV(Val(Left(M(0), Len(M(0)) - 1)))
                            Else
                                If InStr(M(0), "$") <> 0 Then
                                    Xtemp = StrV(Val(Left(M(0), Len(M(0)) - 1)))
                                Else
                                    Xtemp = M(0)
                                End If
                            End If
                        End If

                        ' ISDATE, ISNUMERIC and VAL keep the value as Object. Every other function
                        ' converts it to Double, and text that cannot convert raises an error that
                        ' the handler turns into "ERROR#" text.
                        Select Case HSName
                            Case NTN("ISDATE"), NTN("ISNUMERIC"), NTN("VAL")
                                Stemp = Xtemp
                            Case Else
                                s1 = Xtemp
                        End Select

                        Select Case HSName
                            Case NTN("QBCOLOR")
                                Stemp = QBColor(CInt(s1))
                            Case NTN("ISDATE")
                                Stemp = IsDate(Stemp)
                            Case NTN("ISNUMERIC")
                                Stemp = IsNumeric(Stemp)
                            Case NTN("VAL")
                                Stemp = Val(Stemp)

                            Case NTN("SIN")
                                Stemp = Sin(s1)
                            Case NTN("COS")
                                Stemp = Cos(s1)
                            Case NTN("ABS")
                                Stemp = Abs(s1)
                            Case NTN("ATN")      'ARCTAN
                                Stemp = Atan(s1)
                            Case NTN("EXP")
                                Stemp = Exp(s1)
                            Case NTN("FIX")
                                Stemp = Fix(s1)
                            Case NTN("INT")
                                Stemp = Int(s1)
                            Case NTN("LOG")
                                Stemp = Log(s1)
                            Case NTN("RND")
                                If Xtemp <> "" Then
                                    Stemp = Rnd(s1)
                                Else
                                    Stemp = Rnd()
                                End If
                            Case NTN("SGN")
                                Stemp = Sign(s1)
                            Case NTN("SQR")
                                Stemp = Sqrt(s1)
                            Case NTN("TAN")
                                Stemp = Tan(s1)

                            Case NTN("SEC")  '正割
                                ' These use Double division, so a zero denominator yields an
                                ' infinite value and does not reach the handler.
                                Stemp = 1 / Cos(s1)
                            Case NTN("COSEC")  '余割
                                Stemp = 1 / Sin(s1)
                            Case NTN("COTAN")  '余切
                                Stemp = 1 / Tan(s1)

                            Case NTN("ARCSIN")  '反正弦
                                ' π/2 is written as 2 * Atan(1). ARCSIN(0.5) gives Atan(0.5 /
                                ' Sqrt(0.75)) = Atan(0.5774) ≈ 0.5236, and ARCCOS(0) gives Atan(0)
                                ' + π/2 ≈ 1.5708.
                                Stemp = Atan(s1 / Sqrt(-s1 * s1 + 1))
                            Case NTN("ARCCOS")  '反余弦
                                Stemp = Atan(-s1 / Sqrt(-s1 * s1 + 1)) + 2 * Atan(1)
                            Case NTN("ARCSEC")  '反正割
                                Stemp = Atan(s1 / Sqrt(s1 * s1 - 1)) + Sign(s1 - 1) * (2 * Atan(1))
                            Case NTN("ARCCOSEC")  '反余割
                                Stemp = Atan(s1 / Sqrt(s1 * s1 - 1)) + (Sign(s1) - 1) * (2 * Atan(1))
                            Case NTN("ARCCOTAN")  '反余切
                                Stemp = Atan(s1) + 2 * Atan(1)

                            Case NTN("HSIN")  '双曲线正弦
                                ' The hyperbolic functions are built from Exp. For example,
                                ' HSIN(1) = (2.7183 − 0.3679) / 2 ≈ 1.1752.
                                Stemp = (Exp(s1) - Exp(-s1)) / 2
                            Case NTN("HCOS")  '双曲线余弦
                                Stemp = (Exp(s1) + Exp(-s1)) / 2
                            Case NTN("HTAN")  '双曲线正切
                                Stemp = (Exp(s1) - Exp(-s1)) / (Exp(s1) + Exp(-s1))
                            Case NTN("HSEC")  '双曲线正割
                                Stemp = 2 / (Exp(s1) + Exp(-s1))
                            Case NTN("HCOSEC")  '双曲线余割
                                Stemp = 2 / (Exp(s1) - Exp(-s1))
                            Case NTN("HCOTAN")  '双曲线余切
                                Stemp = (Exp(s1) + Exp(-s1)) / (Exp(s1) - Exp(-s1))

                            Case NTN("HARCSIN")  '反双曲线正弦
                                ' Math.Log and Math.Sqrt return NaN outside their domain rather
                                ' than raising an error. HARCCOS(0.5) therefore gives NaN and not
                                ' an "ERROR#" result.
                                Stemp = Log(s1 + Sqrt(s1 * s1 + 1))
                            Case NTN("HARCCOS")  '反双曲线余弦
                                Stemp = Log(s1 + Sqrt(s1 * s1 - 1))
                            Case NTN("HARCTAN")  '反双曲线正切
                                Stemp = Log((1 + s1) / (1 - s1)) / 2
                            Case NTN("HARCSEC")  '反双曲线正割
                                Stemp = Log((Sqrt(-s1 * s1 + 1) + 1) / s1)
                            Case NTN("HARCCOSEC")  '反双曲线余割
                                Stemp = Log((Sign(s1) * Sqrt(s1 * s1 + 1) + 1) / s1)
                            Case NTN("HARCCOTAN")  '反双曲线余切
                                Stemp = Log((s1 + 1) / (s1 - 1)) / 2
                        End Select

                    Case NTN("DATEVALUE"), NTN("CHR"), NTN("ASC"), NTN("HEX"), NTN("OCT")
                        HS = True
                        ' These also take exactly one argument, resolved through the same table
                        ' lookup as above.
                        If tempI2 > 0 Then ERRORTF = True : ERRORN = 5 : Exit Function
                        If InStr(M(0), "?") <> 0 Then
                            Xtemp = DateV(Val(Left(M(0), Len(M(0)) - 1)))
                        Else
                            If InStr(M(0), "€") <> 0 Then
                                Xtemp = NumberV(Val(Left(M(0), Len(M(0)) - 1)))
                            Else
                                If InStr(M(0), "$") <> 0 Then
                                    Xtemp = StrV(Val(Left(M(0), Len(M(0)) - 1)))
                                Else
                                    Xtemp = M(0)
                                End If
                            End If
                        End If
                        ' DATEVALUE results go into DateV, and CHR, OCT and HEX results go into
                        ' StrV. ASC returns its character code directly.
                        Select Case HSName
                            Case NTN("DATEVALUE")
                                Stemp = DateValue(Xtemp)
                                DateN = DateN + 1
                                ReDim Preserve DateV(DateN)
                                DateV(DateN) = Stemp
                                Stemp = Trim(Str(DateN)) & "?"
                            Case NTN("CHR")
                                Stemp = Chr(Xtemp)
                                StrN = StrN + 1
                                ReDim Preserve StrV(StrN)
                                StrV(StrN) = Stemp
                                Stemp = Trim(Str(StrN)) & "$"
                            Case NTN("OCT")
                                Stemp = Oct(Xtemp)
                                StrN = StrN + 1
                                ReDim Preserve StrV(StrN)
                                StrV(StrN) = Stemp
                                Stemp = Trim(Str(StrN)) & "$"
                            Case NTN("HEX")
                                Stemp = Hex(Xtemp)
                                StrN = StrN + 1
                                ReDim Preserve StrV(StrN)
                                StrV(StrN) = Stemp
                                Stemp = Trim(Str(StrN)) & "$"
                            Case NTN("ASC")
                                Stemp = Asc(Xtemp)
                        End Select
                    Case NTN("DATE"), NTN("NOW"), NTN("TIME"), NTN("TIMER")
                        HS = True
                        ' These take no arguments, so any text inside the brackets is error 5.
                        If M(0) <> "" Or tempI2 > 0 Then ERRORN = 5 : ERRORTF = True : Exit Function
                        Select Case HSName
                            Case NTN("DATE")
                                Stemp = Today
                            Case NTN("NOW")
                                Stemp = Now
                            Case NTN("TIME")
                                Stemp = TimeOfDay
                            Case NTN("TIMER")
                                Stemp = Timer
                        End Select
                        ' TIMER's count of seconds is returned as a plain value. The other three
                        ' results are stored in DateV with a "?" token.
                        If HSName <> NTN("TIMER") Then
                            DateN = DateN + 1
                            ReDim Preserve DateV(DateN)
                            DateV(DateN) = Stemp
                            Stemp = Trim(Str(DateN)) & "?"
                        End If
                    Case Else
                        ' Any other name goes to 解括号常用函数 with the separator count, the bracket
                        ' text and the name. Stemp replaces str2 only if HS is True afterwards,
                        ' and this branch does not set it.
                        Stemp = 解括号常用函数(tempI2, str2, HSName)
                End Select
                If HS Then str2 = Stemp
            End If
        End If
        ' A plain numeric result is moved into NumberV. Results that already carry a table suffix
        ' stay as they are.
        If InStr(str2, "$") = 0 And InStr(str2, "?") = 0 And InStr(str2, "€") = 0 And IsNumeric(str2) Then
            NumberN = NumberN + 1
            ReDim Preserve NumberV(NumberN)
            NumberV(NumberN) = str2
            str2 = Str(NumberN) & "€"
        End If
        ' A leading minus makes a new NumberV slot. That slot holds the negation of the value in
        ' the slot just before it, and str2 becomes the new slot's token.
        If InStr(str2, "-") = 1 Then
            NumberN = NumberN + 1
            str2 = Str(NumberN) & "€"
            ReDim Preserve NumberV(NumberN)
            NumberV(NumberN) = -NumberV(NumberN - 1)
        End If
        ' For "2*(3+4)" without a name, ")" is at 7 and "(" is at 3, so the text becomes "2*[" &
        ' str2 & "]". With a name, the NameLenMax characters before "(" are cut too. The replaces
        ' then turn "[-" into "{", turn "{-" back into "[" so a doubled minus cancels, and
        ' re-encode exponent signs.
        If HS Then
            解括号 = Mid(str1, 1, tempI1 - 1 - NameLenMax) & "[" & str2 & "]" & Mid(str1, tempI + 1)
        Else
            解括号 = Mid(str1, 1, tempI1 - 1) & "[" & str2 & "]" & Mid(str1, tempI + 1)
        End If
        解括号 = Replace(解括号, "[-", "{")
        解括号 = Replace(解括号, "{-", "[")
        解括号 = Replace(解括号, "E+", "EA")
        解括号 = Replace(解括号, "E-", "EB")

        ' Leaves before the handler so a successful result is not overwritten.
        Exit Function

' Err.Number goes into ERRORN and into the returned text. A failed conversion to Double, for
' example, gives 13 and "ERROR# 13".
ErrorHandler:
        ERRORN = Err.Number
        Fname = "ERROR#" & Str(Err.Number)
        ERRORTF = True
        解括号 = Fname
    End Function

End Class
