/*
 * Fixed-size, topmost dialog that shows a stats text and, below it, the imager name above GOOD in
 * green or BAD in red; the imager name is also the window title. It has no control box. Its OK
 * button is both the accept and the cancel button, so clicking OK, pressing Enter or pressing
 * Escape all give DialogResult.OK.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Valvinex.Imaging
{
    public class PassFail : System.Windows.Forms.Form
    {
	
        private System.Windows.Forms.Button OKbutton;
        private System.Windows.Forms.Label statsLabel;
        private System.Windows.Forms.Label passFailLabel;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

        public PassFail(bool pass, string stats, string ImagerName)
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            this.Text = ImagerName;
            statsLabel.Text = stats;
            if (pass)
            {
                // The \n puts the verdict on its own line under the name.
                passFailLabel.Text = String.Format("{0}\nGOOD", ImagerName);
                passFailLabel.ForeColor = Color.Green;
            }
            else
            {
                passFailLabel.Text = String.Format("{0}\nBAD", ImagerName);
                passFailLabel.ForeColor = Color.Red;
            }
        }


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            // Disposes the designer container, if one was created, before disposing the base form.
            if( disposing )
            {
                if (components != null) 
                {
                    components.Dispose();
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
            this.OKbutton = new System.Windows.Forms.Button();
            this.statsLabel = new System.Windows.Forms.Label();
            this.passFailLabel = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // OKbutton
            // 
            this.OKbutton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.OKbutton.Location = new System.Drawing.Point(80, 232);
            this.OKbutton.Name = "OKbutton";
            this.OKbutton.TabIndex = 0;
            this.OKbutton.Text = "OK";
            // 
            // statsLabel
            // 
            this.statsLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.statsLabel.Location = new System.Drawing.Point(13, 13);
            this.statsLabel.Name = "statsLabel";
            this.statsLabel.Size = new System.Drawing.Size(208, 72);
            this.statsLabel.TabIndex = 1;
            this.statsLabel.Text = "Stats";
            // 
            // passFailLabel
            // 
            this.passFailLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 27.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.passFailLabel.ForeColor = System.Drawing.Color.Green;
            this.passFailLabel.Location = new System.Drawing.Point(0, 93);
            this.passFailLabel.Name = "passFailLabel";
            this.passFailLabel.Size = new System.Drawing.Size(240, 131);
            this.passFailLabel.TabIndex = 2;
            this.passFailLabel.Text = "GOOD";
            this.passFailLabel.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            // 
            // PassFail
            // 
            this.AcceptButton = this.OKbutton;
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.CancelButton = this.OKbutton;
            this.ClientSize = new System.Drawing.Size(234, 264);
            this.ControlBox = false;
            this.Controls.Add(this.passFailLabel);
            this.Controls.Add(this.statsLabel);
            this.Controls.Add(this.OKbutton);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "PassFail";
            this.ShowInTaskbar = false;
            this.Text = "PassFail";
            this.TopMost = true;
            this.ResumeLayout(false);

        }
        #endregion

    }
}
