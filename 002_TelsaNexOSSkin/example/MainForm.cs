/*
 * Builds a small window with a text box, a check box and an OK button that closes it, and attaches
 * an OSSkin component in the Office2010Blue style through the components container. Main enables
 * visual styles and runs the form on an STA thread.
 */
using System;
using System.Windows.Forms;

namespace TelsaNex.OSSkin.Example
{
	/// <summary>
	/// A form set up the way the Windows Forms designer writes it, with an OSSkin component.
	/// Without a licence the validator accepts, the form stays unskinned.
	/// </summary>
	public class MainForm : Form
	{
		private System.ComponentModel.IContainer components;
		private TelsaNex.OSSkin.OSSkin osSkin;
		private Button okButton;
		private TextBox nameTextBox;
		private CheckBox rememberCheckBox;

		public MainForm()
		{
			InitializeComponent();
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.osSkin = new TelsaNex.OSSkin.OSSkin(this.components);
			this.okButton = new Button();
			this.nameTextBox = new TextBox();
			this.rememberCheckBox = new CheckBox();
			((System.ComponentModel.ISupportInitialize)(this.osSkin)).BeginInit();
			this.SuspendLayout();
			// 
			// osSkin
			// 
			this.osSkin.HostForm = this;
			this.osSkin.Style = TelsaNex.OSSkin.SkinStyle.Office2010Blue;
			this.osSkin.ShadowStyle = TelsaNex.OSSkin.ShadowStyle.Small;
			this.osSkin.ToolStripStyle = TelsaNex.OSSkin.ToolStripRenderStyle.OfficeAuto;
			// 
			// nameTextBox
			// 
			this.nameTextBox.Location = new System.Drawing.Point(12, 12);
			this.nameTextBox.Size = new System.Drawing.Size(260, 20);
			// 
			// rememberCheckBox
			// 
			this.rememberCheckBox.Location = new System.Drawing.Point(12, 40);
			this.rememberCheckBox.Size = new System.Drawing.Size(260, 24);
			this.rememberCheckBox.Text = "Remember me";
			// 
			// okButton
			// 
			this.okButton.Location = new System.Drawing.Point(197, 72);
			this.okButton.Size = new System.Drawing.Size(75, 23);
			this.okButton.Text = "OK";
			this.okButton.Click += new EventHandler(this.OnOkClick);
			// 
			// MainForm
			// 
			this.ClientSize = new System.Drawing.Size(284, 107);
			this.Controls.Add(this.nameTextBox);
			this.Controls.Add(this.rememberCheckBox);
			this.Controls.Add(this.okButton);
			this.Text = "OSSkin example";
			((System.ComponentModel.ISupportInitialize)(this.osSkin)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		protected override void Dispose(bool disposing)
		{
			if(disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void OnOkClick(object sender, EventArgs e)
		{
			Close();
		}

		[STAThread]
		private static void Main()
		{
			Application.EnableVisualStyles();
			Application.Run(new MainForm());
		}
	}
}
