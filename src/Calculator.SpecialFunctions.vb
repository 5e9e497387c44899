Option Strict Off
Option Explicit On 

Partial Public Class Calculator


#Region "括号要特殊处理的函数（共有18个）"
    ''' <summary>
    ''' Picks the function named by 括号类型 and works on the argument strings M(0) to M(n), where n is
    ''' the highest argument index, one less than the argument count. The function has no declared
    ''' return type, so under Option Strict Off it returns Object. Each error path sets ERRORTF and
    ''' ERRORN and exits before any result is assigned, so the return value is then Nothing. ERRORN
    ''' 5 is set when n is above the allowed range, 10 when it is below, and 14 when the last
    ''' argument is empty.
    ''' </summary>
    Private Function 解括号特殊函数(ByRef n As Integer, ByRef T4 As String, ByRef 括号类型 As String)
        Dim i As Integer
        Dim O0(), O1(), O2() As Double
        Select Case 括号类型

            ' n of 3 or 4 means four or five arguments, so only the optional Factor may be left
            ' out.
            Case NTN("DDB")
                ' 在固定的时间间隔中计算折旧费.
                ' DDB(Cost, Salvage, Life, Period[, Factor])
                If n > 4 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 3 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    ' An empty last argument, as in DDB(1, 2, 3, ), is rejected before 解括号辅助 runs
                    ' on any argument.
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    ' Every index from 0 to n goes through 解括号辅助 before M is read for the call
                    ' below.
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    If n = 3 Then
                        解括号特殊函数 = DDB(M(0), M(1), M(2), M(3))
                    ElseIf n = 4 Then
                        解括号特殊函数 = DDB(M(0), M(1), M(2), M(3), M(4))
                    End If
                End If

            ' n must be 2 to 4, so this form takes three to five arguments, even though
            ' FormatCurrency itself requires only Expression.
            Case NTN("FORMATCURRENCY")
                ' 在文字模式下显示货币数值
                ' FormatCurrency(Expression[, NumDigitsAfterDecimal [, IncludeLeadingDigit [, UseParensForNegativeNumbers [, GroupDigits]]]]) 
                If n > 4 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    If n = 4 Then
                        解括号特殊函数 = FormatCurrency(M(0), M(1), M(2), M(3), M(4))
                    ElseIf n = 3 Then
                        解括号特殊函数 = FormatCurrency(M(0), M(1), M(2), M(3))
                    ElseIf n = 2 Then
                        解括号特殊函数 = FormatCurrency(M(0), M(1), M(2))
                    End If
                    ' Text results are not returned directly. They are appended to StrV, and a
                    ' token made of the index plus "$" is returned instead. StrN is raised before
                    ' ReDim Preserve, so the array grows by one and keeps its earlier entries. For
                    ' example, if StrN is 2 it becomes 3, StrV(3) gets the text and the function
                    ' returns "3$". Trim strips the leading space that Str puts before a positive
                    ' number.
                    StrN = StrN + 1
                    ReDim Preserve StrV(0 To StrN)
                    StrV(StrN) = 解括号特殊函数
                    解括号特殊函数 = Trim(Str(StrN)) & "$"
                End If

            ' n from 2 to 4 allows Rate, NPer and Pmt, plus up to two optional arguments.
            Case NTN("FV")

                ' Calculates future value of annuity based on periodic, fixed payments and fixed interest rate.
                ' FV(Rate, NPer, Pmt[, PV[, Due]]) Rate is required; Double specifying interest rate. NPer is required;
                ' Integer specifying total number of payment periods in annuity. Pmt is required; Double specifying payment to 
                ' be made each period. PV is optional; Variant specifying present value of annuity (lump sum amount that
                ' series of future payments is worth now). If omitted, zero is assumed. Due is optional; Variant specifying when payments are due.
                ' If payments are due at beginning of period, specify DueDate.BegOfPeriod ; otherwise, use DueDate.EndOfPeriod or omit Due.

                If n > 4 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    ' An omitted PV is passed as 0 and an omitted Due as DueDate.EndOfPeriod.
                    If n = 4 Then
                        解括号特殊函数 = FV(M(0), M(1), M(2), M(3), M(4))
                    ElseIf n = 3 Then
                        解括号特殊函数 = FV(M(0), M(1), M(2), M(3), DueDate.EndOfPeriod)
                    ElseIf n = 2 Then
                        解括号特殊函数 = FV(M(0), M(1), M(2), 0, DueDate.EndOfPeriod)
                    End If
                End If

            ' n from 3 to 5 allows the four required arguments plus optional FV and Due.
            Case NTN("IPMT")

                ' Calculates interest payment for given period of annuity based on periodic, fixed payments and fixed interest rate.
                ' IPmt(Rate, Per, NPer, PV[, FV[, Due]]) Rate is required; Double specifying interest rate. Per is required; Integer
                ' in range 1 through NPer specifying payment period. NPer is required; Integer specifying total number of payment
                ' periods in annuity. PV is required; Double specifying present value of annuity (lump sum amount that series of
                ' future payments is now worth). FV optional; Variant specifying future value of annuity at end of all payments
                ' (lump sum amount that series of future payments will be worth at end). If omitted, zero is 
                ' assumed (value of a loan, for example, is zero after last payment). Due is optional; Variant
                ' specifying when payments are due. If payments are due at beginning of period, use DueDate.BegOfPeriod 
                ' otherwise, use DueDate.EndOfPeriod or omit Due.

                If n > 5 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 3 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    ' With four or five arguments, the missing FV is passed as 0 and Due as EndOfPeriod.
                    If n = 5 Then
                        解括号特殊函数 = IPmt(M(0), M(1), M(2), M(3), M(4), M(5))
                    ElseIf n = 4 Then
                        解括号特殊函数 = IPmt(M(0), M(1), M(2), M(3), M(4), DueDate.EndOfPeriod)
                    ElseIf n = 3 Then
                        解括号特殊函数 = IPmt(M(0), M(1), M(2), M(3), 0, DueDate.EndOfPeriod)
                    End If
                End If

            ' There is no upper limit on n, since any number of cash flows may come before the
            ' guess. At least three arguments are needed (n >= 2).
            Case NTN("IRR")

                ' Calculates internal rate of return for series of periodic cash flows.
                ' IRR(ValueArray()[, Guess]) ValueArray() is required; Double specifying array whose elements specify cash flow amounts.
                ' Initial investment and all cash flows must be negative (payment) or positive (revenue) values, must occur at regular
                ' intervals, and contain at least one positive and one negative value. Guess is optional; Variant specifying estimate
                ' of cash flow's internal rate of return. If omitted, 10% is assumed.

                If n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    ' Every argument except the last is a cash flow copied into O0. The last one,
                    ' M(n), is passed as the guess.
                    ReDim O0(0 To n)
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                        ' Only indices below n are copied, so the guess never lands in the
                        ' cash-flow array.
                        If i < n Then
                            O0(i) = M(i)
                        End If
                    Next
                    解括号特殊函数 = IRR(O0, M(n))
                End If

            ' At least four arguments are needed (n >= 3): one or more cash flows, then the two
            ' rates.
            Case NTN("MIRR")

                ' Calculates modified internal rate of return for series of periodic cash flows.
                ' MIRR(ValueArray()[, FinanceRate, ReinvestRate]) ValueArray() is required; Double specifying array whose elements
                ' specify sequence of cash flow amounts. Cash flow amounts must occur at regular intervals and contain at least one
                ' negative and positive value. FinanceRate is required; Double specifying an interest rate paid on money used in cash flows.
                ' ReinvestRate is required; Double specifying an interest rate received when cash flows are reinvested.

                If n < 3 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    ' The last two arguments are the finance and reinvest rates, so O1 takes
                    ' indices 0 to n - 2. With MIRR(a, b, c, f, r), n is 4, the flows are a, b and
                    ' c, and the rates are M(3) and M(4).
                    ReDim O1(0 To n - 2)
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                        If i < n - 1 Then
                            O1(i) = M(i)
                        End If
                    Next
                    解括号特殊函数 = MIRR(O1, M(n - 1), M(n))
                End If

            ' n from 2 to 4 allows Rate, Pmt and PV, plus optional FV and Due.
            Case NTN("NPER")

                ' Calculates number of periods of annuity based on periodic; fixed payments and fixed interest rate.
                ' NPer(Rate, Pmt, PV[, FV, Due]) Rate is required; Double specifying interest rate. Pmt is required; Double
                ' specifying payment to be made each period. PV is required; Double specifying present value of annuity (lump sum
                ' amount that series of future payments is now worth). FV is optional; Variant specifying future value of annuity
                ' at end of all payments (lump sum amount that series of future payments will be worth at end). If omitted, zero is
                ' assumed (value of a loan, for example, is zero after last payment). Due is optional; Variant specifying when payments
                ' are due. If payments are due at beginning of period, use DueDate.BegOfPeriod otherwise, use DueDate.EndOfPeriod or omit Due.

                If n > 4 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    ' An omitted FV is passed as 0 and Due as EndOfPeriod, which means a zero final
                    ' balance and payment at the end of each period.
                    If n = 4 Then
                        解括号特殊函数 = NPer(M(0), M(1), M(2), M(3), M(4))
                    ElseIf n = 3 Then
                        解括号特殊函数 = NPer(M(0), M(1), M(2), M(3), DueDate.EndOfPeriod)
                    ElseIf n = 2 Then
                        解括号特殊函数 = NPer(M(0), M(1), M(2), 0, DueDate.EndOfPeriod)
                    End If
                End If

            ' At least three arguments are needed (n >= 2): the rate followed by two or more
            ' values.
            Case NTN("NPV")

                ' Calculates net present value of investment by using discount rate and series of future payments (negative values)
                ' and incomes (positive values).
                ' NPV(Rate, ValueArray()) Rate is required; Double specifying discount rate for one period expressed as decimal. ValueArray() is required;
                ' Double specifying array whose elements specify payments/incomes occurring at ends of successive periods. Net present value calculations use
                ' order of elements in ValueArray to interpret order of payments and incomes. Important: Save your receipts and be certain to enter
                ' your payments and incomes in sequence and with correct sign (positive or negative).

                If n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    ReDim O2(0 To n)
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                        ' M(0) is the rate, so each later argument is shifted down one place into
                        ' O2. NPV(r, a, b) gives n = 2, O2(0) = a and O2(1) = b.
                        If i > 0 Then
                            O2(i - 1) = M(i)
                        End If
                    Next
                    解括号特殊函数 = NPV(M(0), O2)
                End If

            ' n from 2 to 4 allows Rate, NPer and PV, plus optional FV and Due.
            Case NTN("PMT")

                ' Calculates payment for annuity based on periodic, fixed payments and fixed interest rate.
                ' Pmt(Rate, NPer, PV[, FV[, Due]]) Rate is required; Double specifying interest rate. NPer is required; Integer
                ' specifying total number of payment periods in annuity. PV is required; Double specifying present value (lump sum
                ' amount that series of payments is worth now). FV is optional; Variant specifying future value or cash balance
                ' desired after final payment has been made. If omitted, zero is assumed (value of a loan, for example is zero after final
                ' payment is made). Due is optional; Variant specifying when payments are due. If payments are due at beginning of
                ' period, use DueDate.BegOfPeriod; otherwise, use DueDate.EndOfPeriod or omit Due.

                If n > 4 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    ' Omitted FV and Due are passed as 0 and EndOfPeriod, as in FV and NPER.
                    If n = 4 Then
                        解括号特殊函数 = Pmt(M(0), M(1), M(2), M(3), M(4))
                    ElseIf n = 3 Then
                        解括号特殊函数 = Pmt(M(0), M(1), M(2), M(3), DueDate.EndOfPeriod)
                    ElseIf n = 2 Then
                        解括号特殊函数 = Pmt(M(0), M(1), M(2), 0, DueDate.EndOfPeriod)
                    End If
                End If

            ' n from 3 to 5 allows the four required arguments plus optional FV and Due.
            Case NTN("PPMT")

                ' Calculates principal payment for a given period of an annuity based on periodic; fixed payments and fixed interest rate. 
                ' PPmt(Rate, Per, NPer, PV[, FV[, Due]]) Rate is required; Double specifying interest rate. Per is required; Integer in
                ' range 1 through NPer specifying payment period. NPer is required; Integer specifying total number of payment periods
                ' in annuity. PV is required; Double specifying present value of annuity (lump sum amount that series of future payments
                ' is worth now). FV is optional; Variant specifying future value of annuity at end of all payments (lump sum amount that
                ' series of future payments will be worth at end). If omitted, zero is assumed (value of loan, for example is zero after
                ' last payment). Due is optional; Variant specifying when payments are due. If payments are due at beginning of the
                ' period, use DueDate.BegOfPeriod; otherwise use DueDate.EndOfPeriod or omit Due.

                If n > 5 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 3 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    ' With four or five arguments, the missing FV is passed as 0 and Due as EndOfPeriod.
                    If n = 5 Then
                        解括号特殊函数 = PPmt(M(0), M(1), M(2), M(3), M(4), M(5))
                    ElseIf n = 4 Then
                        解括号特殊函数 = PPmt(M(0), M(1), M(2), M(3), M(4), DueDate.EndOfPeriod)
                    ElseIf n = 3 Then
                        解括号特殊函数 = PPmt(M(0), M(1), M(2), M(3), 0, DueDate.EndOfPeriod)
                    End If
                End If

            ' n from 2 to 4 allows Rate, NPer and Pmt, plus optional FV and Due.
            Case NTN("PV")

                ' Calculates present value of annuity based on periodic, fixed payments to be paid in future and fixed interest rate.
                ' PV(Rate, NPer, Pmt[FV[, Due]]) Rate is required; Double specifying interest rate. NPer is required; Integer specifying
                ' total number of payment periods in annuity. Pmt is required; Double specifying payment to be made each period.
                ' FV is required; Variant specifying future value or cash balance desired after last payment has been made. If omitted,
                ' zero is assumed (value of a loan, for example, is zero after final payment). Due is optional; Variant specifying when
                ' payments are due. If payments are due at beginning of period then specify DueDate.BegOfPeriod; otherwise, use
                ' DueDate.EndOfPeriod or omit Due.

                If n > 4 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    ' Omitted FV and Due are passed as 0 and EndOfPeriod.
                    If n = 4 Then
                        解括号特殊函数 = PV(M(0), M(1), M(2), M(3), M(4))
                    ElseIf n = 3 Then
                        解括号特殊函数 = PV(M(0), M(1), M(2), M(3), DueDate.EndOfPeriod)
                    ElseIf n = 2 Then
                        解括号特殊函数 = PV(M(0), M(1), M(2), 0, DueDate.EndOfPeriod)
                    End If
                End If

            ' n from 2 to 5 allows NPer, Pmt and PV, plus up to three optional arguments.
            Case NTN("RATE")

                ' Calculates interest rate to be paid each period by annuity based on periodic, fixed payments and fixed interest rate.
                ' Rate(NPer, Pmt, PV[, FV[, Due[, Guess]]]) NPer is required; Integer specifying total number of payment periods
                ' in annuity. Pmt is required; Double specifying payment to be made each period. PV is required; Double specifying
                ' present value of annuity (lump sum amount that series of future payments is worth now). FV is optional; Variant
                ' specifying future value of annuity at end of all payments (lump sum amount that series of future payments will
                ' be worth at end). Due is optional; Variant specifying when payments are due. If payments are due at beginning of
                ' period, specify DueDate.BegOfPeriod; otherwise, use DueDate.EndOfPeriod or omit Due.
                ' Guess is optional; Variant specifying value you estimate will be returned by Rate. If omitted, 10% is assumed.

                If n > 5 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    If n = 5 Then
                        解括号特殊函数 = Rate(M(0), M(1), M(2), M(3), M(4), M(5))
                    ElseIf n = 4 Then
                        解括号特殊函数 = Rate(M(0), M(1), M(2), M(3), M(4), 0.1)
                    ElseIf n = 3 Then
                        解括号特殊函数 = Rate(M(0), M(1), M(2), M(3), DueDate.EndOfPeriod, 0.1)
                    ElseIf n = 2 Then
                        解括号特殊函数 = Rate(M(0), M(1), M(2), 0, DueDate.EndOfPeriod, 0.1)
                    End If
                End If

            ' Exactly three arguments are accepted (n = 2).
            Case NTN("SLN")

                ' Calculates straight-line depreciation of asset for single period.
                ' SLN(Cost, Salvage, Life) Cost is required; Double specifying initial cost of asset. Salvage is required; Double specifying value of asset at end of its useful life.
                ' Life is required; Double specifying length of useful life of asset.

                If n > 2 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    解括号特殊函数 = SLN(M(0), M(1), M(2))
                End If

            ' Exactly four arguments are accepted (n = 3).
            Case NTN("SYD")

                ' Calculates sum-of-years' digits depreciation of asset for specified period.
                ' SYD(Cost, Salvage, Life, Period) Cost is required; Double specifying initial cost of asset.
                ' Salvage is required; Double specifying value of asset at end of its useful life.
                ' Life is required; Double specifying length of useful life of asset. Period is required; Double
                ' specifying period expressed in same units as Life.

                If n > 3 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 3 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    解括号特殊函数 = SYD(M(0), M(1), M(2), M(3))
                End If

            ' Exactly three arguments are accepted (n = 2): the condition and both branches.
            Case NTN("IIF")

                ' 根据第一个表达式的值返回第二个或第三个表达式的值.
                ' IIf(Expression, TruePart, FalsePart)
                If n > 2 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    ' Only the condition index goes through 解括号辅助. The chosen branch is returned
                    ' from M(1) or M(2) without that call, and this case has no check for an empty
                    ' last argument.
                    Call 解括号辅助(0)
                    If M(0) Then
                        解括号特殊函数 = M(1)
                    Else
                        解括号特殊函数 = M(2)
                    End If

                End If

            ' n from 0 to 4 allows one to five arguments, Prompt followed by four optional ones.
            ' The branches below pass exactly as many arguments as were given.
            Case NTN("INPUTBOX")

                ' 显示一个输入提示框并返回用户输入的内容.
                ' InputBox(Prompt, Title, Default, Xpos, Ypos)
                ' (1) Prompt 是为必要参数, 它是一个 String 值, 指定显示于对话提示框之内的消息;
                ' (2) Title 是一个 String 值, 指定显示于提示框标题栏之内的标题;
                '         如果忽略,将出现应用程序名.
                ' (3) Default 是一个 String 值, 指定若是没有其它输入时,
                '         显示于文本框内的字符串;
                '         若忽略, 文本框出现为空.
                ' (4) Xpos 指定以 twip 为单位的位于提示框左边和屏幕左边的水平距离.
                '     如果忽略, X Position 被水平的居中于桌面上.
                ' (5) Ypos 指定以 twip 为单位的位于提示框上侧边和屏幕上边的垂直距离.
                '     如果忽略, Ypos 被置于从屏幕顶端约三分之一的出现。
                '     输入提示框位于屏幕外的坐标显示;
                '     但是, 你的代码必须计算输入提示框的实际大小以确定在当前屏幕上它是可锁定的.

                If n > 4 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True

                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    If n = 4 Then
                        解括号特殊函数 = InputBox( _
                        M(0), _
                        M(1), _
                        M(2), _
                        M(3), _
                        M(4))
                    ElseIf n = 3 Then
                        解括号特殊函数 = InputBox( _
                        M(0), _
                        M(1), _
                        M(2), _
                        M(3))
                    ElseIf n = 2 Then
                        解括号特殊函数 = InputBox( _
                        M(0), _
                        M(1), _
                        M(2))
                    ElseIf n = 1 Then
                        解括号特殊函数 = InputBox( _
                        M(0), _
                        M(1))
                    ElseIf n = 0 Then
                        解括号特殊函数 = InputBox( _
                        M(0))
                    End If

                    ' As with FORMATCURRENCY, the typed text goes into the next StrV slot, and the
                    ' caller receives its index followed by "$".
                    StrN = StrN + 1
                    ReDim Preserve StrV(0 To StrN)
                    StrV(StrN) = 解括号特殊函数
                    解括号特殊函数 = Trim(Str(StrN)) & "$"

                End If


            Case NTN("ISDATE")

                ' Exactly one argument is accepted (n = 0). Any other count is flagged.
                If n > 0 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        Call 解括号辅助(i)
                    Next
                    If n = 4 Then
                        解括号特殊函数 = InputBox( _
                        M(0), _
                        M(1), _
                        M(2), _
                        M(3), _
                        M(4))
                    ElseIf n = 3 Then
                        解括号特殊函数 = InputBox( _
                        M(0), _
                        M(1), _
                        M(2), _
                        M(3))
                    ElseIf n = 2 Then
                        解括号特殊函数 = InputBox( _
                        M(0), _
                        M(1), _
                        M(2))
                    ElseIf n = 1 Then
                        解括号特殊函数 = InputBox( _
                        M(0), _
                        M(1))
                    ElseIf n = 0 Then
                        解括号特殊函数 = IsDate( _
                        M(0))
                    End If
                End If

            ' At least one condition/value pair is required (n >= 1).
            Case NTN("SWITCH")
                ' 返回与第一个条件等级相关联的表达式的值.
                If n < 1 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                Else
                    ' Arguments come in condition/value pairs, so the highest index must be odd.
                    ' An even n means an odd argument count, such as SWITCH(c, v, x) with n = 2,
                    ' and that is flagged with code 5.
                    If n Mod 2 = 0 Then
                        ERRORTF = True
                        ERRORN = 5
                        Exit Function
                    End If
                    HS = True
                    If M(n) <> "" Then
                    Else
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    End If
                    For i = 0 To n
                        ' Only the conditions, at even indices, go through 解括号辅助. The value paired
                        ' with the first true condition is returned as M(i + 1), and later pairs
                        ' are never visited.
                        If i Mod 2 = 0 Then
                            Call 解括号辅助(i)
                            If M(i) Then
                                解括号特殊函数 = M(i + 1)
                                Exit Function
                            End If
                        End If
                    Next
                    ' This is reached only when no condition is true. It is flagged with the same
                    ' code as too many arguments.
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function

                End If
        End Select
    End Function
#End Region
End Class
