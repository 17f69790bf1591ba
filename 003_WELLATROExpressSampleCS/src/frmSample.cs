/*
 * A Windows Forms window parses a typed expression against five registered double variables, x1 to
 * x5, and then evaluates it with values typed into up to five text boxes. Load creates the parser,
 * registers the variables and fills in sample inputs. Parse builds the expression tree, keeps the
 * list of variables it uses, and relabels the boxes so that box i belongs to the i-th used
 * variable. Calculate converts each box's text according to that variable's type and evaluates the
 * tree. Editing the expression drops the tree, so Parse must run again before Calculate is
 * enabled.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using WELLATRO.Express.Pro;
using WELLATRO.Express.Pro.Exceptions;

namespace WELLATROExpressSampleCS
{
	public class frmSample : System.Windows.Forms.Form
	{
		internal System.Windows.Forms.Label lblExpression;
		internal System.Windows.Forms.Label lblX4;
		internal System.Windows.Forms.TextBox txtX3;
		internal System.Windows.Forms.Label lblX3;
		internal System.Windows.Forms.TextBox txtX2;
		internal System.Windows.Forms.Label lblX2;
		internal System.Windows.Forms.TextBox txtX1;
		internal System.Windows.Forms.Label lblX1;
		internal System.Windows.Forms.Label lblVariables;
		internal System.Windows.Forms.TextBox txtResult;
		internal System.Windows.Forms.Button btnCalculate;
		internal System.Windows.Forms.TextBox txtExpression;

		private System.Windows.Forms.TextBox txtX4;
		private System.ComponentModel.Container components = null;

		/// <summary>
		/// Created in Load, so the parse handler depends on Load having run first.
		/// </summary>
		private Parser							m_cParser;
		/// <summary>
		/// Null means there is no usable tree. Parse sets it and any edit to the expression clears
		/// it.
		/// </summary>
		private ExpressionTree					m_oExpressionTree;
		internal System.Windows.Forms.Button btnParse;
		private System.Windows.Forms.TextBox txtX5;
		internal System.Windows.Forms.Label lblX5;
		/// <summary>
		/// Holds the variables used by the last successful parse. Calculate writes values into it
		/// by index.
		/// </summary>
		private VariableValuesCollection		m_oVariables;

		/// <summary>
		/// Filled in the constructor so the handlers can reach the label and box for variable i by
		/// index.
		/// </summary>
		private System.Windows.Forms.Label[]	lblX = new System.Windows.Forms.Label[5];
		private System.Windows.Forms.TextBox[]	txtX = new System.Windows.Forms.TextBox[5];

		public frmSample()
		{
			InitializeComponent();

			// Index order must follow x1 to x5, because Parse and Calculate pair index i with the
			// i-th used variable.
			lblX[0] = lblX1;
			lblX[1] = lblX2;
			lblX[2] = lblX3;
			lblX[3] = lblX4;
			lblX[4] = lblX5;
			
			txtX[0] = txtX1;
			txtX[1] = txtX2;
			txtX[2] = txtX3;
			txtX[3] = txtX4;
			txtX[4] = txtX5;
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// Setting AcceptButton to btnParse means that pressing Enter parses the expression.
		/// </summary>
		private void InitializeComponent()
		{
			this.lblExpression = new System.Windows.Forms.Label();
			this.lblX4 = new System.Windows.Forms.Label();
			this.txtX3 = new System.Windows.Forms.TextBox();
			this.lblX3 = new System.Windows.Forms.Label();
			this.txtX2 = new System.Windows.Forms.TextBox();
			this.lblX2 = new System.Windows.Forms.Label();
			this.txtX1 = new System.Windows.Forms.TextBox();
			this.lblX1 = new System.Windows.Forms.Label();
			this.lblVariables = new System.Windows.Forms.Label();
			this.txtResult = new System.Windows.Forms.TextBox();
			this.btnCalculate = new System.Windows.Forms.Button();
			this.txtExpression = new System.Windows.Forms.TextBox();
			this.txtX4 = new System.Windows.Forms.TextBox();
			this.btnParse = new System.Windows.Forms.Button();
			this.txtX5 = new System.Windows.Forms.TextBox();
			this.lblX5 = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// lblExpression
			// 
			this.lblExpression.AutoSize = true;
			this.lblExpression.Location = new System.Drawing.Point(16, 16);
			this.lblExpression.Name = "lblExpression";
			this.lblExpression.Size = new System.Drawing.Size(63, 16);
			this.lblExpression.TabIndex = 0;
			this.lblExpression.Text = "Expression:";
			// 
			// lblX4
			// 
			this.lblX4.AutoSize = true;
			this.lblX4.Location = new System.Drawing.Point(16, 170);
			this.lblX4.Name = "lblX4";
			this.lblX4.Size = new System.Drawing.Size(63, 16);
			this.lblX4.TabIndex = 9;
			this.lblX4.Text = "x4 (Double)";
			// 
			// txtX3
			// 
			this.txtX3.Location = new System.Drawing.Point(151, 140);
			this.txtX3.Name = "txtX3";
			this.txtX3.Size = new System.Drawing.Size(136, 20);
			this.txtX3.TabIndex = 8;
			this.txtX3.Text = "";
			// 
			// lblX3
			// 
			this.lblX3.AutoSize = true;
			this.lblX3.Location = new System.Drawing.Point(16, 145);
			this.lblX3.Name = "lblX3";
			this.lblX3.Size = new System.Drawing.Size(63, 16);
			this.lblX3.TabIndex = 7;
			this.lblX3.Text = "x3 (Double)";
			// 
			// txtX2
			// 
			this.txtX2.Location = new System.Drawing.Point(151, 115);
			this.txtX2.Name = "txtX2";
			this.txtX2.Size = new System.Drawing.Size(136, 20);
			this.txtX2.TabIndex = 6;
			this.txtX2.Text = "";
			// 
			// lblX2
			// 
			this.lblX2.AutoSize = true;
			this.lblX2.Location = new System.Drawing.Point(16, 120);
			this.lblX2.Name = "lblX2";
			this.lblX2.Size = new System.Drawing.Size(63, 16);
			this.lblX2.TabIndex = 5;
			this.lblX2.Text = "x2 (Double)";
			// 
			// txtX1
			// 
			this.txtX1.Location = new System.Drawing.Point(151, 90);
			this.txtX1.Name = "txtX1";
			this.txtX1.Size = new System.Drawing.Size(136, 20);
			this.txtX1.TabIndex = 4;
			this.txtX1.Text = "";
			// 
			// lblX1
			// 
			this.lblX1.AutoSize = true;
			this.lblX1.Location = new System.Drawing.Point(16, 95);
			this.lblX1.Name = "lblX1";
			this.lblX1.Size = new System.Drawing.Size(59, 16);
			this.lblX1.TabIndex = 3;
			this.lblX1.Text = "x1 (Double)";
			// 
			// lblVariables
			// 
			this.lblVariables.AutoSize = true;
			this.lblVariables.Location = new System.Drawing.Point(16, 70);
			this.lblVariables.Name = "lblVariables";
			this.lblVariables.Size = new System.Drawing.Size(55, 16);
			this.lblVariables.TabIndex = 2;
			this.lblVariables.Text = "Variables:";
			// 
			// txtResult
			// 
			this.txtResult.BackColor = System.Drawing.SystemColors.ScrollBar;
			this.txtResult.Location = new System.Drawing.Point(264, 232);
			this.txtResult.Name = "txtResult";
			this.txtResult.ReadOnly = true;
			this.txtResult.Size = new System.Drawing.Size(240, 20);
			this.txtResult.TabIndex = 12;
			this.txtResult.Text = "";
			// 
			// btnCalculate
			// 
			this.btnCalculate.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnCalculate.Location = new System.Drawing.Point(16, 232);
			this.btnCalculate.Name = "btnCalculate";
			this.btnCalculate.Size = new System.Drawing.Size(240, 20);
			this.btnCalculate.TabIndex = 11;
			this.btnCalculate.Text = "Evaluate Expression";
			this.btnCalculate.Click += new System.EventHandler(this.btnCalculate_Click);
			// 
			// txtExpression
			// 
			this.txtExpression.Location = new System.Drawing.Point(14, 34);
			this.txtExpression.Name = "txtExpression";
			this.txtExpression.Size = new System.Drawing.Size(488, 20);
			this.txtExpression.TabIndex = 1;
			this.txtExpression.Text = "";
			this.txtExpression.TextChanged += new System.EventHandler(this.txtExpression_TextChanged);
			// 
			// txtX4
			// 
			this.txtX4.Location = new System.Drawing.Point(151, 165);
			this.txtX4.Name = "txtX4";
			this.txtX4.Size = new System.Drawing.Size(136, 20);
			this.txtX4.TabIndex = 15;
			this.txtX4.Text = "";
			// 
			// btnParse
			// 
			this.btnParse.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnParse.Location = new System.Drawing.Point(153, 66);
			this.btnParse.Name = "btnParse";
			this.btnParse.Size = new System.Drawing.Size(240, 20);
			this.btnParse.TabIndex = 16;
			this.btnParse.Text = "Parse expression and detect variables";
			this.btnParse.Click += new System.EventHandler(this.btnParse_Click);
			// 
			// txtX5
			// 
			this.txtX5.Location = new System.Drawing.Point(151, 190);
			this.txtX5.Name = "txtX5";
			this.txtX5.Size = new System.Drawing.Size(136, 20);
			this.txtX5.TabIndex = 18;
			this.txtX5.Text = "";
			// 
			// lblX5
			// 
			this.lblX5.AutoSize = true;
			this.lblX5.Location = new System.Drawing.Point(16, 196);
			this.lblX5.Name = "lblX5";
			this.lblX5.Size = new System.Drawing.Size(63, 16);
			this.lblX5.TabIndex = 17;
			this.lblX5.Text = "x5 (Double)";
			// 
			// frmSample
			// 
			this.AcceptButton = this.btnParse;
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(520, 285);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.txtX5,
																		  this.lblX5,
																		  this.txtX4,
																		  this.lblExpression,
																		  this.lblX4,
																		  this.lblX3,
																		  this.lblX2,
																		  this.lblX1,
																		  this.lblVariables,
																		  this.txtX3,
																		  this.txtX2,
																		  this.txtX1,
																		  this.txtResult,
																		  this.txtExpression,
																		  this.btnParse,
																		  this.btnCalculate});
			this.Name = "frmSample";
			this.Text = "WELLATROExpress Sample";
			this.Load += new System.EventHandler(this.frmSample_Load);
			this.ResumeLayout(false);

		}

		[STAThread]
		static void Main() 
		{
			// Runs the message loop until the form closes. Windows Forms needs the STAThread
			// attribute on Main.
			Application.Run(new frmSample());
		}

		private void frmSample_Load(object sender, System.EventArgs e)
		{
			// Create instance of the parser
			m_cParser = new Parser();

			// Add allowed variables
			m_cParser.Variables.Add(new Variable("x1", typeof(double)));
			m_cParser.Variables.Add(new Variable("x2", typeof(double)));
			m_cParser.Variables.Add(new Variable("x3", typeof(double)));
			m_cParser.Variables.Add(new Variable("x4", typeof(double)));
			m_cParser.Variables.Add(new Variable("x5", typeof(double)));

			// Initialize controls
			// Decimal defaults are written in the current culture, as Convert reads them back.
			txtX1.Text = 1.05.ToString("0.000");
			txtX2.Text = 2.05.ToString("0.000");
			txtX3.Text = "3";
			txtX4.Text = "1";
			txtX5.Text = 5.0.ToString("0.0");
			txtExpression.Text = "sum(x5, x2) + min(x3, x4)";
			// Calculate stays disabled until a parse succeeds.
			btnCalculate.Enabled = false;
		}

		/// <summary>
		/// A parse that throws never reaches the assignment, so any earlier tree is kept.
		/// </summary>
		private void btnParse_Click(object sender, System.EventArgs e)
		{
			// Hooking right after parsing
			try 
			{
				// Parse source and provide additional help for variable detection
				m_oExpressionTree = m_cParser.Parse(txtExpression.Text, true);

				// Get used variables from the expression tree
				m_oVariables = m_oExpressionTree.GetUsedVariables();

				// Little hack :-)
				for (int i = 0; i < lblX.Length; i++)
				{
					// The sample expression uses four variables, so the first four boxes are
					// relabelled with their text kept, and the fifth is cleared and disabled.
					if ( i < m_oVariables.Count )
					{
						// Type.ToString gives the full type name, for example "x5
						// (System.Double)".
						lblX[i].Text = m_oVariables[i].Name + " (" + m_oVariables[i].Type.ToString() + ")";
						txtX[i].Enabled = true;
					}
					else
					{
						lblX[i].Text = "";
						txtX[i].Text = "";
						txtX[i].Enabled = false;
					}
				}
			}
			catch(UnknownVariablesException UVex)
			{
				string strMessage = UVex.Message;
				// Each position after the first is preceded by ", ". For positions 3 and 10, j=0
				// appends "3, " and j=1 appends "10".
				for (int i = 0; i < UVex.UnknownVariables.Count; i++)
				{
					strMessage += "\nUnknown variable \"" + UVex.UnknownVariables[i].Name + "\", position(s): ";
					for (int j = 0; j < UVex.UnknownVariables[i].Position.Count; j++)
					{
						strMessage += UVex.UnknownVariables[i].Position[j].ToString();
						if (j != UVex.UnknownVariables[i].Position.Count - 1)
						{
							strMessage += ", ";
						}
					}
				}
				MessageBox.Show(strMessage);
			}
			catch(ParseException pex)
			{
				string strMessage = pex.Message;
				if (pex.InvalidToken.Length > 0)
				{
					strMessage += "\nInvalid token: ";
					strMessage += pex.InvalidToken.ToString();
				}
				// -1 means the parser reported no position. Otherwise the caret is placed at that
				// character with an empty selection.
				if (pex.InvalidCharacterPosition > -1)
				{
					strMessage += "\nCharacter position: ";
					strMessage += pex.InvalidCharacterPosition.ToString();
					txtExpression.Focus();
					txtExpression.Select(pex.InvalidCharacterPosition, 0);
				}

				MessageBox.Show(strMessage);
			}
			catch(Exception Ex)
			{
				MessageBox.Show(Ex.Message);
			}
			
			// Enable calculate button once a tree is parsed
			btnCalculate.Enabled = m_oExpressionTree != null;
		}

		private void btnCalculate_Click(object sender, System.EventArgs e)
		{
			// Guards against a click that arrives without a parsed tree.
			if (m_oExpressionTree == null)
			{
				return;
			}

			// Hooking right after evaluation
			try
			{
				for (int i = 0; i < m_oVariables.Count; i++)
				{
					// Convert reads the text in the current culture. If the text cannot be read,
					// the exception reaches the general catch and is shown in a message box.
					if (txtX[i].Text.Length > 0)
					{
						// Cast variable values one by one
						if (m_oVariables[i].Type.Equals(typeof(System.Decimal)))
						{
							// The type checks are independent of each other. A type not listed
							// here leaves the earlier Value unchanged.
							m_oVariables[i].Value = Convert.ToDecimal(txtX[i].Text);
						}
						if (m_oVariables[i].Type.Equals(typeof(System.Int32)))
						{
							m_oVariables[i].Value = Convert.ToInt32(txtX[i].Text);
						}
						if (m_oVariables[i].Type.Equals(typeof(System.Double)))
						{
							m_oVariables[i].Value = Convert.ToDouble(txtX[i].Text);
						}
						if (m_oVariables[i].Type.Equals(typeof(System.DateTime)))
						{
							m_oVariables[i].Value = Convert.ToDateTime(txtX[i].Text);
						}
						if (m_oVariables[i].Type.Equals(typeof(System.Boolean)))
						{
							m_oVariables[i].Value = Convert.ToBoolean(txtX[i].Text);
						}
					}
					else
					{
						// if supplied string empty - replace it with zero
						m_oVariables[i].Value = 0;
					}
				}
				// And finally evaluate expression with supplied values :-)
				txtResult.Text = m_oExpressionTree.Evaluate(m_oVariables).ToString();
			}
			catch(EvaluateException ex)
			{
				MessageBox.Show(ex.Message);
			}
			catch(Exception Ex)
			{
				MessageBox.Show(Ex.Message);
			}
		}

		private void txtExpression_TextChanged(object sender, System.EventArgs e)
		{
			// If expression changed - we need to parse it once more
			m_oExpressionTree = null;
			// The result is cleared as well, so an old result never appears next to a new
			// expression.
			btnCalculate.Enabled = false;
			txtResult.Text = "";
		}
	}
}
