/*
 * Windows Forms dialogs collect a name, an email and, for the full license, a product key, then
 * pass them to ActivateLicense.OnActivateLicense. That method has LicenseActivator produce a
 * license file in the temp folder and tries three install targets in turn: a REG IMPORT, a copy
 * under the user profile's .cdata folder, then a copy beside the executing assembly. The first
 * success ends it, failures are shown together, and the temp file is removed afterwards.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Reflection;
using System.Diagnostics;
using SqlNormalization;

namespace System.Data.CData.PowerBIXMLA {
  internal sealed class TrialDialog : Form {
    private Label descriptionLabel;
    private Label nameLabel;
    private Label emailLabel;
    private TextBox nameTextBox;
    private TextBox emailTextBox;
    private Button activateTrialButton;
    private Button cancelButton;
    private System.ComponentModel.IContainer components = null;

    public TrialDialog() {
      InitializeComponent();
      this.activateTrialButton.Click += new EventHandler(activateTrialButton_Click);
    }

    /// <summary>
    /// OnActivateLicense shows its own success or error message and does not rethrow, so the dialog
    /// closes whatever the outcome; only an empty field keeps it open.
    /// </summary>
    private void activateTrialButton_Click(Object sender, EventArgs e) {
      if(String.IsNullOrEmpty(nameTextBox.Text)) {
        MessageBox.Show("The Name is required.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
      } else if(String.IsNullOrEmpty(emailTextBox.Text)) {
        MessageBox.Show("The Email is required.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
      } else {
        var activateLicenseInstance = new ActivateLicense(nameTextBox.Text.Trim(), emailTextBox.Text.Trim());
        activateLicenseInstance.OnActivateLicense();
        this.Close();
      }
    }

    protected override void Dispose(bool disposing) {
      if (disposing && (components != null))
        components.Dispose();

      base.Dispose(disposing);
    }

    /// <summary>
    /// Only the Activate click is wired, in the constructor; Cancel closes the modal dialog through
    /// its DialogResult with no handler.
    /// </summary>
    private void InitializeComponent() {
      this.descriptionLabel = new Label();
      this.nameLabel = new Label();
      this.emailLabel = new Label();
      this.nameTextBox = new TextBox();
      this.emailTextBox = new TextBox();
      this.activateTrialButton = new Button();
      this.cancelButton = new Button();
      this.SuspendLayout();

      // Prompt text label for trial activation.
      this.descriptionLabel.Text = "Please provide your name and email to install a trial license.";
      this.descriptionLabel.Location = new System.Drawing.Point(12, 9);
      this.descriptionLabel.Size = new System.Drawing.Size(305, 13);
      this.descriptionLabel.TabIndex = 0;

      // Label for user's name.
      this.nameLabel.Text = "Name:";
      this.nameLabel.Location = new System.Drawing.Point(12, 35);
      this.nameLabel.Size = new System.Drawing.Size(38, 13);
      this.nameLabel.TabIndex = 1;

      // Label for user's email.
      this.emailLabel.Text = "Email:";
      this.emailLabel.Location = new System.Drawing.Point(12, 62);
      this.emailLabel.Size = new System.Drawing.Size(35, 13);
      this.emailLabel.TabIndex = 2;

      // Textbox for storing user's name.
      this.nameTextBox.Location = new System.Drawing.Point(54, 32);
      this.nameTextBox.Size = new System.Drawing.Size(263, 20);
      this.nameTextBox.TabIndex = 3;

      // Textbox for storing user's email.
      this.emailTextBox.Location = new System.Drawing.Point(54, 59);
      this.emailTextBox.Size = new System.Drawing.Size(263, 20);
      this.emailTextBox.TabIndex = 4;

      // Button writes a trial license file based on the user's details.
      this.activateTrialButton.Text = "Activate";
      this.activateTrialButton.Location = new System.Drawing.Point(161, 85);
      this.activateTrialButton.Size = new System.Drawing.Size(75, 23);
      this.activateTrialButton.TabIndex = 5;

      // Button to cancel trial activation.
      this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.cancelButton.Text = "Cancel";
      this.cancelButton.Location = new System.Drawing.Point(241, 85);
      this.cancelButton.Size = new System.Drawing.Size(75, 23);
      this.cancelButton.TabIndex = 6;

      // Set dialog control fields.
      this.Controls.Add(this.descriptionLabel);
      this.Controls.Add(this.nameLabel);
      this.Controls.Add(this.emailLabel);
      this.Controls.Add(this.nameTextBox);
      this.Controls.Add(this.emailTextBox);
      this.Controls.Add(this.activateTrialButton);
      this.Controls.Add(this.cancelButton);
      this.Text = "Trial License Activate";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(344, 116);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.MinimumSize = new System.Drawing.Size(344, 116);
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }

  internal sealed class FullDialog : Form {
    private Label descriptionLabel;
    private Label nameLabel;
    private Label emailLabel;
    private Label productKeyLabel;
    private TextBox nameTextBox;
    private TextBox emailTextBox;
    private TextBox productKeyTextBox;
    private Button activateFullButton;
    private Button cancelButton;
    private System.ComponentModel.IContainer components = null;

    public FullDialog() {
      InitializeComponent();
      this.activateFullButton.Click += new EventHandler(activateFullButton_Click);
    }

    /// <summary>
    /// Same flow as the trial dialog, except the product key is also required and goes to the
    /// three-argument ActivateLicense constructor.
    /// </summary>
    private void activateFullButton_Click(Object sender, EventArgs e) {
      if (String.IsNullOrEmpty(nameTextBox.Text)) {
        MessageBox.Show("The Name is required.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
      } else if (String.IsNullOrEmpty(emailTextBox.Text)) {
        MessageBox.Show("The Email is required.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
      } else if (String.IsNullOrEmpty(productKeyTextBox.Text)) {
        MessageBox.Show("The Product Key is required.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
      } else {
        var activateLicenseInstance = new ActivateLicense(nameTextBox.Text.Trim(), emailTextBox.Text.Trim(), productKeyTextBox.Text.Trim());
        activateLicenseInstance.OnActivateLicense();
        this.Close();
      }
    }

    protected override void Dispose(bool disposing) {
      if (disposing && (components != null))
        components.Dispose();

      base.Dispose(disposing);
    }

    private void InitializeComponent() {
      this.descriptionLabel = new Label();
      this.nameLabel = new Label();
      this.emailLabel = new Label();
      this.productKeyLabel = new Label();
      this.nameTextBox = new TextBox();
      this.emailTextBox = new TextBox();
      this.productKeyTextBox = new TextBox();
      this.activateFullButton = new Button();
      this.cancelButton = new Button();
      this.SuspendLayout();

      // Prompt text label for full license activation.
      this.descriptionLabel.Text = "Please provide your name, email, and product key to install a full license.";
      this.descriptionLabel.Location = new System.Drawing.Point(12, 9);
      this.descriptionLabel.Size = new System.Drawing.Size(385, 13);
      this.descriptionLabel.TabIndex = 0;

      // Label for user's name.
      this.nameLabel.Text = "Name:";
      this.nameLabel.Location = new System.Drawing.Point(12, 35);
      this.nameLabel.Size = new System.Drawing.Size(75, 13);
      this.nameLabel.TabIndex = 1;

      // Label for user's email.
      this.emailLabel.Text = "Email:";
      this.emailLabel.Location = new System.Drawing.Point(12, 62);
      this.emailLabel.Size = new System.Drawing.Size(75, 13);
      this.emailLabel.TabIndex = 2;

      // Label for product key.
      this.productKeyLabel.Text = "Product Key:";
      this.productKeyLabel.Location = new System.Drawing.Point(12, 89);
      this.productKeyLabel.Size = new System.Drawing.Size(75, 13);
      this.productKeyLabel.TabIndex = 3;

      // Textbox for storing user's name.
      this.nameTextBox.Location = new System.Drawing.Point(91, 32);
      this.nameTextBox.Size = new System.Drawing.Size(290, 20);
      this.nameTextBox.TabIndex = 4;

      // Textbox for storing user's email.
      this.emailTextBox.Location = new System.Drawing.Point(91, 59);
      this.emailTextBox.Size = new System.Drawing.Size(290, 20);
      this.emailTextBox.TabIndex = 5;

      // Textbox for storing product key.
      this.productKeyTextBox.Location = new System.Drawing.Point(91, 86);
      this.productKeyTextBox.Size = new System.Drawing.Size(290, 20);
      this.productKeyTextBox.TabIndex = 6;

      // Button writes a full license file based on the user's details.
      this.activateFullButton.Text = "Activate";
      this.activateFullButton.Location = new System.Drawing.Point(225, 113);
      this.activateFullButton.Size = new System.Drawing.Size(75, 23);
      this.activateFullButton.TabIndex = 7;

      // Button to cancel full license activation.
      this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.cancelButton.Text = "Cancel";
      this.cancelButton.Location = new System.Drawing.Point(305, 113);
      this.cancelButton.Size = new System.Drawing.Size(75, 23);
      this.cancelButton.TabIndex = 8;

      // Set dialog control fields.
      this.Controls.Add(this.descriptionLabel);
      this.Controls.Add(this.nameLabel);
      this.Controls.Add(this.emailLabel);
      this.Controls.Add(this.productKeyLabel);
      this.Controls.Add(this.nameTextBox);
      this.Controls.Add(this.emailTextBox);
      this.Controls.Add(this.productKeyTextBox);
      this.Controls.Add(this.activateFullButton);
      this.Controls.Add(this.cancelButton);
      this.Text = "Full License Activate";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(424, 156);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.MinimumSize = new System.Drawing.Size(424, 136);
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }

  internal sealed class ActivateLicense {
    public String Name { get; set; }
    public String Email { get; set; }
    public String ProductKey { get; set; }
    public ActivateLicense(String name, String email, String productKey) {
      Name = name;
      Email = email;
      ProductKey = productKey;
    }

    /// <summary>
    /// Trial path: the product key reaches LicenseActivator as an empty string rather than null.
    /// </summary>
    public ActivateLicense(String name, String email) {
      Name = name;
      Email = email;
      ProductKey = "";
    }

    public void OnActivateLicense() {
      String tempPath = Path.GetTempPath();
      String homePath = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
      // CodeBase is a URI, so it is parsed and unescaped into a file path; its folder is the third
      // install target.
      String driverPath = Path.GetDirectoryName(Uri.UnescapeDataString(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath));
      String licFilename = ConnectionSettings2.ProviderNamespace + ".lic";
      // Despite its name, this is the license file's path in the temp folder and the source for
      // all three install attempts.
      String registryData = Path.Combine(tempPath, licFilename);
      String homePathData = Path.Combine(homePath, ".cdata", licFilename);
      String driverPathData = Path.Combine(driverPath, licFilename);

      try {
        LicenseActivator createLicenseInstance = new LicenseActivator();
        // Later steps expect a file named licFilename in tempPath; an exception here skips every
        // install attempt and goes to the outer catch.
        createLicenseInstance.ActivateLicense(Name, Email, ProductKey, tempPath);
        String errors;

        // Try to install the license file to the registry.
        try {
          // REG IMPORT loads the file into the Windows registry; a zero exit code counts as
          // success and returns at once, and the finally block still deletes the temp file.
          using (Process proc = new Process()) {
            proc.StartInfo.FileName = "REG";
            proc.StartInfo.Arguments = "IMPORT \"" + registryData + "\"";
            proc.StartInfo.RedirectStandardError = true;
            proc.StartInfo.UseShellExecute = false;
            proc.Start();
            proc.WaitForExit();
            if (proc.ExitCode == 0) {
              MessageBox.Show("The license has been successfully applied.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information);
              return;
            }
            // Both the non-zero exit and the exception path assign errors, so the later += always
            // has a starting string.
            errors = string.Format("Error1: install into regedit failed, {0}\n", proc.StandardError.ReadToEnd());
          }
        } catch (Exception ex) {
          errors = string.Format("Error1: install into regedit failed, {0}\n", ex.Message);
        }

        // Try to install the license file to the user home folder.
        try {
          // The .cdata folder under the user profile is created if absent before copying into it.
          string registryDir = Path.GetDirectoryName(homePathData);
          if (!StringHelper.Exists(registryDir))
            StringHelper.CreateDirectory(registryDir);

          StringHelper.CopyFile(registryData, homePathData, true);
          MessageBox.Show("The license has been successfully applied.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information);
          return;
        } catch (Exception ex) {
          errors += string.Format("Error2: install into user home failed, {0}\n", ex.Message);
        }

        // Try to install the license file to the driver path.
        try {
          StringHelper.CopyFile(registryData, driverPathData, true);
          MessageBox.Show("The license has been successfully applied.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information);
          return;
        } catch (Exception ex) {
          errors += string.Format("Error3: install into driver path failed, {0}\n", ex.Message);
        }

        // Reached only when all three attempts failed; the message holds the Error1 to Error3
        // lines in that order.
        throw new Exception(errors);
      } catch (Exception ex) {
        MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
      } finally {
        // Cleanup runs on success and failure alike; a failed delete is ignored so it cannot
        // replace the outcome already shown.
        if (StringHelper.Exists(registryData)) {
          try {
            StringHelper.DeleteFile(registryData);
          } catch { }
        }
      }
    }
  }
}
