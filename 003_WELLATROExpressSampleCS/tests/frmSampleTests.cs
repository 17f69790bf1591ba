/*
 * Drives the sample form through its buttons. It parses the expression and checks the variable
 * labels and inputs, then calculates and checks the result, then edits the expression and checks
 * that the old result is cleared.
 */
using System.Windows.Forms;
using Xunit;

namespace WELLATROExpressSampleCS.Tests
{
    public class frmSampleTests
    {
        [Fact]
        public void ParseDetectsVariablesThenEvaluateShowsTheResultUntilTheExpressionIsEdited()
        {
            using (frmSample form = new frmSample())
            {
                // Showing the form first ensures its controls exist before they are looked up by
                // name.
                form.Show();
                Button btnCalculate = (Button)form.Controls["btnCalculate"];
                // Calculate stays disabled until a parse has run.
                Assert.False(btnCalculate.Enabled);

                ((Button)form.Controls["btnParse"]).PerformClick();
                Assert.Equal("x5 (System.Double)", form.Controls["lblX1"].Text);
                Assert.Equal("x2 (System.Double)", form.Controls["lblX2"].Text);
                Assert.Equal("x3 (System.Double)", form.Controls["lblX3"].Text);
                Assert.Equal("x4 (System.Double)", form.Controls["lblX4"].Text);
                Assert.Equal("", form.Controls["lblX5"].Text);
                // Only four variables are listed, so the fifth input is disabled.
                Assert.False(form.Controls["txtX5"].Enabled);

                btnCalculate.PerformClick();
                Assert.Equal("4.1", form.Controls["txtResult"].Text);

                // Editing the expression undoes the earlier parse.
                form.Controls["txtExpression"].Text = "x1*2";
                Assert.Equal("", form.Controls["txtResult"].Text);
                Assert.False(btnCalculate.Enabled);
            }
        }
    }
}
