' Evaluates one operation inside a flattened expression string. It finds the leftmost operator of
' the requested group and takes the operand text on each side. Operand references are resolved
' against the shared StrV, DateV and NumberV tables, and the result is computed. A reference to
' the result is then spliced back in place of the operator and its operands. Each call reduces one
' operation, and the returned text keeps the same encodings it accepts, so it can be passed back
' in for the next step. Results are appended to the table matching their type, and failures set
' ERRORTF and ERRORN.
Partial Public Class Calculator

    Private Function 四则运算执行(ByVal str1 As String, ByVal str2 As String)
        ' Any runtime failure, such as a CDbl parse, a table index or a type mismatch in the
        ' operation, jumps to label A, which reports Err.Number.
        On Error GoTo A
        Dim TF As Boolean, k As Integer
        Dim t As Object
        Dim Value1 As Object, Value2 As Object
        Dim 运算符 As String = ""
        ' Pairs of spaces are deleted outright, repeating until none remain.
        While InStr(str1, "  ") <> 0
            str1 = Replace(str1, "  ", "")
        End While

        ' A minus right after "[" marks a negative bracketed value; encoding it as "{" keeps the
        ' operator searches below from taking it for subtraction.
        str1 = Replace(str1, "[-", "{")
        ' str1_ is a scan copy. Exponent signs become EA/EB and every operator becomes a comma, so
        ' operand edges can be found by comma search using the position k found in str1.
        Dim str1_ As Object = Replace(str1, "E+", "EA")
        str1_ = Replace(str1_, "E-", "EB")
        ' Doubled signs collapse: "--" becomes "+", and "++" and the mixed pairs become a single
        ' sign.
        While InStr(str1_, "``") <> 0
            str1_ = Replace(str1_, "``", "")
        End While
        While InStr(str1_, "--") <> 0
            str1_ = Replace(str1_, "--", "+")
        End While
        While InStr(str1_, "++") <> 0
            str1_ = Replace(str1_, "++", "+")
        End While
        While InStr(str1_, "+-") <> 0
            str1_ = Replace(str1_, "+-", "-")
        End While
        While InStr(str1_, "-+") <> 0
            str1_ = Replace(str1_, "-+", "-")
        End While
        ' A minus that follows another operator is the sign of the next operand. It becomes "{"
        ' before operators turn into commas, so it stays part of that operand.
        str1_ = Replace(str1_, "*-", "*{")
        str1_ = Replace(str1_, "/-", "/{")
        str1_ = Replace(str1_, "\-", "\{")
        str1_ = Replace(str1_, "%-", "%{")
        str1_ = Replace(str1_, "^-", "^{")
        str1_ = Replace(str1_, "=-", "={")
        str1_ = Replace(str1_, ">-", ">{")
        str1_ = Replace(str1_, "<-", "<{")
        str1_ = Replace(str1_, "}-", "}{")
        str1_ = Replace(str1_, ":-", ":{")
        str1_ = Replace(str1_, ";-", ";{")
        str1_ = Replace(str1_, "`-", "`{")
        str1_ = Replace(str1_, "&-", "&{")
        str1_ = Replace(str1_, Chr(20) & "-", Chr(20) & "{")
        str1_ = Replace(str1_, Chr(19) & "-", Chr(19) & "{")
        str1_ = Replace(str1_, "|-", "|{")
        str1_ = Replace(str1_, "!-", "!{")
        str1_ = Replace(str1_, "~-", "~{")
        str1_ = Replace(str1_, "'" & "-", "'" & "{")
        ' Every operator character becomes a comma delimiter, including Chr(20), Chr(19) and "@".
        str1_ = Replace(str1_, "+", ",")
        str1_ = Replace(str1_, "-", ",")
        str1_ = Replace(str1_, "*", ",")
        str1_ = Replace(str1_, "/", ",")
        str1_ = Replace(str1_, "\", ",")
        str1_ = Replace(str1_, "%", ",")
        str1_ = Replace(str1_, "^", ",")
        str1_ = Replace(str1_, "=", ",")
        str1_ = Replace(str1_, ">", ",")
        str1_ = Replace(str1_, "<", ",")
        str1_ = Replace(str1_, "}", ",")
        str1_ = Replace(str1_, ":", ",")
        str1_ = Replace(str1_, ";", ",")
        str1_ = Replace(str1_, "`", ",")
        str1_ = Replace(str1_, "&", ",")
        str1_ = Replace(str1_, Chr(20), ",")
        str1_ = Replace(str1_, Chr(19), ",")
        str1_ = Replace(str1_, "|", ",")
        str1_ = Replace(str1_, "!", ",")
        str1_ = Replace(str1_, "~", ",")
        str1_ = Replace(str1_, "'", ",")
        str1_ = Replace(str1_, "@", ",")
        str1_ = Replace(str1_, "e", "E")
        ' For "+-" the leftmost of the two wins, and k stays 0 when neither occurs. For example,
        ' "5-2+1" gives S1=4 and S2=2, so "-" at position 2 is chosen.
        If str2 = "+-" Then
            Dim S1 As Integer = InStr(str1, "+")
            Dim S2 As Integer = InStr(str1, "-")
            If S1 = 0 And S2 = 0 Then
                k = 0
            Else
                If (S1 < S2 And S1 <> 0) Or S2 = 0 Then
                    运算符 = "+"
                    k = S1
                Else
                    If (S2 < S1 And S2 <> 0) Or S1 = 0 Then
                        运算符 = "-"
                        k = S2
                    End If
                End If
            End If
        End If
        ' The same leftmost choice is made between "*" and "/".
        If str2 = "*/" Then
            Dim S1 As Integer = InStr(str1, "*")
            Dim S2 As Integer = InStr(str1, "/")
            If S1 = 0 And S2 = 0 Then
                k = 0
            Else
                If (S1 < S2 And S1 <> 0) Or S2 = 0 Then
                    运算符 = "*"
                    k = S1
                Else
                    If (S2 < S1 And S2 <> 0) Or S1 = 0 Then
                        运算符 = "/"
                        k = S2
                    End If
                End If
            End If
        End If

        ' S tracks the leftmost nonzero position, and a zero position is skipped once S is set.
        ' With "=" absent, ">" at 5 and "<" at 3, S goes 0, 5, 3 and the operator ends as "<". If
        ' none occur, S stays 0.
        If str2 = "比较" Then
            Dim S As Object = 0, S1 As Integer = InStr(str1, "="), S2 As Integer = InStr(str1, ">")
            Dim S3 As Object = InStr(str1, "<")
            Dim S4 As Object = InStr(str1, ":")
            Dim S5 As Object = InStr(str1, ";")
            Dim S6 As Object = InStr(str1, "}")
            Dim S7 As Object = InStr(str1, Chr(19))
            If (S1 < S And S1 <> 0) Or S = 0 Then S = S1 : 运算符 = "="
            If (S2 < S And S2 <> 0) Or S = 0 Then S = S2 : 运算符 = ">"
            If (S3 < S And S3 <> 0) Or S = 0 Then S = S3 : 运算符 = "<"
            If (S4 < S And S4 <> 0) Or S = 0 Then S = S4 : 运算符 = ":"
            If (S5 < S And S5 <> 0) Or S = 0 Then S = S5 : 运算符 = ";"
            If (S6 < S And S6 <> 0) Or S = 0 Then S = S6 : 运算符 = "}"
            If (S7 < S And S7 <> 0) Or S = 0 Then S = S7 : 运算符 = Chr(19)

            k = S
        End If
        ' Any other str2 is searched for as a single literal operator.
        If 运算符 = "" Then
            Dim S1 As Integer = InStr(str1, str2)
            If S1 = 0 Then
                k = 0
            Else
                运算符 = str2
                k = S1
            End If
        End If
        ' When no operator of the group is present, the text is returned unchanged.
        If k = 0 Then Return str1
        Dim LeftPart As Object = Mid(str1_, 1, k - 1)
        Dim RightPart As Object = Mid(str1_, k + 1)

        Dim S1_ As Object = InStrRev(LeftPart, ",")
        Dim S2_ As Object = InStr(RightPart, ",")
        Dim Part1 As Object = Mid(LeftPart, S1_ + 1)
        Dim Part2 As Object
        If S2_ <> 0 Then
            Part2 = Mid(RightPart, 1, S2_ - 1)
        Else
            Part2 = Mid(RightPart, 1)
        End If
        ' Restores negative signs and exponents and drops brackets, so each part is either a
        ' number or a reference such as "4€".
        Part1 = Replace(Part1, "{", "[-")
        Part2 = Replace(Part2, "{", "[-")
        Part1 = Replace(Part1, "[", "")
        Part1 = Replace(Part1, "]", "")
        Part2 = Replace(Part2, "[", "")
        Part2 = Replace(Part2, "]", "")
        Part1 = Replace(Part1, "EA", "E+")
        Part1 = Replace(Part1, "EB", "E-")
        Part2 = Replace(Part2, "EA", "E+")
        Part2 = Replace(Part2, "EB", "E-")

        ' "`" is a unary Not, so a left operand is error 4 and the function exits with no return
        ' value.
        If Part1 <> "" And 运算符 = "`" Then
            ERRORN = 4
            ERRORTF = True
            Exit Function
        End If
        Part1 = CStr(Part1)
        Part2 = CStr(Part2)

        ' Handles a date reference "n?" paired with a string reference "n$" whose text is a date.
        ' The string is copied into DateV and its operand rewritten as a date reference, so both
        ' sides are dates.
        If InStr(Part2, "?") <> 0 And InStr(Part1, "$") <> 0 Then
            If IsDate(StrV(Val(Left(Part1, Len(Part1) - 1)))) Then
                DateN += 1
                ReDim Preserve DateV(DateN)
                DateV(DateN) = StrV(Val(Left(Part1, Len(Part1) - 1)))
                Part1 = Str(DateN) & "?"
            End If
        End If
        If InStr(Part2, "$") <> 0 And InStr(Part1, "?") <> 0 Then
            If IsDate(StrV(Val(Replace(Part2, "$", "")))) Then
                DateN += 1
                ReDim Preserve DateV(DateN)
                DateV(DateN) = StrV(Val(Replace(Part2, "$", "")))
                Part2 = Str(DateN) & "?"
            End If
        End If

        ' TRUE/FALSE become -1/0 in both operands except for +, -, "`" and comparisons. For +, -
        ' and "`" only the right operand is converted; comparisons leave both untouched.
        If 运算符 <> "-" And 运算符 <> "+" And str2 <> "`" And str2 <> "比较" Then
            Part1 = Replace(Part1, "TRUE", "-1")
            Part1 = Replace(Part1, "FALSE", "0")
            Part2 = Replace(Part2, "TRUE", "-1")
            Part2 = Replace(Part2, "FALSE", "0")
        End If
        If 运算符 = "-" Or 运算符 = "+" Or str2 = "`" Then
            Part2 = Replace(Part2, "TRUE", "-1")
            Part2 = Replace(Part2, "FALSE", "0")
        End If
        ' An empty left side before + or - is a unary sign and counts as 0. Otherwise an empty
        ' operand is error 14, except the left side of "`".
        If Part1 = "" And (运算符 = "+" Or 运算符 = "-") Then
            Part1 = 0
        ElseIf Part1 = "" And str2 <> "`" Then
            ERRORTF = True : ERRORN = 14
            Exit Function
        End If
        If Part2 = "" Then
            ERRORTF = True : ERRORN = 14
            Exit Function
        End If

        TF = False
        If Mid(Part1, 1, 1) = "-" Then
            Part1 = Trim(Part1)
            TF = True
        End If
        ' The suffix picks the table: "$" means StrV, "?" means DateV and "€" means NumberV,
        ' indexed by the text before the suffix. Anything else must parse as Double.
        If InStr(Part2, "$") <> 0 Then
            Value2 = StrV(Val(Left(Part2, Len(Part2) - 1)))
        ElseIf InStr(Part2, "?") <> 0 Then
            Value2 = DateV(Val(Left(Part2, Len(Part2) - 1)))
        ElseIf InStr(Part2, "€") <> 0 Then
            Value2 = NumberV(Val(Left(Part2, Len(Part2) - 1)))
        Else
            Value2 = CDbl(Part2)
        End If

        If InStr(Part1, "$") <> 0 Then
            Value1 = StrV(Val(Left(Part1, Len(Part1) - 1)))
        ElseIf InStr(Part1, "?") <> 0 Then
            Value1 = DateV(Val(Left(Part1, Len(Part1) - 1)))
        ElseIf InStr(Part1, "€") <> 0 Then
            Value1 = NumberV(Val(Left(Part1, Len(Part1) - 1)))
        Else
            Value1 = CDbl(Part1)
        End If
        ' Chr(20) concatenates and Chr(19) is a Like pattern match. ":" and ";" are >= and <=, "}"
        ' is <>, and "%" is Mod.
        Select Case 运算符
            Case "+"
                t = Value1 + Value2
            Case "-"
                t = Value1 - Value2
            Case "*"
                t = Value1 * Value2
            Case "/"
                t = Value1 / Value2
            Case "="
                t = (Value1 = Value2)
            Case ">"
                t = (Value1 > Value2)
            Case "<"
                t = (Value1 < Value2)
            Case ":"
                t = (Value1 >= Value2)
            Case ";"
                t = (Value1 <= Value2)
            Case "}"
                t = (Value1 <> Value2)
            Case "\"
                t = Value1 \ Value2
            Case "^"
                t = Value1 ^ Value2
            Case "%"
                t = Value1 Mod Value2
            Case "`"
                t = Not Value2
                ' Lj is set only by the Not operation.
                Lj = True
            Case "&"
                t = Value1 And Value2
            Case Chr(20)
                t = Value1 & Value2
            Case "|"
                t = Value1 Or Value2
            Case "!"
                t = Value1 Xor Value2
            Case Chr(19)
                t = Value1 Like Value2
        End Select
        ' Numeric results go to NumberV unless both operands were strings joined by + or Chr(20);
        ' those stay strings. Continuing the example, 6 is stored as NumberV(n) and the return is
        ' "[n€]" & Mid(str1, 4), giving "[n€]+1".
        If IsNumeric(t) And Not (InStr(Part2, "$") <> 0 And InStr(Part1, "$") <> 0 And (运算符 = Chr(20) Or 运算符 = "+")) Then
            NumberN += 1
            ReDim Preserve NumberV(NumberN)
            NumberV(NumberN) = t
            If S2_ <> 0 Then
                四则运算执行 = Mid(str1, 1, S1_) & "[" & Trim(Str(NumberN)) & "€]" & Mid(str1, k + S2_)
            Else
                四则运算执行 = Mid(str1, 1, S1_) & "[" & Trim(Str(NumberN)) & "€]"
            End If
        ElseIf IsDate(t) And Not (InStr(Part2, "$") <> 0 And InStr(Part1, "$") <> 0 And (运算符 = Chr(20) Or 运算符 = "+")) Then
            DateN += 1
            ReDim Preserve DateV(DateN)
            DateV(DateN) = t
            If S2_ <> 0 Then
                四则运算执行 = Mid(str1, 1, S1_) & "[" & Trim(Str(DateN)) & "?]" & Mid(str1, k + S2_)
            Else
                四则运算执行 = Mid(str1, 1, S1_) & "[" & Trim(Str(DateN)) & "?]"
            End If
        Else
            ' All remaining results are appended to StrV and spliced in as "[n$]".
            StrN += 1
            ReDim Preserve StrV(StrN)
            StrV(StrN) = t
            If S2_ <> 0 Then
                四则运算执行 = Mid(str1, 1, S1_) & "[" & Trim(Str(StrN)) & "$]" & Mid(str1, k + S2_)
            Else
                四则运算执行 = Mid(str1, 1, S1_) & "[" & Trim(Str(StrN)) & "$]"
            End If
        End If
        ' Re-encodes negative signs and exponents so the next call sees the same "{", EA and EB
        ' forms this one accepted.
        Return Replace(Replace(Replace(四则运算执行, "[-", "{"), "E+", "EA"), "E-", "EB")
' The error exit returns "ERROR#" followed by the error number and raises ERRORTF.
A:
        ERRORN = Err.Number
        四则运算执行 = "ERROR#" & Str(Err.Number)
        ERRORTF = True
    End Function

End Class
