namespace Infragistics.SyntaxParsing.Samples
{
	partial class frmFind
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose( bool disposing )
		{
			if ( disposing && ( components != null ) )
			{
				components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.lblFind = new System.Windows.Forms.Label();
			this.txtFind = new System.Windows.Forms.TextBox();
			this.txtReplace = new System.Windows.Forms.TextBox();
			this.lblReplace = new System.Windows.Forms.Label();
			this.cmdFindNext = new System.Windows.Forms.Button();
			this.cmdReplace = new System.Windows.Forms.Button();
			this.cmdReplaceAll = new System.Windows.Forms.Button();
			this.chkMatchCase = new System.Windows.Forms.CheckBox();
			this.SuspendLayout();
			// 
			// lblFind
			// 
			this.lblFind.AutoSize = true;
			this.lblFind.Location = new System.Drawing.Point( 12, 9 );
			this.lblFind.Name = "lblFind";
			this.lblFind.Size = new System.Drawing.Size( 56, 13 );
			this.lblFind.TabIndex = 0;
			this.lblFind.Text = "Find what:";
			// 
			// txtFind
			// 
			this.txtFind.Location = new System.Drawing.Point( 15, 25 );
			this.txtFind.Name = "txtFind";
			this.txtFind.Size = new System.Drawing.Size( 315, 20 );
			this.txtFind.TabIndex = 1;
			// 
			// txtReplace
			// 
			this.txtReplace.Location = new System.Drawing.Point( 15, 69 );
			this.txtReplace.Name = "txtReplace";
			this.txtReplace.Size = new System.Drawing.Size( 315, 20 );
			this.txtReplace.TabIndex = 3;
			// 
			// lblReplace
			// 
			this.lblReplace.AutoSize = true;
			this.lblReplace.Location = new System.Drawing.Point( 12, 53 );
			this.lblReplace.Name = "lblReplace";
			this.lblReplace.Size = new System.Drawing.Size( 72, 13 );
			this.lblReplace.TabIndex = 2;
			this.lblReplace.Text = "Replace with:";
			// 
			// cmdFindNext
			// 
			this.cmdFindNext.Location = new System.Drawing.Point( 174, 95 );
			this.cmdFindNext.Name = "cmdFindNext";
			this.cmdFindNext.Size = new System.Drawing.Size( 75, 23 );
			this.cmdFindNext.TabIndex = 5;
			this.cmdFindNext.Text = "Find Next";
			this.cmdFindNext.UseVisualStyleBackColor = true;
			// 
			// cmdReplace
			// 
			this.cmdReplace.Location = new System.Drawing.Point( 255, 95 );
			this.cmdReplace.Name = "cmdReplace";
			this.cmdReplace.Size = new System.Drawing.Size( 75, 23 );
			this.cmdReplace.TabIndex = 6;
			this.cmdReplace.Text = "Replace";
			this.cmdReplace.UseVisualStyleBackColor = true;
			// 
			// cmdReplaceAll
			// 
			this.cmdReplaceAll.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdReplaceAll.Location = new System.Drawing.Point( 255, 120 );
			this.cmdReplaceAll.Name = "cmdReplaceAll";
			this.cmdReplaceAll.Size = new System.Drawing.Size( 75, 23 );
			this.cmdReplaceAll.TabIndex = 7;
			this.cmdReplaceAll.Text = "Replace All";
			this.cmdReplaceAll.UseVisualStyleBackColor = true;
			// 
			// chkMatchCase
			// 
			this.chkMatchCase.AutoSize = true;
			this.chkMatchCase.Location = new System.Drawing.Point( 15, 99 );
			this.chkMatchCase.Name = "chkMatchCase";
			this.chkMatchCase.Size = new System.Drawing.Size( 82, 17 );
			this.chkMatchCase.TabIndex = 4;
			this.chkMatchCase.Text = "Match case";
			this.chkMatchCase.UseVisualStyleBackColor = true;
			// 
			// frmFind
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF( 6F, 13F );
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size( 344, 148 );
			this.Controls.Add( this.chkMatchCase );
			this.Controls.Add( this.cmdReplaceAll );
			this.Controls.Add( this.cmdReplace );
			this.Controls.Add( this.cmdFindNext );
			this.Controls.Add( this.txtReplace );
			this.Controls.Add( this.lblReplace );
			this.Controls.Add( this.txtFind );
			this.Controls.Add( this.lblFind );
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow;
			this.Name = "frmFind";
			this.Text = "Find & Replace";
			this.ResumeLayout( false );
			this.PerformLayout();
		}

		#endregion

		private System.Windows.Forms.Label lblFind;
		private System.Windows.Forms.TextBox txtFind;
		private System.Windows.Forms.TextBox txtReplace;
		private System.Windows.Forms.Label lblReplace;
		private System.Windows.Forms.Button cmdFindNext;
		private System.Windows.Forms.Button cmdReplace;
		private System.Windows.Forms.Button cmdReplaceAll;
		private System.Windows.Forms.CheckBox chkMatchCase;
	}
}
