namespace VRCaricaArchivi
{
    partial class Form1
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.buttonStart = new System.Windows.Forms.Button();
            this.buttonScegliFile = new System.Windows.Forms.Button();
            this.textBoxFileDaImportare = new System.Windows.Forms.TextBox();
            this.richTextBoxLavagna = new System.Windows.Forms.RichTextBox();
            this.buttonClose = new System.Windows.Forms.Button();
            this.checkBoxAzzeraDB = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // buttonStart
            // 
            this.buttonStart.Image = ((System.Drawing.Image)(resources.GetObject("buttonStart.Image")));
            this.buttonStart.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.buttonStart.Location = new System.Drawing.Point(12, 311);
            this.buttonStart.Name = "buttonStart";
            this.buttonStart.Size = new System.Drawing.Size(75, 56);
            this.buttonStart.TabIndex = 0;
            this.buttonStart.Text = "Start";
            this.buttonStart.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.buttonStart.UseVisualStyleBackColor = true;
            this.buttonStart.Click += new System.EventHandler(this.buttonStart_Click);
            // 
            // buttonScegliFile
            // 
            this.buttonScegliFile.Location = new System.Drawing.Point(407, 21);
            this.buttonScegliFile.Name = "buttonScegliFile";
            this.buttonScegliFile.Size = new System.Drawing.Size(34, 23);
            this.buttonScegliFile.TabIndex = 1;
            this.buttonScegliFile.Text = "...";
            this.buttonScegliFile.UseVisualStyleBackColor = true;
            this.buttonScegliFile.Click += new System.EventHandler(this.buttonScegliFile_Click);
            // 
            // textBoxFileDaImportare
            // 
            this.textBoxFileDaImportare.Location = new System.Drawing.Point(21, 21);
            this.textBoxFileDaImportare.Name = "textBoxFileDaImportare";
            this.textBoxFileDaImportare.Size = new System.Drawing.Size(366, 20);
            this.textBoxFileDaImportare.TabIndex = 2;
            // 
            // richTextBoxLavagna
            // 
            this.richTextBoxLavagna.BackColor = System.Drawing.Color.White;
            this.richTextBoxLavagna.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.richTextBoxLavagna.Location = new System.Drawing.Point(21, 73);
            this.richTextBoxLavagna.Name = "richTextBoxLavagna";
            this.richTextBoxLavagna.ReadOnly = true;
            this.richTextBoxLavagna.Size = new System.Drawing.Size(366, 215);
            this.richTextBoxLavagna.TabIndex = 3;
            this.richTextBoxLavagna.Text = "";
            this.richTextBoxLavagna.WordWrap = false;
            // 
            // buttonClose
            // 
            this.buttonClose.Image = ((System.Drawing.Image)(resources.GetObject("buttonClose.Image")));
            this.buttonClose.Location = new System.Drawing.Point(383, 311);
            this.buttonClose.Name = "buttonClose";
            this.buttonClose.Size = new System.Drawing.Size(75, 56);
            this.buttonClose.TabIndex = 4;
            this.buttonClose.Text = "Chiudi";
            this.buttonClose.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.buttonClose.UseVisualStyleBackColor = true;
            this.buttonClose.Click += new System.EventHandler(this.buttonClose_Click);
            // 
            // checkBoxAzzeraDB
            // 
            this.checkBoxAzzeraDB.AutoSize = true;
            this.checkBoxAzzeraDB.Location = new System.Drawing.Point(21, 47);
            this.checkBoxAzzeraDB.Name = "checkBoxAzzeraDB";
            this.checkBoxAzzeraDB.Size = new System.Drawing.Size(158, 17);
            this.checkBoxAzzeraDB.TabIndex = 5;
            this.checkBoxAzzeraDB.Text = "Azzera db prima di importare";
            this.checkBoxAzzeraDB.UseVisualStyleBackColor = true;
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(468, 379);
            this.Controls.Add(this.checkBoxAzzeraDB);
            this.Controls.Add(this.buttonClose);
            this.Controls.Add(this.richTextBoxLavagna);
            this.Controls.Add(this.textBoxFileDaImportare);
            this.Controls.Add(this.buttonScegliFile);
            this.Controls.Add(this.buttonStart);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Form1";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Programma aggiornamento archivi";
            this.TopMost = true;
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button buttonStart;
        private System.Windows.Forms.Button buttonScegliFile;
        private System.Windows.Forms.TextBox textBoxFileDaImportare;
        private System.Windows.Forms.RichTextBox richTextBoxLavagna;
        private System.Windows.Forms.Button buttonClose;
        private System.Windows.Forms.CheckBox checkBoxAzzeraDB;
    }
}
