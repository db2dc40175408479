/*
 * First license prompt: Full or Trial opens the matching entry dialog modally, and when that
 * dialog returns, whatever its outcome, this one closes too; Cancel closes it through its
 * DialogResult.
 */
using System;
using System.Windows.Forms;

namespace System.Data.CData.PowerBIXMLA {
  internal sealed class MainDialog : Form {
    private Label promptLabel;
    private Button fullButton;
    private Button trialButton;
    private Button cancelButton;
    private System.ComponentModel.IContainer components = null;

    public MainDialog() {
      InitializeComponent();
    }

    private void fullButton_Click(object sender, EventArgs e) {
      FullDialog fullDlg = new FullDialog();
      fullDlg.ShowDialog();
      this.Close();
    }

    private void trialButton_Click(object sender, EventArgs e) {
      TrialDialog trialDlg = new TrialDialog();
      trialDlg.ShowDialog();
      this.Close();
    }

    protected override void Dispose(bool disposing) {
      if (disposing && (components != null))
        components.Dispose();

      base.Dispose(disposing);
    }

    /// <summary>
    /// The Full and Trial click handlers are attached here rather than in the constructor; Cancel
    /// needs none.
    /// </summary>
    private void InitializeComponent() {
      this.promptLabel = new Label();
      this.fullButton = new Button();
      this.trialButton = new Button();
      this.cancelButton = new Button();
      this.SuspendLayout();

      // Label that prompts user to install a trial/full license.
      this.promptLabel.Text = "A valid license must be installed before using this product. Click Full if you have a Product Key or click Trial to obatin a Trial Key.";
      this.promptLabel.Location = new System.Drawing.Point(10, 10);
      this.promptLabel.Size = new System.Drawing.Size(500, 40);

      // The button for activating the full license.
      this.fullButton.Text = "Full";
      this.fullButton.Location = new System.Drawing.Point(105, 60);
      this.fullButton.Size = new System.Drawing.Size(80, 30);
      this.fullButton.Click += new EventHandler(fullButton_Click);

      // The button for activating the trial license.
      this.trialButton.Text = "Trial";
      this.trialButton.Location = new System.Drawing.Point(215, 60);
      this.trialButton.Size = new System.Drawing.Size(80, 30);
      this.trialButton.Click += new EventHandler(trialButton_Click);

      // The button for canceling the license activation.
      this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.cancelButton.Text = "Cancel";
      this.cancelButton.Location = new System.Drawing.Point(325, 60);
      this.cancelButton.Size = new System.Drawing.Size(80, 30);


      this.Controls.Add(this.promptLabel);
      this.Controls.Add(this.fullButton);
      this.Controls.Add(this.trialButton);
      this.Controls.Add(this.cancelButton);

      this.Text = "CData ADO.NET Provider for Microsoft Power BI XMLA 2025";
      this.ShowIcon = false;

      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Size = new System.Drawing.Size(525, 150);
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }
}
