namespace ObriTra
{
    partial class FrmUpdatePerson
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmUpdatePerson));
            this.directoryEntry1 = new System.DirectoryServices.DirectoryEntry();
            this.lvVorselektierteTreffer = new System.Windows.Forms.ListView();
            this.CTbAdrPerson_ID = new System.Windows.Forms.ColumnHeader();
            this.CName = new System.Windows.Forms.ColumnHeader();
            this.CVorname = new System.Windows.Forms.ColumnHeader();
            this.CStrasse = new System.Windows.Forms.ColumnHeader();
            this.CHausNr = new System.Windows.Forms.ColumnHeader();
            this.CHausNrZusatz = new System.Windows.Forms.ColumnHeader();
            this.CPLZ = new System.Windows.Forms.ColumnHeader();
            this.COrt = new System.Windows.Forms.ColumnHeader();
            this.CGebDat = new System.Windows.Forms.ColumnHeader();
            this.lblGesuchtePerson = new System.Windows.Forms.Label();
            this.lblVorselektierteTreffer = new System.Windows.Forms.Label();
            this.rTbGesuchtePerson = new System.Windows.Forms.RichTextBox();
            this.btnAnzeigen = new System.Windows.Forms.Button();
            this.btnUeberspringen = new System.Windows.Forms.Button();
            this.lblMoeglicheTreffer = new System.Windows.Forms.Label();
            this.btnDelete = new System.Windows.Forms.Button();
            this.ADGVMoeglicheTreffer = new Zuby.ADGV.AdvancedDataGridView();
            this.bindingSource_main = new System.Windows.Forms.BindingSource(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.ADGVMoeglicheTreffer)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.bindingSource_main)).BeginInit();
            this.SuspendLayout();
            // 
            // lvVorselektierteTreffer
            // 
            this.lvVorselektierteTreffer.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.CTbAdrPerson_ID,
            this.CName,
            this.CVorname,
            this.CStrasse,
            this.CHausNr,
            this.CHausNrZusatz,
            this.CPLZ,
            this.COrt,
            this.CGebDat});
            this.lvVorselektierteTreffer.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lvVorselektierteTreffer.FullRowSelect = true;
            this.lvVorselektierteTreffer.HideSelection = false;
            this.lvVorselektierteTreffer.Location = new System.Drawing.Point(404, 37);
            this.lvVorselektierteTreffer.Name = "lvVorselektierteTreffer";
            this.lvVorselektierteTreffer.Size = new System.Drawing.Size(929, 196);
            this.lvVorselektierteTreffer.TabIndex = 9;
            this.lvVorselektierteTreffer.UseCompatibleStateImageBehavior = false;
            this.lvVorselektierteTreffer.View = System.Windows.Forms.View.Details;
            this.lvVorselektierteTreffer.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.lvVorselektierteTreffer_MouseDoubleClick);
            // 
            // CTbAdrPerson_ID
            // 
            this.CTbAdrPerson_ID.Text = "TbAdrPerson_ID";
            this.CTbAdrPerson_ID.Width = 94;
            // 
            // CName
            // 
            this.CName.Text = "Name";
            this.CName.Width = 91;
            // 
            // CVorname
            // 
            this.CVorname.Text = "Vorname";
            this.CVorname.Width = 103;
            // 
            // CStrasse
            // 
            this.CStrasse.Text = "Strasse";
            this.CStrasse.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // CHausNr
            // 
            this.CHausNr.Text = "HausNr";
            // 
            // CHausNrZusatz
            // 
            this.CHausNrZusatz.Text = "HausNrZusatz";
            // 
            // CPLZ
            // 
            this.CPLZ.Text = "PLZ";
            // 
            // COrt
            // 
            this.COrt.Text = "Ort";
            // 
            // CGebDat
            // 
            this.CGebDat.Text = "GebDat";
            // 
            // lblGesuchtePerson
            // 
            this.lblGesuchtePerson.AutoSize = true;
            this.lblGesuchtePerson.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblGesuchtePerson.Location = new System.Drawing.Point(14, 10);
            this.lblGesuchtePerson.Name = "lblGesuchtePerson";
            this.lblGesuchtePerson.Size = new System.Drawing.Size(301, 14);
            this.lblGesuchtePerson.TabIndex = 11;
            this.lblGesuchtePerson.Text = "Person konnte nicht indentifiziert werden:";
            // 
            // lblVorselektierteTreffer
            // 
            this.lblVorselektierteTreffer.AutoSize = true;
            this.lblVorselektierteTreffer.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblVorselektierteTreffer.Location = new System.Drawing.Point(401, 10);
            this.lblVorselektierteTreffer.Name = "lblVorselektierteTreffer";
            this.lblVorselektierteTreffer.Size = new System.Drawing.Size(231, 14);
            this.lblVorselektierteTreffer.TabIndex = 12;
            this.lblVorselektierteTreffer.Text = "Mögliche vorselektierte Treffer:";
            // 
            // rTbGesuchtePerson
            // 
            this.rTbGesuchtePerson.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.rTbGesuchtePerson.Location = new System.Drawing.Point(21, 61);
            this.rTbGesuchtePerson.Name = "rTbGesuchtePerson";
            this.rTbGesuchtePerson.ReadOnly = true;
            this.rTbGesuchtePerson.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None;
            this.rTbGesuchtePerson.Size = new System.Drawing.Size(347, 171);
            this.rTbGesuchtePerson.TabIndex = 13;
            this.rTbGesuchtePerson.Text = "";
            // 
            // btnAnzeigen
            // 
            this.btnAnzeigen.Location = new System.Drawing.Point(269, 272);
            this.btnAnzeigen.Name = "btnAnzeigen";
            this.btnAnzeigen.Size = new System.Drawing.Size(99, 23);
            this.btnAnzeigen.TabIndex = 14;
            this.btnAnzeigen.Text = "Anzeigen";
            this.btnAnzeigen.UseVisualStyleBackColor = true;
            this.btnAnzeigen.Click += new System.EventHandler(this.btnAnzeigen_Click);
            // 
            // btnUeberspringen
            // 
            this.btnUeberspringen.Location = new System.Drawing.Point(1128, 581);
            this.btnUeberspringen.Name = "btnUeberspringen";
            this.btnUeberspringen.Size = new System.Drawing.Size(99, 23);
            this.btnUeberspringen.TabIndex = 16;
            this.btnUeberspringen.Text = "Überspringen";
            this.btnUeberspringen.UseVisualStyleBackColor = true;
            this.btnUeberspringen.Click += new System.EventHandler(this.btnUeberspringen_Click);
            // 
            // lblMoeglicheTreffer
            // 
            this.lblMoeglicheTreffer.AutoSize = true;
            this.lblMoeglicheTreffer.Location = new System.Drawing.Point(18, 276);
            this.lblMoeglicheTreffer.Name = "lblMoeglicheTreffer";
            this.lblMoeglicheTreffer.Size = new System.Drawing.Size(168, 14);
            this.lblMoeglicheTreffer.TabIndex = 17;
            this.lblMoeglicheTreffer.Text = "Alle möglichen Treffer:";
            // 
            // btnDelete
            // 
            this.btnDelete.Location = new System.Drawing.Point(1233, 581);
            this.btnDelete.Name = "btnDelete";
            this.btnDelete.Size = new System.Drawing.Size(99, 23);
            this.btnDelete.TabIndex = 18;
            this.btnDelete.Text = "Löschen";
            this.btnDelete.UseVisualStyleBackColor = true;
            this.btnDelete.Click += new System.EventHandler(this.btnDelete_Click);
            // 
            // ADGVMoeglicheTreffer
            // 
            this.ADGVMoeglicheTreffer.AllowUserToAddRows = false;
            this.ADGVMoeglicheTreffer.AllowUserToDeleteRows = false;
            this.ADGVMoeglicheTreffer.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.ADGVMoeglicheTreffer.FilterAndSortEnabled = true;
            this.ADGVMoeglicheTreffer.Location = new System.Drawing.Point(21, 301);
            this.ADGVMoeglicheTreffer.MultiSelect = false;
            this.ADGVMoeglicheTreffer.Name = "ADGVMoeglicheTreffer";
            this.ADGVMoeglicheTreffer.ReadOnly = true;
            this.ADGVMoeglicheTreffer.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.ADGVMoeglicheTreffer.Size = new System.Drawing.Size(1311, 274);
            this.ADGVMoeglicheTreffer.TabIndex = 19;
            this.ADGVMoeglicheTreffer.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.ADGVMoeglicheTreffer_MouseDoubleClick);
            // 
            // FrmUpdatePerson
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1344, 613);
            this.Controls.Add(this.ADGVMoeglicheTreffer);
            this.Controls.Add(this.btnDelete);
            this.Controls.Add(this.lblMoeglicheTreffer);
            this.Controls.Add(this.btnUeberspringen);
            this.Controls.Add(this.btnAnzeigen);
            this.Controls.Add(this.rTbGesuchtePerson);
            this.Controls.Add(this.lblVorselektierteTreffer);
            this.Controls.Add(this.lblGesuchtePerson);
            this.Controls.Add(this.lvVorselektierteTreffer);
            this.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(1360, 620);
            this.Name = "FrmUpdatePerson";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Person Aktualisieren";
            ((System.ComponentModel.ISupportInitialize)(this.ADGVMoeglicheTreffer)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.bindingSource_main)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.DirectoryServices.DirectoryEntry directoryEntry1;
        private System.Windows.Forms.ListView lvVorselektierteTreffer;
        private System.Windows.Forms.ColumnHeader CTbAdrPerson_ID;
        private System.Windows.Forms.ColumnHeader CName;
        private System.Windows.Forms.ColumnHeader CVorname;
        private System.Windows.Forms.ColumnHeader CStrasse;
        private System.Windows.Forms.ColumnHeader CHausNr;
        private System.Windows.Forms.ColumnHeader CHausNrZusatz;
        private System.Windows.Forms.ColumnHeader CPLZ;
        private System.Windows.Forms.ColumnHeader COrt;
        private System.Windows.Forms.ColumnHeader CGebDat;
        private System.Windows.Forms.Label lblGesuchtePerson;
        private System.Windows.Forms.Label lblVorselektierteTreffer;
        private System.Windows.Forms.RichTextBox rTbGesuchtePerson;
        private System.Windows.Forms.Button btnAnzeigen;
        private System.Windows.Forms.Button btnUeberspringen;
        private System.Windows.Forms.Label lblMoeglicheTreffer;
        private System.Windows.Forms.Button btnDelete;
        private Zuby.ADGV.AdvancedDataGridView ADGVMoeglicheTreffer;
        private System.Windows.Forms.BindingSource bindingSource_main;
    }
}
