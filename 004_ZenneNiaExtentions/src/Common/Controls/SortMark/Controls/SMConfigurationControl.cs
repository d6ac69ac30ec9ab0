/*
 * A one-row WinForms control that lays out a label, a drop-down list of configurations and Save
 * As, Save, Rename and Delete buttons in a six-column table. The constructor builds the child
 * controls and then replaces the designer's English button captions with localized text. The combo
 * box and buttons are public, so the hosting code attaches their behaviour.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

using ZenneNia.Extentions.Common.Controls.SortMark.Config;
using ZenneNia.Extentions.Common.Controls.SortMark.MultiConfig;
using ZenneNia.Extentions.Common.ConfigurationFiles;
using Mui = Tallenex.Mui;

namespace ZenneNia.Extentions.Common.Controls.SortMark.Controls
{
    public class SMConfigurationControl : UserControl
    {
        private IContainer components;
        private TableLayoutPanel tableLayoutPanel1;
        private Label labelConfiguration;
        public ComboBox comboBoxConfigurations;
        public Button buttonSaveAs;
        public Button buttonSave;
        public Button buttonRename;
        public Button buttonDelete;

        public SMConfigurationControl()
        {
            // This must run first, because the button fields are null until InitializeComponent
            // creates them.
            InitializeComponent();

            this.buttonSaveAs.Text = Mui.Localization.GetString("globalCaptionSaveAs");
            this.buttonSave.Text = Mui.Localization.GetString("globalCaptionSave");
            this.buttonRename.Text = Mui.Localization.GetString("globalCaptionRename");
            this.buttonDelete.Text = Mui.Localization.GetString("globalCaptionDelete");
        }

        private void SMConfigurationControl_Load(object sender, EventArgs e)
        {

        }

        private void groupBoxConfigurations_Enter(object sender, EventArgs e)
        {

        }

        protected override void Dispose(bool disposing)
        {
            // components is not assigned in InitializeComponent, so this null check keeps Dispose
            // from failing and only base disposal runs.
            if (disposing && (components != null))
                components.Dispose();

            base.Dispose(disposing);
        }

        /// <summary>
        /// Column 1 has 100 percent width, so the combo box takes the width left over. The other
        /// five columns size to their content.
        /// </summary>
        private void InitializeComponent()
        {
            this.tableLayoutPanel1 = new TableLayoutPanel();
            this.labelConfiguration = new Label();
            this.buttonSaveAs = new Button();
            this.buttonSave = new Button();
            this.buttonRename = new Button();
            this.buttonDelete = new Button();
            this.comboBoxConfigurations = new ComboBox();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();

            // tableLayoutPanel1
            this.tableLayoutPanel1.AutoSize = true;
            this.tableLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel1.ColumnCount = 6;
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.Controls.Add(this.labelConfiguration, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.buttonSaveAs, 2, 0);
            this.tableLayoutPanel1.Controls.Add(this.buttonSave, 3, 0);
            this.tableLayoutPanel1.Controls.Add(this.buttonRename, 4, 0);
            this.tableLayoutPanel1.Controls.Add(this.buttonDelete, 5, 0);
            this.tableLayoutPanel1.Controls.Add(this.comboBoxConfigurations, 1, 0);
            this.tableLayoutPanel1.Location = new Point(0, 0);
            this.tableLayoutPanel1.Margin = new Padding(0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 1;
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.Size = new Size(616, 27);
            this.tableLayoutPanel1.TabIndex = 0;

            // labelConfiguration
            this.labelConfiguration.Anchor = AnchorStyles.Left;
            this.labelConfiguration.AutoSize = true;
            this.labelConfiguration.Location = new Point(0, 7);
            this.labelConfiguration.Margin = new Padding(0);
            this.labelConfiguration.Name = "labelConfiguration";
            this.labelConfiguration.Size = new Size(0, 13);
            this.labelConfiguration.TabIndex = 0;

            // buttonSaveAs
            this.buttonSaveAs.Anchor = AnchorStyles.None;
            this.buttonSaveAs.AutoSize = true;
            this.buttonSaveAs.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.buttonSaveAs.Location = new Point(282, 2);
            this.buttonSaveAs.Margin = new Padding(2);
            this.buttonSaveAs.MinimumSize = new Size(80, 23);
            this.buttonSaveAs.Name = "buttonSaveAs";
            this.buttonSaveAs.Size = new Size(80, 23);
            this.buttonSaveAs.TabIndex = 2;
            this.buttonSaveAs.Text = "Save As";
            this.buttonSaveAs.UseVisualStyleBackColor = true;

            // buttonSave
            this.buttonSave.Anchor = AnchorStyles.None;
            this.buttonSave.AutoSize = true;
            this.buttonSave.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.buttonSave.Location = new Point(366, 2);
            this.buttonSave.Margin = new Padding(2);
            this.buttonSave.MinimumSize = new Size(80, 23);
            this.buttonSave.Name = "buttonSave";
            this.buttonSave.Size = new Size(80, 23);
            this.buttonSave.TabIndex = 2;
            this.buttonSave.Text = "Save";
            this.buttonSave.UseVisualStyleBackColor = true;

            // buttonRename
            this.buttonRename.Anchor = AnchorStyles.None;
            this.buttonRename.AutoSize = true;
            this.buttonRename.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.buttonRename.Location = new Point(450, 2);
            this.buttonRename.Margin = new Padding(2);
            this.buttonRename.MinimumSize = new Size(80, 23);
            this.buttonRename.Name = "buttonRename";
            this.buttonRename.Size = new Size(80, 23);
            this.buttonRename.TabIndex = 2;
            this.buttonRename.Text = "Rename";
            this.buttonRename.UseVisualStyleBackColor = true;

            // buttonDelete
            this.buttonDelete.Anchor = AnchorStyles.None;
            this.buttonDelete.AutoSize = true;
            this.buttonDelete.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.buttonDelete.Location = new Point(534, 2);
            this.buttonDelete.Margin = new Padding(2);
            this.buttonDelete.MinimumSize = new Size(80, 23);
            this.buttonDelete.Name = "buttonDelete";
            this.buttonDelete.Size = new Size(80, 23);
            this.buttonDelete.TabIndex = 2;
            this.buttonDelete.Text = "Delete";
            this.buttonDelete.UseVisualStyleBackColor = true;

            // comboBoxConfigurations
            this.comboBoxConfigurations.Anchor = AnchorStyles.None;
            this.comboBoxConfigurations.DropDownStyle = ComboBoxStyle.DropDownList;
            this.comboBoxConfigurations.FormattingEnabled = true;
            this.comboBoxConfigurations.Items.AddRange(new object[] {
                "Doors Configuration",
                "Windows Configuration",
                "Walls Configuration"});
            this.comboBoxConfigurations.Location = new Point(2, 2);
            this.comboBoxConfigurations.Margin = new Padding(2, 2, 2, 3);
            this.comboBoxConfigurations.Name = "comboBoxConfigurations";
            this.comboBoxConfigurations.Size = new Size(276, 21);
            this.comboBoxConfigurations.TabIndex = 1;

            // SMConfigurationControl
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.AutoSize = true;
            this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.tableLayoutPanel1);
            this.Margin = new Padding(0);
            this.Name = "SMConfigurationControl";
            this.Size = new Size(616, 27);
            this.Load += new EventHandler(this.SMConfigurationControl_Load);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
