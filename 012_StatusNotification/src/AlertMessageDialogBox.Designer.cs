using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace StatusNotification
{
    public partial class AlertMessageDialogBox
    {

        //Form overrides dispose to clean up the component list.
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        // Required by the Windows Form Designer
        private IContainer components;

        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Label lblTitle1;
        private System.Windows.Forms.Label lblSerialNumber;
        private System.Windows.Forms.Label lblModRef;
        private System.Windows.Forms.Label lblMod;
        private System.Windows.Forms.Label lblDate;
        private System.Windows.Forms.Label lblTitle2;
        private System.Windows.Forms.Label lblTitle3;
        private System.Windows.Forms.Label lblDate1;
        private System.Windows.Forms.Panel panWarn;
        private System.Windows.Forms.Label lblAdvice;
        private System.Windows.Forms.PictureBox imgWarn;
        private System.Windows.Forms.Label lblWarn;
        private System.Windows.Forms.Panel panPen;

        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.  
        // Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AlertMessageDialogBox));
            this.btnOk = new System.Windows.Forms.Button();
            this.lblTitle1 = new System.Windows.Forms.Label();
            this.lblSerialNumber = new System.Windows.Forms.Label();
            this.lblModRef = new System.Windows.Forms.Label();
            this.lblMod = new System.Windows.Forms.Label();
            this.lblDate = new System.Windows.Forms.Label();
            this.lblTitle2 = new System.Windows.Forms.Label();
            this.lblTitle3 = new System.Windows.Forms.Label();
            this.lblDate1 = new System.Windows.Forms.Label();
            this.panWarn = new System.Windows.Forms.Panel();
            this.lblWarn = new System.Windows.Forms.Label();
            this.imgWarn = new System.Windows.Forms.PictureBox();
            this.lblAdvice = new System.Windows.Forms.Label();
            this.panPen = new System.Windows.Forms.Panel();
            this.panWarn.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.imgWarn)).BeginInit();
            this.SuspendLayout();
            // 
            // btnOk
            // 
            this.btnOk.Location = new System.Drawing.Point(194, 324);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(93, 26);
            this.btnOk.TabIndex = 0;
            this.btnOk.Text = "Ok";
            this.btnOk.UseVisualStyleBackColor = true;
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // lblTitle1
            // 
            this.lblTitle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.25f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblTitle1.Location = new System.Drawing.Point(12, 9);
            this.lblTitle1.Name = "lblTitle1";
            this.lblTitle1.Size = new System.Drawing.Size(439, 25);
            this.lblTitle1.TabIndex = 1;
            this.lblTitle1.Text = "Title1";
            this.lblTitle1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblSerialNumber
            // 
            this.lblSerialNumber.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblSerialNumber.Location = new System.Drawing.Point(11, 29);
            this.lblSerialNumber.Name = "lblSerialNumber";
            this.lblSerialNumber.Size = new System.Drawing.Size(439, 26);
            this.lblSerialNumber.TabIndex = 2;
            this.lblSerialNumber.Text = "SerialNumber";
            this.lblSerialNumber.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblModRef
            // 
            this.lblModRef.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblModRef.Location = new System.Drawing.Point(12, 47);
            this.lblModRef.Name = "lblModRef";
            this.lblModRef.Size = new System.Drawing.Size(439, 25);
            this.lblModRef.TabIndex = 3;
            this.lblModRef.Text = "ModRef";
            this.lblModRef.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblMod
            // 
            this.lblMod.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblMod.Location = new System.Drawing.Point(11, 67);
            this.lblMod.Name = "lblMod";
            this.lblMod.Size = new System.Drawing.Size(439, 19);
            this.lblMod.TabIndex = 4;
            this.lblMod.Text = "Model";
            this.lblMod.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblDate
            // 
            this.lblDate.Location = new System.Drawing.Point(12, 124);
            this.lblDate.Name = "lblDate";
            this.lblDate.Size = new System.Drawing.Size(439, 25);
            this.lblDate.TabIndex = 5;
            this.lblDate.Text = "Date";
            this.lblDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblTitle2
            // 
            this.lblTitle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.25f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblTitle2.Location = new System.Drawing.Point(11, 104);
            this.lblTitle2.Name = "lblTitle2";
            this.lblTitle2.Size = new System.Drawing.Size(439, 25);
            this.lblTitle2.TabIndex = 6;
            this.lblTitle2.Text = "Title2";
            this.lblTitle2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblTitle3
            // 
            this.lblTitle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 9f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblTitle3.Location = new System.Drawing.Point(11, 147);
            this.lblTitle3.Name = "lblTitle3";
            this.lblTitle3.Size = new System.Drawing.Size(439, 25);
            this.lblTitle3.TabIndex = 8;
            this.lblTitle3.Text = "Title3";
            this.lblTitle3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblDate1
            // 
            this.lblDate1.Location = new System.Drawing.Point(12, 168);
            this.lblDate1.Name = "lblDate1";
            this.lblDate1.Size = new System.Drawing.Size(439, 25);
            this.lblDate1.TabIndex = 7;
            this.lblDate1.Text = "Date1";
            this.lblDate1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // panWarn
            // 
            this.panWarn.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panWarn.Controls.Add(this.lblWarn);
            this.panWarn.Controls.Add(this.imgWarn);
            this.panWarn.Location = new System.Drawing.Point(11, 200);
            this.panWarn.Name = "panWarn";
            this.panWarn.Size = new System.Drawing.Size(444, 72);
            this.panWarn.TabIndex = 9;
            // 
            // lblWarn
            // 
            this.lblWarn.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblWarn.Location = new System.Drawing.Point(63, 0);
            this.lblWarn.Name = "lblWarn";
            this.lblWarn.Size = new System.Drawing.Size(376, 70);
            this.lblWarn.TabIndex = 0;
            this.lblWarn.Text = "Warn Message";
            this.lblWarn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // imgWarn
            // 
            this.imgWarn.Image = ((System.Drawing.Image)(resources.GetObject("imgWarn.Image")));
            this.imgWarn.Location = new System.Drawing.Point(-1, 13);
            this.imgWarn.Name = "imgWarn";
            this.imgWarn.Size = new System.Drawing.Size(46, 41);
            this.imgWarn.TabIndex = 0;
            this.imgWarn.TabStop = false;
            // 
            // lblAdvice
            // 
            this.lblAdvice.Location = new System.Drawing.Point(8, 288);
            this.lblAdvice.Name = "lblAdvice";
            this.lblAdvice.Size = new System.Drawing.Size(472, 33);
            this.lblAdvice.TabIndex = 10;
            this.lblAdvice.Text = "Menu Advice";
            this.lblAdvice.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // panPen
            // 
            this.panPen.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panPen.Location = new System.Drawing.Point(0, 283);
            this.panPen.Margin = new System.Windows.Forms.Padding(0);
            this.panPen.Name = "panPen";
            this.panPen.Size = new System.Drawing.Size(476, 2);
            this.panPen.TabIndex = 11;
            // 
            // AlertMessageDialogBox
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(226)))), ((int)(((byte)(226)))));
            this.ClientSize = new System.Drawing.Size(467, 362);
            this.Controls.Add(this.panPen);
            this.Controls.Add(this.lblAdvice);
            this.Controls.Add(this.panWarn);
            this.Controls.Add(this.lblTitle3);
            this.Controls.Add(this.lblDate1);
            this.Controls.Add(this.lblTitle2);
            this.Controls.Add(this.lblDate);
            this.Controls.Add(this.lblMod);
            this.Controls.Add(this.lblModRef);
            this.Controls.Add(this.lblSerialNumber);
            this.Controls.Add(this.lblTitle1);
            this.Controls.Add(this.btnOk);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.ImeMode = System.Windows.Forms.ImeMode.On;
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(550, 400);
            this.MinimizeBox = false;
            this.Name = "AlertMessageDialogBox";
            this.ShowIcon = false;
            this.Text = "CLIP Status Notification ";
            this.TopMost = true;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.AlertMessageDialogBox_FormClosing);
            this.panWarn.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.imgWarn)).EndInit();
            this.ResumeLayout(false);

        }
    }
}
