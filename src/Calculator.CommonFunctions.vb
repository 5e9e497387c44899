' Evaluates the common built-in functions of the calculator's bracket expressions, taking the
' argument entries from the shared array M and choosing a branch by comparing the function name
' with NTN of each known name. Most branches follow one order: check the argument count and
' emptiness, pass the entries through 解括号辅助, then call the matching Visual Basic runtime function.
' Text results are appended to StrV under the counter StrN and date results to DateV under DateN,
' and only their tokens travel on. MAX and MIN instead decode such tokens themselves, including
' "€" tokens that index NumberV. Each branch sets HS, some only after their count checks pass, and
' names matched by no branch go on to 解括号特殊函数.
Partial Public Class Calculator
    ''' <summary>
    ''' Evaluates the built-in named by 括号类型 on M(0) to M(n), so n is the highest index and the
    ''' call has n + 1 arguments. A failed check sets ERRORTF and ERRORN and leaves through Exit
    ''' Function before the function value is set, so the return is Nothing. Codes used: 5 when n is
    ''' too large, 10 when n is too small or an entry is empty inside VAR, STDEV or RGB, and 14 when
    ''' the last entry is empty. String results are kept in StrV and date results in DateV, and the
    ''' value returned is then a token of the new index plus "$" or "?". Numeric results come back
    ''' as they are.
    ''' </summary>
    Private Function 解括号常用函数(ByRef n As Integer, ByRef T4 As String, ByRef 括号类型 As String)
        ' Result, ResultTP and ResultTP2 have no As clause, so they are Object and the arithmetic,
        ' comparisons and calls on them are bound at run time; each can hold a number, a string or
        ' a date depending on the branch.
        Dim Result
        Dim ResultTP
        ' Both Sum and SumTP are Double, since one As clause covers every name in the list, and
        ' they start at 0, which the running totals, COUNT and COUNTA rely on.
        Dim Sum, SumTP As Double
        Dim ResultTP2
        Dim I As Integer
        Select Case 括号类型
            Case NTN("VAR"), NTN("VARP"), NTN("STDEV"), NTN("STDEVP")
                ' HS is set as soon as this branch is chosen, before any check, so it stays True
                ' even when the call then fails.
                HS = True
                For I = 0 To n
                    ' The emptiness check runs on each entry before 解括号辅助, so an empty entry in
                    ' the middle stops the whole call with code 10, not only an empty last one.
                    If M(I) = "" Then
                        ERRORTF = True
                        ERRORN = 10
                        Exit Function
                    Else
                        解括号辅助(I)
                    End If
                    ' Sum collects the squares and SumTP the plain total, so a single pass gives
                    ' both parts of the shortcut formula n·Σx² − (Σx)² divided by n(n−1) or by n².
                    Sum = Sum + M(I) ^ 2
                    SumTP = SumTP + M(I)
                Next I
                ' From here n is the count of arguments, not the last index, and because n is
                ' ByRef the caller also sees the raised value. Example: entries 1, 2, 3 give Sum
                ' 14, SumTP 6 and n 3, so VAR is (42 − 36) / 6 = 1, VARP is 6 / 9 ≈ 0.667 and
                ' STDEV is 1.
                n = n + 1
                Select Case 括号类型
                    Case NTN("VAR")
                        Result = (n * Sum - SumTP ^ 2) / (n * (n - 1))
                    Case NTN("VARP")
                        Result = (n * Sum - SumTP ^ 2) / (n * n)
                    Case NTN("STDEV")
                        ' The standard deviations are the square roots, taken with ^ 0.5, of the
                        ' same two variance expressions used above.
                        Result = ((n * Sum - SumTP ^ 2) / (n * (n - 1))) ^ 0.5
                    Case NTN("STDEVP")
                        Result = ((n * Sum - SumTP ^ 2) / (n * n)) ^ 0.5
                End Select
            Case NTN("FORMAT")
                HS = True
                ' FORMAT takes one or two arguments, and the count check runs before the emptiness
                ' check, so an over-long call reports code 5 even when its last entry is empty.
                If n > 1 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' A number written as it stands arrives as text, and Format leaves text as it is.
                If IsNumeric(M(0)) Then M(0) = CDbl(M(0))
                ' Without a second argument an empty pattern is passed, which Format treats as no
                ' pattern at all.
                If n = 1 Then
                    Result = Format(M(0), M(1))
                Else
                    Result = Format(M(0), "")
                End If
                ' StrN goes up by one and ReDim Preserve grows StrV so earlier results survive.
                ' Example: with StrN at 3 the text lands in StrV(4); Str(4) is " 4" with a leading
                ' space for the sign, which Trim drops, so the token is "4$".
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("FORMATDATETIME")
                HS = True
                If n > 1 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                If n = 1 Then
                    ' The second argument is passed as the DateFormat choice; without it
                    ' GeneralDate shows whichever date and time parts the value has.
                    Result = FormatDateTime(M(0), M(1))
                Else
                    Result = FormatDateTime(M(0), DateFormat.GeneralDate)
                End If
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("FORMATPERCENT"), NTN("FORMATCURRENCY"), NTN("FORMATNUMBER")
                HS = True
                ' These three take up to five arguments: the value, the digit count, and three
                ' TriState flags for a leading zero digit, parentheses around negatives and digit
                ' grouping, in that order.
                If n > 4 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                ' The ReDim makes indices 1 to 4 exist even when fewer arguments came in. Empty
                ' slots get -1 for the digit count and TriState.UseDefault for the three
                ' flags, so the runtime's regional defaults apply.
                ReDim Preserve M(4)
                If M(1) = "" Then M(1) = -1
                If M(2) = "" Then M(2) = TriState.UseDefault
                If M(3) = "" Then M(3) = TriState.UseDefault
                If M(4) = "" Then M(4) = TriState.UseDefault
                ' Only the supplied entries go through the helper. The defaults set above stay as
                ' they are.
                For I = 0 To n
                    解括号辅助(I)
                Next I
                Select Case 括号类型
                    Case NTN("FORMATPERCENT")
                        ' Example: FORMATPERCENT of 0.256 with 1 digit gives "25.6%" under a
                        ' culture that writes the percent sign after the number.
                        Result = FormatPercent(M(0), M(1), M(2), M(3), M(4))
                    Case NTN("FORMATCURRENCY")
                        Result = FormatCurrency(M(0), M(1), M(2), M(3), M(4))
                    Case NTN("FORMATNUMBER")
                        Result = FormatNumber(M(0), M(1), M(2), M(3), M(4))
                End Select
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("RGB")
                HS = True
                ' RGB needs exactly three entries, and each one is then checked for emptiness
                ' separately, with code 10.
                If n <> 2 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                End If
                For I = 0 To n
                    If M(I) = "" Then
                        ERRORTF = True
                        ERRORN = 10
                        Exit Function
                    Else
                        解括号辅助(I)
                    End If
                Next I
                ' The result stays a number, not a token: red + green × 256 + blue × 65536, so
                ' RGB(255, 0, 0) gives 255 and RGB(0, 0, 255) gives 16711680.
                Result = RGB(M(0), M(1), M(2))
            Case NTN("ROUND")
                HS = True
                If n > 1 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' Math.Round on a Double rounds halves to the even neighbour by default, so 2.5
                ' gives 2 and 3.5 gives 4; a second argument keeps that many decimals, so 3.14159
                ' with 2 gives 3.14.
                If n = 1 Then
                    Result = Math.Round(CDbl(M(0)), CInt(M(1)))
                Else
                    Result = Math.Round(CDbl(M(0)))
                End If
            Case NTN("MAX")
                HS = True
                ' Only the last entry is checked for emptiness here, and the entries do not go
                ' through 解括号辅助; each is decoded by its suffix in the loop instead.
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                Result = M(0)
                For I = 0 To n
                    ' A token is read by dropping its last character and taking Val of the rest as
                    ' an index: "?" picks DateV, "€" picks NumberV and "$" picks StrV, while any
                    ' other entry is compared as it stands. Example: for "4€" and "7€", NumberV(4)
                    ' and NumberV(7) are compared.
                    If InStr(M(I), "?") <> 0 Then
                        ResultTP = DateV(Val(Left(M(I), Len(M(I)) - 1)))
                    ElseIf InStr(M(I), "€") <> 0 Then
                        ResultTP = NumberV(Val(Left(M(I), Len(M(I)) - 1)))
                    ElseIf InStr(M(I), "$") <> 0 Then
                        ResultTP = StrV(Val(Left(M(I), Len(M(I)) - 1)))
                    Else
                        ResultTP = M(I)
                    End If
                    ' The first entry seeds the running best value, so the pass at index 0
                    ' compares that entry with itself and changes nothing.
                    If I = 0 Then
                        ResultTP2 = ResultTP
                    End If
                    ' Only a strictly greater value replaces the best, so on ties the earliest
                    ' entry wins. Result keeps the raw entry rather than the decoded value, so a
                    ' winning token comes back as the same token pointing at its stored value.
                    If ResultTP2 < ResultTP Then
                        Result = M(I)
                        ResultTP2 = ResultTP
                    End If
                Next I
            Case NTN("MIN")
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                Result = M(0)
                For I = 0 To n
                    If InStr(M(I), "?") <> 0 Then
                        ResultTP = DateV(Val(Left(M(I), Len(M(I)) - 1)))
                    ElseIf InStr(M(I), "€") <> 0 Then
                        ResultTP = NumberV(Val(Left(M(I), Len(M(I)) - 1)))
                    ElseIf InStr(M(I), "$") <> 0 Then
                        ResultTP = StrV(Val(Left(M(I), Len(M(I)) - 1)))
                    Else
                        ResultTP = M(I)
                    End If
                    If I = 0 Then
                        ResultTP2 = ResultTP
                    End If
                    ' MIN mirrors MAX with the comparison turned round; ties again keep the
                    ' earliest entry and the raw entry is returned.
                    If ResultTP2 > ResultTP Then
                        Result = M(I)
                        ResultTP2 = ResultTP
                    End If
                Next I
            Case NTN("AVERAGE")
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    ' Every entry is checked, and here an empty one in the middle also gives code
                    ' 14, not 10 as in the VAR group.
                    If M(I) = "" Then
                        ERRORTF = True
                        ERRORN = 14
                        Exit Function
                    Else
                        解括号辅助(I)
                    End If
                    Sum = Sum + M(I)
                Next I
                ' n is not raised in this branch, so n + 1 is the count: entries 2, 4 and 9 sum to
                ' 15 and give 15 / 3 = 5.
                Result = Sum / (n + 1)
            Case NTN("COUNT")
                HS = True
                For I = 0 To n
                    ' Empty entries are skipped without an error, and an entry counts only if its
                    ' value after 解括号辅助 passes IsNumeric; a call whose only entry is empty gives
                    ' 0.
                    If M(I) <> "" Then
                        解括号辅助(I)
                        If IsNumeric(M(I)) Then
                            Sum = Sum + 1
                        End If
                    End If
                Next
                Result = Sum
            Case NTN("COUNTA")
                HS = True
                For I = 0 To n
                    ' COUNTA calls no helper and ignores the content, so any non-empty entry,
                    ' including a text or date token, adds one.
                    If M(I) <> "" Then
                        Sum = Sum + 1
                    End If
                Next I
                Result = Sum
            Case NTN("INSTR"), NTN("INSTRREV")
                HS = True
                ' The emptiness check runs before the count checks, so an over-long call with an
                ' empty last entry reports 14; two to four arguments are accepted.
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                ElseIf n > 3 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 1 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                Select Case 括号类型
                    Case NTN("INSTR")
                        ' With two arguments the search starts at position 1, with three the first
                        ' is the start position, and a fourth picks the comparison method.
                        ' Positions are 1-based and 0 means not found, so INSTR("abcabc", "c")
                        ' gives 3, returned as a plain number.
                        If n = 1 Then
                            Result = InStr(CStr(M(0)), CStr(M(1)))
                        ElseIf n = 2 Then
                            Result = InStr(CInt(M(0)), CStr(M(1)), CStr(M(2)))
                        ElseIf n = 3 Then
                            Result = InStr(M(0), M(1), M(2), M(3))
                        End If
                    Case NTN("INSTRREV")
                        If n = 1 Then
                            ' A start of −1 searches from the end, so INSTRREV("abcabc", "c")
                            ' gives 6; with three arguments the third is the start, and with four
                            ' the last is the comparison method.
                            Result = InStrRev(M(0), M(1), -1, CompareMethod.Binary)
                        ElseIf n = 2 Then
                            Result = InStrRev(M(0), M(1), M(2), CompareMethod.Binary)
                        ElseIf n = 3 Then
                            Result = InStrRev(M(0), M(1), M(2), M(3))
                        End If
                End Select
            Case NTN("LCASE"), NTN("UCASE"), NTN("STR")
                HS = True
                ' This group takes exactly one argument; after the emptiness check any extra
                ' argument gives code 5.
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                ElseIf n > 0 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                Select Case 括号类型
                    Case NTN("LCASE")
                        Result = LCase(CStr(M(0)))
                    Case NTN("UCASE")
                        Result = UCase(CStr(M(0)))
                    Case NTN("STR")
                        ' STR converts with CStr, not Str, so a positive number gets no leading
                        ' space: 42 becomes "42".
                        Result = CStr(M(0))
                End Select
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("LEFT"), NTN("RIGHT")
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                ElseIf n > 1 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 1 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                Select Case 括号类型
                    Case NTN("LEFT")
                        ' The first argument is the text and the second the length: LEFT("hello",
                        ' 2) gives "he" and RIGHT("hello", 2) gives "lo".
                        Result = Left(M(0), M(1))
                    Case NTN("RIGHT")
                        Result = Right(M(0), M(1))
                End Select
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("LTRIM"), NTN("RTRIM"), NTN("TRIM")
                ' From this branch on, the count checks run before HS is set, so a call with the
                ' wrong count returns with HS unchanged.
                If n > 0 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                Select Case 括号类型
                    Case NTN("LTRIM")
                        Result = LTrim(M(0))
                    Case NTN("RTRIM")
                        Result = RTrim(M(0))
                    Case NTN("TRIM")
                        Result = Trim(M(0))
                End Select
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("MID")
                If n > 2 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 1 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' The start is 1-based: MID("hello", 2) gives "ello" and MID("hello", 2, 3) gives
                ' "ell".
                If n = 1 Then
                    Result = Mid(M(0), M(1))
                Else
                    Result = Mid(M(0), M(1), M(2))
                End If
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("REPLACE")
                If n > 5 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' The optional fourth to sixth arguments are the start, the number of replacements
                ' and the comparison method. With a start above 1 the runtime Replace returns only
                ' the text from that position on, so REPLACE("abcabc", "a", "x", 2) gives "bcxbc".
                If n = 2 Then
                    Result = Replace(M(0), M(1), M(2))
                ElseIf n = 3 Then
                    Result = Replace(M(0), M(1), M(2), M(3))
                ElseIf n = 4 Then
                    Result = Replace(M(0), M(1), M(2), M(3), M(4))
                ElseIf n = 5 Then
                    Result = Replace(M(0), M(1), M(2), M(3), M(4), M(5))
                End If
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("SPACE")
                If n > 0 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' Space builds that many blanks, so 3 gives a three-character string of spaces,
                ' stored in StrV like the other text results.
                Result = Space(M(0))
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("STRCOMP")
                If n > 2 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 1 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                If n = 1 Then
                    ' The result is −1, 0 or 1 and stays a number. Binary comparison goes by
                    ' character codes, so STRCOMP("a", "B") gives 1 because "a" sorts after "B".
                    Result = StrComp(M(0), M(1), CompareMethod.Binary)
                ElseIf n = 2 Then
                    Result = StrComp(M(0), M(1), M(2))
                End If
            Case NTN("STRING")
                If n > 1 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 1 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' The character comes first and the count second; CChar keeps only the first
                ' character of a longer text, so STRING("ab", 3) gives "aaa".
                Result = New String(CChar(M(0)), CInt(M(1)))
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("STRREVERSE")
                If n > 0 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' StrReverse turns the characters round, so "abc" gives "cba".
                Result = StrReverse(M(0))
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("DAY"), NTN("HOUR"), NTN("MINUTE"), NTN("MONTH"), NTN("SECOND"), NTN("YEAR"), NTN("LEN")
                If n > 0 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' These results are plain numbers returned without a token. The date parts read
                ' M(0) as a date, while LEN converts with CStr first, so a number counts its
                ' written length: 123 gives 3.
                Select Case 括号类型
                    Case NTN("DAY")
                        Result = Day(M(0))
                    Case NTN("HOUR")
                        Result = Hour(M(0))
                    Case NTN("MINUTE")
                        Result = Minute(M(0))
                    Case NTN("MONTH")
                        Result = Month(M(0))
                    Case NTN("SECOND")
                        Result = [Second](M(0))
                    Case NTN("YEAR")
                        Result = Year(M(0))
                    Case NTN("LEN")
                        Result = Len(CStr(M(0)))
                End Select
            Case NTN("MONTHNAME")
                If n > 1 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' A second argument is the abbreviation flag, so in an English culture 1 gives
                ' "January" and 1 with True gives "Jan".
                If n = 0 Then
                    Result = MonthName(M(0))
                ElseIf n = 1 Then
                    Result = MonthName(M(0), M(1))
                End If
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case NTN("TIMESERIAL")
                If n > 2 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 2 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' Exactly three parts are needed, and TimeSerial carries overflow into the next
                ' unit, so 1, 90, 0 gives 2:30:00. The date is appended to DateV under DateN in
                ' the same way text goes to StrV, with "?" as the suffix, so DateN at 0 gives the
                ' token "1?".
                Result = TimeSerial(M(0), M(1), M(2))
                DateN = DateN + 1
                ReDim Preserve DateV(DateN)
                DateV(DateN) = Result
                Result = Trim(Str(DateN)) + "?"
            Case NTN("TIMEVALUE")
                If n > 0 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' TimeValue reads the time of day from its single argument, and the result is
                ' stored in DateV and tokenised like TIMESERIAL's.
                Result = TimeValue(M(0))
                DateN = DateN + 1
                ReDim Preserve DateV(DateN)
                DateV(DateN) = Result
                Result = Trim(Str(DateN)) + "?"
            Case NTN("WEEKDAY")
                If n > 1 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' Without a second argument Sunday counts as the first day, so a Sunday gives 1
                ' and a Saturday 7; a second argument chooses another first day. The result stays
                ' a number.
                If n = 0 Then
                    Result = Weekday(M(0), FirstDayOfWeek.Sunday)
                Else
                    Result = Weekday(M(0), M(1))
                End If
            Case NTN("WEEKDAYNAME")
                If n > 2 Then
                    ERRORTF = True
                    ERRORN = 5
                    Exit Function
                ElseIf n < 0 Then
                    ERRORTF = True
                    ERRORN = 10
                    Exit Function
                End If
                HS = True
                If M(n) = "" Then
                    ERRORTF = True
                    ERRORN = 14
                    Exit Function
                End If
                For I = 0 To n
                    解括号辅助(I)
                Next I
                ' The first argument is the day number, the second the abbreviation flag, False by
                ' default, and the third the first day of the week. With FirstDayOfWeek.System,
                ' day 1 is the system's first day, so the name for a given number depends on the
                ' machine's settings.
                If n = 0 Then
                    Result = WeekdayName(M(0), False, FirstDayOfWeek.System)
                ElseIf n = 1 Then
                    Result = WeekdayName(M(0), M(1), FirstDayOfWeek.System)
                ElseIf n = 2 Then
                    Result = WeekdayName(M(0), M(1), M(2))
                End If
                StrN = StrN + 1
                ReDim Preserve StrV(StrN)
                StrV(StrN) = Result
                Result = Trim(Str(StrN)) + "$"
            Case Else
                ' Names not handled here go on to 解括号特殊函数 with the same arguments.
                Result = 解括号特殊函数(n, T4, 括号类型)
        End Select
        解括号常用函数 = Result
    End Function
End Class
