using System.Windows.Forms;
namespace TracesConsoReport
{
    partial class TracesConso
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TracesConso));
            lblMessage = new System.Windows.Forms.Label();
            cmdClose = new System.Windows.Forms.Button();
            label1 = new System.Windows.Forms.Label();
            cmdOpen = new System.Windows.Forms.Button();
            SuspendLayout();
            // 
            // lblMessage
            // 
            lblMessage.ForeColor = System.Drawing.Color.Red;
            lblMessage.Location = new System.Drawing.Point(12, 34);
            lblMessage.Name = "lblMessage";
            lblMessage.Size = new System.Drawing.Size(597, 23);
            lblMessage.TabIndex = 0;
            lblMessage.Text = "lblMessage";
            lblMessage.Visible = false;
            // 
            // cmdClose
            // 
            cmdClose.Location = new System.Drawing.Point(529, 69);
            cmdClose.Name = "cmdClose";
            cmdClose.Size = new System.Drawing.Size(81, 23);
            cmdClose.TabIndex = 1;
            cmdClose.Text = "Close";
            cmdClose.UseVisualStyleBackColor = true;
            cmdClose.Click += cmdClose_Click;
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Location = new System.Drawing.Point(12, 9);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(123, 13);
            label1.TabIndex = 2;
            label1.Text = "The Generated Path is : ";
            // 
            // cmdOpen
            // 
            cmdOpen.Location = new System.Drawing.Point(434, 69);
            cmdOpen.Name = "cmdOpen";
            cmdOpen.Size = new System.Drawing.Size(75, 23);
            cmdOpen.TabIndex = 3;
            cmdOpen.Text = "Open";
            cmdOpen.UseVisualStyleBackColor = true;
            cmdOpen.Click += cmdOpen_Click;
            // 
            // TracesConso
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(621, 99);
            Controls.Add(cmdOpen);
            Controls.Add(label1);
            Controls.Add(cmdClose);
            Controls.Add(lblMessage);
            Icon = (System.Drawing.Icon)resources.GetObject("$this.Icon");
            MaximizeBox = false;
            Name = "TracesConso";
            StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            Text = "Traces Conso Request";
            Load += Form1_Load;
            ResumeLayout(false);
            PerformLayout();

        }

        #endregion
        private Label lblMessage;
        private Button cmdClose;
        private Label label1;
        private Button cmdOpen;
    }
}
