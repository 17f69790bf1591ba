Imports System.Windows.Forms
Imports WELLATRO.Express.Pro
Imports WELLATRO.Express.Pro.Exceptions
Imports Xunit

Public Class Form1Tests
    <Fact>
    Public Sub EvaluateExpressionPutsTheSentenceInTheResultBox()
        Using form As New Form1()
            form.Show()
            ' The expected suffix is built from today's date in the MM/dd/yyyy pattern that the
            ' typed expression also passes to Format, so the test holds on any day.
            Dim sWasHere As String = " was here on " & Date.Today.ToString("MM/dd/yyyy")
            Dim btnCalculate As Button = DirectCast(form.Controls("btnCalculate"), Button)

            ' The first click evaluates the form's starting expression, which the assertion
            ' expects to put the first name first.
            btnCalculate.PerformClick()
            Assert.Equal("John Doe" & sWasHere, form.Controls("txtResult").Text)

            ' x4 false, and the alias in place of x5.
            DirectCast(form.Controls("cmbX4"), ComboBox).SelectedIndex = 1
            form.Controls("txtExpression").Text = "GetFullName(myCustomer, x4) + "" was here on "" + Format(x2, ""MM/dd/yyyy"")"
            btnCalculate.PerformClick()
            ' With x4 false, GetFullName takes its second branch and yields "Doe, John".
            Assert.Equal("Doe, John" & sWasHere, form.Controls("txtResult").Text)

            ' A value of x1 that is not a number is reported in a message box, not thrown.
            form.Controls("txtX1").Text = "abc"
            Dim bShown As Boolean = False
            ' The box is modal and would block PerformClick, so the timer ticks inside its message
            ' loop every 100 ms and closes any open form other than the test form.
            Using tmrClose As New Timer() With {.Interval = 100, .Enabled = True}
                AddHandler tmrClose.Tick, Sub()
                                              Dim oBox As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form)
                                              If oBox IsNot Nothing Then bShown = True : oBox.Close()
                                          End Sub
                btnCalculate.PerformClick()
            End Using
            Assert.True(bShown)
        End Using
    End Sub

    <Fact>
    Public Sub GetFullNameJoinsTheNamesByTheBooleanAndTakesOnlyItsTypes()
        Dim cParser As New Parser()
        cParser.Functions.Add(New GetFullNameFunction())
        cParser.Variables.Add(New Variable("c", GetType(CustomerData)))
        cParser.Variables.Add(New Variable("b", GetType(Boolean)))
        cParser.Variables.Add(New Variable("d", GetType(Double)))
        Dim oTree As ExpressionTree = cParser.Parse("GetFullName(c, b)")
        Dim oCustomer As New CustomerData("Ann", "Lee")

        ' Evaluate takes values in the order the variables were added, so d gets 0.0 even though
        ' the expression does not use it.
        Assert.Equal("Ann Lee", oTree.Evaluate(New Object() {oCustomer, True, 0.0}))
        Assert.Equal("Lee, Ann", oTree.Evaluate(New Object() {oCustomer, False, 0.0}))
        Dim ex As InvalidArgumentTypeException = Assert.Throws(Of InvalidArgumentTypeException)(Function() cParser.Parse("GetFullName(d, b)"))
        ' GetInvalidArgument returns the zero-based index 0 for the first argument, but the
        ' exception reports 1; likewise 1 becomes 2 below.
        Assert.Equal(1, ex.InvalidArgumentIndex)
        ex = Assert.Throws(Of InvalidArgumentTypeException)(Function() cParser.Parse("GetFullName(c, d)"))
        Assert.Equal(2, ex.InvalidArgumentIndex)
    End Sub
End Class
