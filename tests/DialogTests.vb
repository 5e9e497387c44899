Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms
Imports VelviDor
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Jobs 9 and 12: the dialogs run for real (under Xvfb); a timer started before the call types
' the answer into the open form and clicks its accept button.
Public Class DialogTests
    Private ReadOnly calculator As New Calculator()

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("zh-CN")
    End Sub

    ''' <summary>
    ''' Runs dialog on the test thread while the timer answers it; a Forms timer ticks through the
    ''' message loop, which the modal dialog keeps pumping.
    ''' </summary>
    Private Shared Function Answer(Of T)(typed As String, dialog As Func(Of T)) As T
        ' The 300 ms wait gives the dialog time to open before the first tick.
        Dim timer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                For Each form As Form In Application.OpenForms
                    ' Only the dialog is expected to have an accept button, so other open forms
                    ' are skipped.
                    If form.AcceptButton Is Nothing Then Continue For
                    ' Stopping before the click keeps a later tick from answering the same form
                    ' twice.
                    timer.Stop()
                    ' Only direct child TextBoxes are filled; when typed is Nothing, each box is
                    ' left with empty text.
                    For Each box As TextBox In form.Controls.OfType(Of TextBox)()
                        box.Text = typed
                    Next
                    form.AcceptButton.PerformClick()
                    Exit For
                Next
            End Sub
        timer.Start()
        Try
            Return dialog()
        Finally
            ' Disposing in Finally stops the timer even if the dialog throws, so it can't fire
            ' during a later test.
            timer.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub Job09_MessageBoxAndInputBoxAnswersJoinTheExpression()
        ' Accepting the message box adds 6, so 1+6 gives " 7".
        Assert.Equal(" 7", Answer(Nothing, Function() calculator.CalculateLine("1+MSGBOX(""hi"",4)")))
        Assert.Equal("""Ann""", Answer("Ann", Function() calculator.CalculateLine("INPUTBOX(""Your name?"",""T"",""def"")")))
        ' The typed "21" is used as a number, so the result is " 42".
        Assert.Equal(" 42", Answer("21", Function() calculator.CalculateLine("INPUTBOX(""Age?"")*2")))
    End Sub

    <Fact>
    Public Sub Job12_AboutReturnsWhenClosed()
        ' The test passes as long as About returns once its form has been accepted.
        Answer(Of Boolean)(Nothing, Function()
                                        calculator.About()
                                        Return True
                                    End Function)
    End Sub
End Class
