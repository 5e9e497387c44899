' Helpers of the Calculator class that pull quoted string literals and #-delimited date literals
' out of expression text, check where placeholders and parentheses sit, and swap names for other
' text. 数据提取 stores each literal in StrV or DateV, counted by StrN and DateN, and leaves a
' numbered placeholder such as "(3$)" or "(2?)" in the working text. It also keeps a parallel copy
' in 数据提取B where the mark is a space. The checker looks for the "$" and "?" marks that those
' placeholders carry. Failures set the shared ERRORTF flag and ERRORN code.
Option Explicit

Imports Microsoft.VisualBasic.Information
Imports System.Math

Partial Public Class Calculator
    '错误参数
    '字符串数组名/字符串定数序列
    '内存日历变量名/日期值序列
    '内存变量名/内存变量值序列
    'BLN函数数组管理数据
    '函数数量:114
    '函数名
    '协助数据提取
    ''' <summary>
    ''' Returns True when the text breaks a placement rule around literal placeholders and
    ''' parentheses; True means an error and False means none was found.
    ''' </summary>
    Private Function 日期字符串连续错误检验( _
                            ByVal X As Object) As Boolean
        ' Every digit becomes "1", so one pattern covers any number; "12(" becomes "11(" and
        ' matches "1(".
        Dim Y As String
        Y = Replace(X, "1", "1")
        Y = Replace(Y, "2", "1")
        Y = Replace(Y, "3", "1")
        Y = Replace(Y, "4", "1")
        Y = Replace(Y, "5", "1")
        Y = Replace(Y, "6", "1")
        Y = Replace(Y, "7", "1")
        Y = Replace(Y, "8", "1")
        Y = Replace(Y, "9", "1")
        Y = Replace(Y, "0", "1")
        ' Rejects a number written straight against a parenthesis, such as "2(" or ")5".
        If InStr(Y, "1(") <> 0 Or InStr(Y, ")1") <> 0 Then
            Return True
        End If
        ' "?" and "€" are folded into "$" so that every placeholder mark is tested with the same
        ' patterns.
        Y = Replace(Y, "?", "$")
        Y = Replace(Y, "€", "$")
        If InStr(Y, "$1") <> 0 Then
            Return True
        End If
        ' With the digits gone, any marks that were separated only by digits now touch, which the
        ' checks below test.
        Y = Replace(Y, "1", "")
        If InStr(Y, Chr(14) & "$") <> 0 Then
            Return True
        End If
        ' Lowercase letters are removed so that a name between two tokens does not hide them;
        ' ")ab(" becomes ")(" and is caught further down.
        Y = Replace(Y, "a", "")
        Y = Replace(Y, "b", "")
        Y = Replace(Y, "c", "")
        Y = Replace(Y, "d", "")
        Y = Replace(Y, "e", "")
        Y = Replace(Y, "f", "")
        Y = Replace(Y, "g", "")
        Y = Replace(Y, "h", "")
        Y = Replace(Y, "i", "")
        Y = Replace(Y, "j", "")
        Y = Replace(Y, "k", "")
        Y = Replace(Y, "l", "")
        Y = Replace(Y, "m", "")
        Y = Replace(Y, "n", "")
        Y = Replace(Y, "o", "")
        Y = Replace(Y, "p", "")
        Y = Replace(Y, "q", "")
        Y = Replace(Y, "r", "")
        Y = Replace(Y, "s", "")
        Y = Replace(Y, "t", "")
        Y = Replace(Y, "u", "")
        Y = Replace(Y, "v", "")
        Y = Replace(Y, "w", "")
        Y = Replace(Y, "x", "")
        Y = Replace(Y, "y", "")
        Y = Replace(Y, "z", "")
        If InStr(Y, ")" & Chr(14)) <> 0 Then
            Return True
        End If
        If InStr(Y, ")(") <> 0 Then
            Return True
        End If
        If InStr(Y, ")" & Chr(34)) <> 0 Then
            Return True
        End If
        If InStr(Y, ")#") <> 0 Then
            Return True
        End If
        ' Two marks left side by side after digits and letters are removed means two placeholders
        ' with nothing between them.
        If InStr(Y, "$$") <> 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Removes every occurrence of NTN(FunStr(i)) for i from 1 to FunMax; index 0 is not visited.
    ''' </summary>
    Private Function 函数名替换2(ByVal T As Object)
        Dim i As Object
        For i = 1 To FunMax
          If InStr(T, NTN(FunStr(i))) <> 0 Then
            T = Replace(T, NTN(FunStr(i)), "")
          End If
        Next
        Return T
    End Function
    ''' <summary>
    ''' With OPT = 0 each literal is stored and replaced by a numbered placeholder. With OPT = 1 it
    ''' is replaced by " 1 ". Other values use placeholders but leave the stored slot empty. The
    ''' counters grow in every mode.
    ''' </summary>
    Private Function 数据提取(ByVal A As Object, _
    Optional ByVal OPT As Integer = 0) As String
        On Error GoTo L0
        Dim T As Object
        Dim T3 As Object
        Dim T4 As Object
        Dim T5 As Object
        Dim T6 As Object
        '备份提取数据
        T = A
        数据提取B = A
        '提取字符串常量
        While InStr(T, Chr(34)) <> 0
            T3 = T
            T4 = InStr(T3, Chr(34))
            T3 = Mid(T3, T4 + 1)
            T5 = InStr(T3, Chr(34))
            ' An opening quote with no closing quote gives error 9.
            If T5 = 0 Then
                ERRORTF = True
                ERRORN = 9
                Return "ERROR#9"
            End If
            ' For 'a"bc"', T4 = 2, T5 = 3 and T6 = Mid(T, 2, 4) = '"bc"', which keeps both quotes.
            T6 = Mid(T, T4, T5 + 1)
            StrN = StrN + 1
            ReDim Preserve StrV(StrN)
            If OPT = 0 Then
                StrV(StrN) = Replace(T6, Chr(34), "")
            End If
            If OPT <> 1 Then
                ' Trim removes the leading space that Str adds to positive numbers, giving "(1$)"
                ' rather than "( 1$)".
                T = Replace(T, T6, "(" & Trim(Str(StrN)) & "$)")
                数据提取B = Replace(数据提取B, T6, "(" & _
                Trim(Str(StrN)) & " )")
            Else
                T = Replace(T, T6, " 1 ")
            End If
        End While
        '提取日期常量
        While InStr(T, "#") <> 0
            T3 = T
            T4 = InStr(T3, "#")
            T3 = Mid(T3, T4 + 1)
            T5 = InStr(T3, "#")
            If T5 = 0 Then
                ERRORTF = True
                ERRORN = 12
                Return "ERROR#12"
            End If
            T6 = Mid(T, T4, T5 + 1)
            DateN = DateN + 1
            ReDim Preserve DateV(DateN)
            If OPT = 0 Then
                Dim 日期字符串 As String
                日期字符串 = Replace(T6, "#", "")
                ' The date text is checked with IsDate only when OPT = 0, because that is the only
                ' mode that stores it.
                If IsDate(日期字符串) Then
                    DateV(DateN) = 日期字符串
                Else
                    ERRORN = 9999
                    ERRORTF = True
                    Return "ERROR#13"
                End If
            End If
            If OPT <> 1 Then
                T = Replace(T, T6, "(" & Trim(Str(DateN)) & "?)")
                数据提取B = Replace(数据提取B, T6, "(" & _
                Trim(Str(DateN)) & " )")
            Else
                T = Replace(T, T6, " 1 ")
            End If
        End While
        Return T
