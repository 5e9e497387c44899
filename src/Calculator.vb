' Holds the calculator's parser state (error position and flags, typed value stores, variable
' tables, function names) and resolves tagged tokens in M to stored values.
Option Explicit On 
Option Strict Off

Partial Public Class Calculator

    Private x0 As Integer, y0 As Integer '用以记录出错的列、行
    Private ERRORTF As Boolean
    Private Lj As Boolean
    Private ERRORN As Integer

    Private StrV() As String '数组变量存储
    Private StrN As Integer '数组
    Private DateV() As Date
    Private DateN As Integer
    Private NumberV() As Double
    Private NumberN As Integer

    '用于各种系统信息
    Private 语句号 As Integer
    Private BLValue() As Object
    Private BLName() As String
    Private BLN As Integer

    Private JD As Integer
    Private JQB As String
    Private Const BLMax As Integer = 255
    Private Const NameLenMax As Integer = 15
    Private Const FunMax As Integer = 114
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds FunMax + 1 = 115 names.
    ''' </summary>
    Private FunStr(FunMax) As String
    Private M() As Object
    Private HS As Boolean
    Private 数据提取B As String 'DataSeek_function
    Private Professional As Boolean = False

    ''' <summary>
    ''' Replaces M(i) with a stored value when it carries a tag: ? reads DateV, € reads NumberV, $
    ''' reads StrV. Val of the text before the last character is the index, so "3€" gives
    ''' NumberV(3).
    ''' </summary>
    Private Sub 解括号辅助(ByRef i As Integer)
        If InStr(M(i), "?") Then M(i) = DateV(Val(Left(M(i), Len(M(i)) - 1)))
        If InStr(M(i), "€") Then M(i) = NumberV(Val(Left(M(i), Len(M(i)) - 1)))
        If InStr(M(i), "$") Then M(i) = StrV(Val(Left(M(i), Len(M(i)) - 1)))
    End Sub

End Class
