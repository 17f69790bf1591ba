Imports WELLATRO.Express.Pro
Imports WELLATRO.Express.Pro.Exceptions


Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private m_lNVariablesCount As Integer = 0
    'Main Parser class.
    Private m_cParser As Parser
    Private m_oExpressionTree As ExpressionTree

    ''' <summary>
    ''' Holds one value per parser variable, by position: index 0 is x1 through index 4 is x5, in
    ''' the order they are added in Form1_Load.
    ''' </summary>
    Private m_aValues() As Object

    <STAThread()> Public Shared Sub Main()
        Application.Run(My.Forms.Form1)
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_lNVariablesCount = 4

        '5 variables, upper bound 4.
        ReDim m_aValues(m_lNVariablesCount)

        'In order to use the parser in current thread initialize it into "Load" function.
        m_cParser = New Parser


        'Example of adding new function
        m_cParser.Functions.Add(New GetFullNameFunction)

        'Add variables to the parser
        m_cParser.Variables.Add(New Variable("x1", GetType(Double)))
        m_cParser.Variables.Add(New Variable("x2", GetType(DateTime)))
        m_cParser.Variables.Add(New Variable("x3", GetType(String)))
        m_cParser.Variables.Add(New Variable("x4", GetType(Boolean)))
        'Adding custom type.
        m_cParser.Variables.Add(New Variable("x5", GetType(CustomerData)))

        'x5 can also be written as myCustomer in the expression.
        m_cParser.Variables(4).Aliases.Add("myCustomer")

        txtX1.Text = "1"
        ' Today's date at midnight, so Now()>x2 is true and the default expression yields " was
        ' here ".
        txtX2.Text = Date.Now.Date.ToLongDateString
        txtX3.Text = "Testing"
        Me.cmbX4.SelectedIndex = 0

        txtX5first.Text = "John"
        txtX5last.Text = "Doe"

        '"GetFullName" is the function that takes CustomerData type and checks x4 value.
        txtExpression.Text = "GetFullName(x5, x4) + If(Now()>x2, "" was here "", "" will be here "") + ""on "" + Format(x2, ""MM/dd/yyyy"")"
    End Sub

    Private Sub btnCalculate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCalculate.Click
        Dim bFoundError As Boolean = False
        Try
            m_oExpressionTree = m_cParser.Parse(txtExpression.Text)
        Catch pex As ParseException
            Dim sError As String = pex.Message
            bFoundError = True
            ' A position of -1 means the error has no character location, so no token or caret is
            ' reported.
            If pex.InvalidCharacterPosition > -1 Then
                sError &= vbNewLine & _
                    "Invalid token: " & pex.InvalidToken.ToString & vbNewLine & _
                    "Character position: " & pex.InvalidCharacterPosition.ToString
            End If

            ' Only this subclass reports which argument had the wrong type.
            If TypeOf pex Is InvalidArgumentTypeException Then
                sError &= vbNewLine & "Invalid Argument: " & DirectCast(pex, InvalidArgumentTypeException).InvalidArgumentIndex.ToString
            End If

            MessageBox.Show(sError)
            txtExpression.Focus()
            If pex.InvalidCharacterPosition > -1 Then
                ' Zero-length selection puts the caret at the offending character.
                txtExpression.Select(pex.InvalidCharacterPosition, 0)
            End If
        Catch ex As Exception
            bFoundError = True
            MessageBox.Show(ex.Message)
        End Try

        ' Evaluate only after a successful parse; otherwise m_oExpressionTree is Nothing or left
        ' from an earlier expression.
        If bFoundError = False Then
            Try
                'Assign values and pass them into ExpressionTree.Evaluate function.
                m_aValues(0) = Convert.ToDouble(txtX1.Text)
                m_aValues(1) = Convert.ToDateTime(txtX2.Text)
                m_aValues(2) = txtX3.Text
                ' Index 0 of cmbX4 is "true", so the comparison turns the selection into the Boolean
                ' value of x4.
                m_aValues(3) = Me.cmbX4.SelectedIndex = 0
                m_aValues(4) = New CustomerData(txtX5first.Text, txtX5last.Text)

                txtResult.Text = m_oExpressionTree.Evaluate(m_aValues).ToString
            Catch pex As EvaluateException
                MessageBox.Show(pex.Message)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

        End If


    End Sub
End Class