' Any runtime error records Err.Number in ERRORN and sets ERRORTF.
L0:     ERRORN = Err.Number
        ERRORTF = True
    End Function
    ''' <summary>
    ''' Builds one table of variable names with their values (H False) and function names (H True).
    ''' A selection sort orders it longest first and keeps F, RF and H aligned. Replacing longest
    ''' first means a name is handled before any shorter name inside it could split it.
    ''' </summary>
    Private Function 标识附还原(ByVal X As String) As String
        Dim F(0) As String
        Dim H(0) As Boolean
        Dim RF(0) As Object
        ReDim F(BLN + FunMax + 1)
        ReDim H(BLN + FunMax + 1)
        ReDim RF(BLN + FunMax + 1)
        Dim i As Integer
        For i = 1 To FunMax
          F(BLN + i) = FunStr(i)
          H(BLN + i) = True
        Next
        For i = 0 To BLN
          F(i) = BLName(i)
          H(i) = False
          RF(i) = BLValue(i)
        Next
        Dim ii As Integer
        Dim iii As Integer
        Dim T As Object
        For ii = 0 To BLN + FunMax - 1
          iii = ii
          For i = ii + 1 To BLN + FunMax
              If Len(F(iii)) < Len(F(i)) Then iii = i
          Next
          If iii <> ii Then
            T = F(ii)
            F(ii) = F(iii)
            F(iii) = T
            T = RF(ii)
            RF(ii) = RF(iii)
            RF(iii) = T
            T = H(ii)
            H(ii) = H(iii)
            H(iii) = T
          End If
        Next
        For i = 0 To BLN + FunMax
            ' Empty names are skipped. Function names are replaced with NTN of the name, and
            ' variable names with their value from BLValue.
            If InStr(X, F(i)) <> 0 And F(i) <> "" And H(i) = True Then
              X = Replace(X, F(i), NTN(F(i)))
            ElseIf InStr(X, F(i)) <> 0 And F(i) <> "" And H(i) = False Then
              X = Replace(X, F(i), RF(i))
            End If
        Next
        Return X
    End Function
    ''' <summary>
    ''' Reorders BLName from index 1 to BLN by descending length, in place. The input text is
    ''' returned unchanged.
    ''' </summary>
    Private Function 变量还原(ByVal A As String) As String
        Dim i As Object
        Dim ii As Object
        Dim T As Object
        '变量排序
        '先初始化变量排列
        For i = 1 To BLN - 1
           T = i
           For ii = i + 1 To BLN
              If Len(BLName(T)) < Len(BLName(ii)) Then T = ii
           Next
           If T <> i Then
             Dim X
             X = BLName(i)
             BLName(i) = BLName(T)
             BLName(T) = X
           End If
        Next
        Return A
    End Function
    ''' <summary>
    ''' A name is rejected if it exactly equals any FunStr entry from 0 to FunMax or one of the
    ''' listed reserved words.
    ''' </summary>
    Private Function 变量名合法性检查(ByVal 变量名 As Object) As Boolean
        Dim i As Object
        Dim 结果 As Boolean = True
        For i = 0 To FunMax
          If FunStr(i) = 变量名 Then 结果 = False
        Next
        If 变量名 = "E" Then 结果 = False
        If 变量名 = "PI" Then 结果 = False
        If 变量名 = "NOT" Then 结果 = False
        If 变量名 = "AND" Then 结果 = False
        If 变量名 = "MOD" Then 结果 = False
        If 变量名 = "OR" Then 结果 = False
        If 变量名 = "XOR" Then 结果 = False
        If 变量名 = "LIKE" Then 结果 = False
        If 变量名 = "PRINT" Then 结果 = False
        If 变量名 = "DIM" Then 结果 = False
        Return 结果
    End Function
    ''' <summary>
    ''' Joins the product text with vbCrLf and shows it in a modal information message box.
    ''' </summary>
    Public Sub About()
        Dim X As String = "随想表达式计算类库4.0系列含有以下产品：" & vbCrLf
        X = X & "COM版、托管代码版、嵌入式托管代码版" & vbCrLf
        X = X & "本产品为：嵌入式托管代码版，版本：4.0.2004.0910" & vbCrLf
        X = X & "(c)2002-2004 ixvonix 随想软件 版权所有。" & vbCrLf
        X = X & "http://www.calc-lib.example" & vbCrLf
        X = X & "mailto:support@calc-lib.example" & vbCrLf
        X = X & "mailto:calc-lib@mail.example"
        MsgBox(X, MsgBoxStyle.Information, "关于随想表达式计算类库系列")
    End Sub
End Class
