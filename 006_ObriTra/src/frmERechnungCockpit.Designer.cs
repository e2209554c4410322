#pragma warning disable CS1591

namespace ObriTra
{
    partial class frmERechnungCockpit
    {
        /// <summary>
        /// Erforderliche Designervariable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Verwendete Ressourcen bereinigen.
        /// </summary>
        /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Vom Windows Form-Designer generierter Code

        /// <summary>
        /// Erforderliche Methode für die Designerunterstützung.
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmERechnungCockpit));
            this.btn_details = new System.Windows.Forms.Button();
            this.btn_close = new System.Windows.Forms.Button();
            this.btn_fehlergelesen = new System.Windows.Forms.Button();
            this.btnPdfAnzeigen = new System.Windows.Forms.Button();
            this.ADGVFakturen = new Zuby.ADGV.AdvancedDataGridView();
            this.bindingSource_main = new System.Windows.Forms.BindingSource(this.components);
            this.btnCopyRechnungsNr = new System.Windows.Forms.Button();
            this.lblFlashMessage = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.ADGVFakturen)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.bindingSource_main)).BeginInit();
            this.SuspendLayout();
            // 
            // btn_details
            // 
            this.btn_details.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_details.Enabled = false;
            this.btn_details.Location = new System.Drawing.Point(1370, 380);
            this.btn_details.Name = "btn_details";
            this.btn_details.Size = new System.Drawing.Size(175, 27);
            this.btn_details.TabIndex = 8;
            this.btn_details.Text = "Details";
            this.btn_details.UseVisualStyleBackColor = true;
            this.btn_details.Click += new System.EventHandler(this.btn_details_Click);
            // 
            // btn_close
            // 
            this.btn_close.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_close.Location = new System.Drawing.Point(1370, 413);
            this.btn_close.Name = "btn_close";
            this.btn_close.Size = new System.Drawing.Size(175, 27);
            this.btn_close.TabIndex = 10;
            this.btn_close.Text = "Schliessen";
            this.btn_close.UseVisualStyleBackColor = true;
            this.btn_close.Click += new System.EventHandler(this.btn_close_Click);
            // 
            // btn_fehlergelesen
            // 
            this.btn_fehlergelesen.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btn_fehlergelesen.Location = new System.Drawing.Point(12, 451);
            this.btn_fehlergelesen.Name = "btn_fehlergelesen";
            this.btn_fehlergelesen.Size = new System.Drawing.Size(243, 22);
            this.btn_fehlergelesen.TabIndex = 11;
            this.btn_fehlergelesen.Text = "Alle Fehler als gelesen markieren";
            this.btn_fehlergelesen.UseVisualStyleBackColor = true;
            this.btn_fehlergelesen.Click += new System.EventHandler(this.btn_fehlergelesen_Click);
            // 
            // btnPdfAnzeigen
            // 
            this.btnPdfAnzeigen.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnPdfAnzeigen.Location = new System.Drawing.Point(1370, 347);
            this.btnPdfAnzeigen.Name = "btnPdfAnzeigen";
            this.btnPdfAnzeigen.Size = new System.Drawing.Size(175, 27);
            this.btnPdfAnzeigen.TabIndex = 14;
            this.btnPdfAnzeigen.Text = "PDF anzeigen";
            this.btnPdfAnzeigen.UseVisualStyleBackColor = true;
            this.btnPdfAnzeigen.Click += new System.EventHandler(this.btnPdfAnzeigen_Click);
            // 
            // ADGVFakturen
            // 
            this.ADGVFakturen.AllowUserToAddRows = false;
            this.ADGVFakturen.AllowUserToDeleteRows = false;
            this.ADGVFakturen.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.ADGVFakturen.FilterAndSortEnabled = true;
            this.ADGVFakturen.Location = new System.Drawing.Point(12, 12);
            this.ADGVFakturen.MultiSelect = false;
            this.ADGVFakturen.Name = "ADGVFakturen";
            this.ADGVFakturen.ReadOnly = true;
            this.ADGVFakturen.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.ADGVFakturen.Size = new System.Drawing.Size(1352, 428);
            this.ADGVFakturen.TabIndex = 20;
            this.ADGVFakturen.RowsAdded += new System.Windows.Forms.DataGridViewRowsAddedEventHandler(this.ADGVFakturen_RowsAdded);
            this.ADGVFakturen.KeyUp += new System.Windows.Forms.KeyEventHandler(this.ADGVFakturen_KeyUp);
            this.ADGVFakturen.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.ADGVFakturen_MouseDoubleClick);
            // 
            // btnCopyRechnungsNr
            // 
            this.btnCopyRechnungsNr.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCopyRechnungsNr.Location = new System.Drawing.Point(1370, 314);
            this.btnCopyRechnungsNr.Name = "btnCopyRechnungsNr";
            this.btnCopyRechnungsNr.Size = new System.Drawing.Size(175, 27);
            this.btnCopyRechnungsNr.TabIndex = 21;
            this.btnCopyRechnungsNr.Text = "RechnungsNr. kopieren";
            this.btnCopyRechnungsNr.UseVisualStyleBackColor = true;
            this.btnCopyRechnungsNr.Click += new System.EventHandler(this.btnCopyRechnungsNr_Click);
            // 
            // lblFlashMessage
            // 
            this.lblFlashMessage.AutoSize = true;
            this.lblFlashMessage.Location = new System.Drawing.Point(1370, 12);
            this.lblFlashMessage.MaximumSize = new System.Drawing.Size(175, 0);
            this.lblFlashMessage.MinimumSize = new System.Drawing.Size(175, 0);
            this.lblFlashMessage.Name = "lblFlashMessage";
            this.lblFlashMessage.Size = new System.Drawing.Size(175, 13);
            this.lblFlashMessage.TabIndex = 22;
            // 
            // frmERechnungCockpit
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1557, 480);
            this.Controls.Add(this.lblFlashMessage);
            this.Controls.Add(this.btnCopyRechnungsNr);
            this.Controls.Add(this.ADGVFakturen);
            this.Controls.Add(this.btnPdfAnzeigen);
            this.Controls.Add(this.btn_fehlergelesen);
            this.Controls.Add(this.btn_close);
            this.Controls.Add(this.btn_details);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "frmERechnungCockpit";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ERechnung-Cockpit";
            this.Load += new System.EventHandler(this.frmERechnungCockpit_Load);
            ((System.ComponentModel.ISupportInitialize)(this.ADGVFakturen)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.bindingSource_main)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button btn_details;
        private System.Windows.Forms.Button btn_close;
        private System.Windows.Forms.Button btn_fehlergelesen;
        private System.Windows.Forms.Button btnPdfAnzeigen;
        private Zuby.ADGV.AdvancedDataGridView ADGVFakturen;
        private System.Windows.Forms.BindingSource bindingSource_main;
        private System.Windows.Forms.Button btnCopyRechnungsNr;
        private System.Windows.Forms.Label lblFlashMessage;
    }
}

#pragma warning restore CS1591
