Imports System.Globalization
Imports System.Threading
Imports VelviDor
Imports Xunit

' One test a job of JOBS.md, through the library's public calls, then the rules, branches and
' error paths that the jobs rest on. Results are those of the zh-CN culture.
Public Class CalculatorTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own
    ''' Calculator and no variables carry over from another test.
    ''' </summary>
    Private ReadOnly calculator As New Calculator()

    ''' <summary>
    ''' Every expected string here assumes the zh-CN culture, for example the "#2024/1/15#" date
    ''' form and the "￥" currency sign, so the culture is set before any call.
    ''' </summary>
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("zh-CN")
    End Sub

    ''' <summary>
    ''' Takes arguments in pairs of input and expected result, so the count must be even; an odd
    ''' last input would push i + 1 past the end of the array. For example, ("1+2*3", " 7") checks
    ''' that CalculateLine("1+2*3") returns " 7".
    ''' </summary>
    Private Sub AssertLines(ParamArray expectations As String())
        For i As Integer = 0 To expectations.Length - 1 Step 2
            Assert.Equal(expectations(i + 1), calculator.CalculateLine(expectations(i)))
        Next
    End Sub

    <Fact>
    Public Sub Job01_Arithmetic()
        ' A non-negative number comes back with a leading space and a negative one with its minus
        ' sign in that place, as " 7" and "-3" show.
        AssertLines("1+2*3", " 7", "(1+2)*3", " 9", "2^10", " 1024", "10 MOD 3", " 1", "7\2", " 3",
                    "-5+2", "-3", "1E+3*2", " 2000", "PI", " 3.14159265358979")
    End Sub

    <Fact>
    Public Sub Job02_ComparisonAndLogic()
        ' Booleans come back as True or False with no leading space.
        AssertLines("3>2", "True", "3<>2", "True", """abc"" LIKE ""a*""", "True", "1=1 AND 2=3", "False",
                    "NOT TRUE", "False", "TRUE AND FALSE", "False", "TRUE XOR TRUE", "False")
    End Sub

    <Fact>
    Public Sub Job03_Text()
        ' Text results come back wrapped in double quotes.
        AssertLines("""ab"" & ""cd""", """abcd""", "UCASE(LEFT(""hello"",3))", """HEL""",
                    "REPLACE(""hello"",""l"",""L"")", """heLLo""", "INSTR(""hello"",""l"")", " 3",
                    "LEN(""abc"")", " 3")
    End Sub

    <Fact>
    Public Sub Job04_DatesAndTimes()
        ' A date written in ISO form comes back in the culture's short date form, still between #
        ' marks.
        AssertLines("#2024-01-15#", "#2024/1/15#", "YEAR(#2024-01-15#)", " 2024",
                    "DATESERIAL(2024,2,3)", "#2024/2/3#", "WEEKDAYNAME(2)", """星期一""",
                    "DATEADD(""d"",1,#2024-01-15#)", "#2024/1/16#",
                    "DATEDIFF(""d"",#2024-01-01#,#2024-01-15#)", " 14", "DATEPART(""m"",#2024-03-15#)", " 3")
    End Sub

    <Fact>
    Public Sub Job05_Mathematics()
        AssertLines("SQR(16)", " 4", "ROUND(2.567,2)", " 2.57", "INT(-2.5)", "-3", "HEX(255)", """FF""",
                    "RGB(1,2,3)", " 197121")
    End Sub

    <Fact>
    Public Sub Job06_Finance()
        ' A fraction below one loses its leading zero, as " .130662386289548" shows.
        AssertLines("PMT(0.01,12,1000)", "-88.8487886783417", "NPV(0.1,100,200)", " 256.198347107438",
                    "IRR(-100,60,60,0.1)", " .130662386289548", "SLN(1000,100,5)", " 180",
                    "MIRR(-100,60,60,0.1,0.1)", " .122497216032182")
    End Sub

    <Fact>
    Public Sub Job07_Formatting()
        AssertLines("FORMATNUMBER(1234.5678,2)", """1,234.57""", "FORMATCURRENCY(1234.5,2)", """￥1,234.50""",
                    "FORMATDATETIME(#2024-01-15#,1)", """2024年1月15日""",
                    "FORMAT(1+2.14159,""0.00"")", """3.14""", "FORMAT(3.14159,""0.00"")", """3.14""")
    End Sub

    <Fact>
    Public Sub Job08_Choice()
        ' An index past the end of the list is reported as ERROR#5; CalculateLine gives only the
        ' error number.
        AssertLines("IIF(1>2,""a"",""b"")", """b""", "CHOOSE(2,""a"",""b"")", """b""",
                    "SWITCH(1>2,""a"",2>1,""b"")", """b""", "CHOOSE(3,""a"",""b"")", "ERROR#5")
    End Sub

    <Fact>
    Public Sub Job10_Scripts()
        ' Calculate runs a whole script: each PRINT or bare expression adds a result line, and the
        ' lines are joined with vbCrLf.
        Assert.Equal(" 7", calculator.Calculate("A=2" & vbCrLf & "B=A*3" & vbCrLf & "PRINT B+1"))
        ' A colon separates statements on one line, and a bare variable name prints its value.
        Assert.Equal(" 25", calculator.Calculate("X=5:Y=X^2:Y"))
        Assert.Equal(" 2" & vbCrLf & " 4", calculator.Calculate("1+1" & vbCrLf & "2+2"))
        ' A trailing " _" joins the next line to this statement, so A becomes 1+2.
        Assert.Equal(" 3", calculator.Calculate("A=1 _" & vbCrLf & "+2" & vbCrLf & "A"))
        Assert.Equal(" 1", calculator.Calculate("PRINT 1 ' note"))
        ' Script errors carry a second number after the comma, which is the number of the failing
        ' statement.
        Assert.Equal("ERROR#15,1", calculator.Calculate("1A=3"))
        Assert.Equal("ERROR#8,2", calculator.Calculate("A=1" & vbCrLf & "PRINT A+""x"""))
        ' Names of functions or constants can't be assigned, so they give the same ERROR#15 as a
        ' malformed name.
        Assert.Equal("ERROR#15,1", calculator.Calculate("SIN=1"))
    End Sub

    <Fact>
    Public Sub Job11_ErrorReports()
        AssertLines("", "ERROR#7", "1+", "ERROR#14", "(1+2", "ERROR#2", "1+2)", "ERROR#1", "FOO(1)", "ERROR#3",
                    """abc", "ERROR#9", "#2024-13-45#", "ERROR#13", "LEFT(""abc"")", "ERROR#10")
    End Sub

    <Fact>
    Public Sub Job13_ProfessionalFunctionsStayLocked()
        ' These functions answer like unknown names with ERROR#3.
        AssertLines("AVERAGE(1,2,6)", "ERROR#3", "MAX(1,5,3)", "ERROR#3", "ATN(1)", "ERROR#3", "HSIN(1)", "ERROR#3")
    End Sub

    <Fact>
    Public Sub OperatorsOfOneLevelRunLeftToRightAndASignBindsToItsNumber()
        AssertLines("5-2+1", " 4", "8/2*2", " 8", "2*3^2", " 18", "2*-3", "-6")
    End Sub

    <Fact>
    Public Sub TrueAndFalseBesideKeywordsPassTheCheckButTwoValuesInARowDoNot()
        AssertLines("TRUE AND 1=1", "True", "NOT TRUE AND FALSE", "False", "TRUE OR FALSE", "True",
                    "TRUE TRUE", "ERROR#3")
    End Sub

    <Fact>
    Public Sub FunctionArgumentCountsAreChecked()
        ' A missing argument gives ERROR#10, an extra one gives ERROR#5, and an empty last
        ' argument gives ERROR#14.
        AssertLines("LEN(""a"",""b"")", "ERROR#5", "LEN()", "ERROR#10", "SLN(1,2,3,4)", "ERROR#5",
                    "SLN(1,2)", "ERROR#10", "SLN(1,2,)", "ERROR#14", "CHOOSE(0,""a"",""b"")", "ERROR#5",
                    "SWITCH(1>2,""a"")", "ERROR#5", "SWITCH(1>2,""a"",1)", "ERROR#5")
    End Sub

    <Fact>
    Public Sub ValuesOfTheWrongKindAndUnclosedLiteralsAreErrors()
        AssertLines("1+""x""", "ERROR#8", "#2024", "ERROR#12", "1$", "ERROR#3", "FORMAT(#2024-01-15#,""yyyy"")", """2024""")
    End Sub

    <Fact>
    Public Sub ScriptsKeepVariablesAndNumberErrorsByStatement()
        Assert.Equal(" 2", calculator.Calculate("A=1" & vbCrLf & "A=A+1" & vbCrLf & "A"))
        ' The leading blank line is not counted, so "1+" is reported as statement 1.
        Assert.Equal("ERROR#14,1", calculator.Calculate(vbCrLf & "1+"))
        ' Reading a variable that was never assigned gives ERROR#3.
        Assert.Equal("ERROR#3,2", calculator.Calculate("A=1" & vbCrLf & "B"))
        Assert.Equal("ERROR#2,1", calculator.Calculate("A=(1"))
        Assert.Equal("ERROR#15,1", calculator.Calculate("A B=1"))
        Assert.Equal("ERROR#15,1", calculator.Calculate("PI=1"))
        Assert.Equal("ERROR#3,1", calculator.Calculate("PRINT 1$"))
    End Sub
End Class
