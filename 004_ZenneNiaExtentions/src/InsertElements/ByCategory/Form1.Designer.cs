namespace ZenneNia.Extentions.InsertElements.ByCategory
{
	partial class Form1
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.familySymbolManagementControl1 = new ZenneNia.Extentions.InsertElements.ByCategory.FamilySymbolManagementControl();
			this.SuspendLayout();
			//
			// familySymbolManagementControl1
			//
			this.familySymbolManagementControl1.Location = new System.Drawing.Point(12, 12);
			this.familySymbolManagementControl1.Name = "familySymbolManagementControl1";
			this.familySymbolManagementControl1.Size = new System.Drawing.Size(104, 187);
			this.familySymbolManagementControl1.TabIndex = 0;
			//
			// Form1
			//
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(292, 273);
			this.Controls.Add(this.familySymbolManagementControl1);
			this.Name = "Form1";
			this.Text = "Form1";
			this.ResumeLayout(false);
		}

		private FamilySymbolManagementControl familySymbolManagementControl1;
	}
}
