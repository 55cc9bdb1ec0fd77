/*
 * Shows a fixed-size, always-on-top dialog telling the operator to switch the light on or off for
 * the named imager, with the imager name as its title. The OK button is the accept button and
 * returns DialogResult.OK. The constructor picks red "TURN LIGHT ON" text with Power On.jpg, or
 * black "TURN LIGHT OFF" text with Power Off.jpg.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Resources;

namespace Valvinex.Imaging
				{
		public class LightPrompt : System.Windows.Forms.Form
				{
		private System.Windows.Forms.PictureBox lightPictureBox;
		private System.Windows.Forms.Button okButton;
		private System.Windows.Forms.Label lightSwitchLabel;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public LightPrompt(bool on, string imagerName)
				{
				//
				// Required for Windows Form Designer support
				//
				InitializeComponent();

				this.Text = imagerName;

				// The label is set before the picture is loaded. If the image file cannot be read,
				// the exception is swallowed and the dialog still shows the right text without a
				// picture.
				try
						{
						string msg;
						if(on)
								{
								msg = imagerName + "\n" + "TURN LIGHT ON";
								lightSwitchLabel.Text = msg;
								lightSwitchLabel.ForeColor = Color.Red;
								lightPictureBox.Image = Image.FromFile("Power On.jpg");
								}
						else
								{
								msg = imagerName + "\n" + "TURN LIGHT OFF";
								lightSwitchLabel.Text = msg;
								lightSwitchLabel.ForeColor = Color.Black;
								lightPictureBox.Image = Image.FromFile("Power Off.jpg");
								}
						}
				catch(Exception)
						{
						}
				}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
				{
				if( disposing )
						{
						if (components != null)
								{
								components.Dispose();
								}
						// The picture read from file holds that file open until disposed.
						if (lightPictureBox.Image != null)
								{
								lightPictureBox.Image.Dispose();
								}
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
				System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(LightPrompt));
				this.lightPictureBox = new System.Windows.Forms.PictureBox();
				this.okButton = new System.Windows.Forms.Button();
				this.lightSwitchLabel = new System.Windows.Forms.Label();
				this.SuspendLayout();
				//
				// lightPictureBox
				//
				this.lightPictureBox.Location = new System.Drawing.Point(0, 0);
				this.lightPictureBox.Name = "lightPictureBox";
				this.lightPictureBox.Size = new System.Drawing.Size(320, 272);
				this.lightPictureBox.TabIndex = 0;
				this.lightPictureBox.TabStop = false;
				this.lightPictureBox.Click += new System.EventHandler(this.lightPictureBox_Click);
				//
				// okButton
				//
				this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
				this.okButton.Location = new System.Drawing.Point(120, 344);
				this.okButton.Name = "okButton";
				this.okButton.TabIndex = 1;
				this.okButton.Text = "OK";
				//
				// lightSwitchLabel
				//
				this.lightSwitchLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
				this.lightSwitchLabel.ForeColor = System.Drawing.Color.Black;
				this.lightSwitchLabel.Location = new System.Drawing.Point(32, 272);
				this.lightSwitchLabel.Name = "lightSwitchLabel";
				this.lightSwitchLabel.Size = new System.Drawing.Size(248, 64);
				this.lightSwitchLabel.TabIndex = 2;
				this.lightSwitchLabel.Text = "TURN OFF LIGHT";
				this.lightSwitchLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
				//
				// LightPrompt
				//
				this.AcceptButton = this.okButton;
				this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
				this.ClientSize = new System.Drawing.Size(320, 374);
				this.ControlBox = false;
				this.Controls.Add(this.lightSwitchLabel);
				this.Controls.Add(this.okButton);
				this.Controls.Add(this.lightPictureBox);
				this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
				this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
				this.MaximizeBox = false;
				this.MinimizeBox = false;
				this.Name = "LightPrompt";
				this.ShowInTaskbar = false;
				this.Text = "LightPrompt";
				this.TopMost = true;
				this.ResumeLayout(false);

				}
		#endregion

		private void lightPictureBox_Click(object sender, System.EventArgs e)
				{
				}
		}
				}
