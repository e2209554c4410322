/*
 * Lets a user link a pending eBill registration to an existing person or discard it.
 * FillrTbGesuchtePerson looks up the registration's configuration ID and shows its fields,
 * FilllvVorselektierteTreffer lists preselected candidates, and Anzeigen loads all persons into a
 * filterable grid. Double-clicking a person in either view sends the fields, that person's ID and
 * the stored configuration ID to UpdatePersonWithEBillAccountId, so FillrTbGesuchtePerson must run
 * first. Skip and Delete both close the form, and Delete first removes the pending entry.
 */
using ObriTra.Function;
using Zuby.ADGV;
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.DirectoryServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Dialog.Business.ERechnung.Model;

namespace ObriTra
{
    [ComVisible(false)]
    public partial class FrmUpdatePerson : Form
    {
        string[] _words = null;
        /// <summary>
        /// Set only by FillrTbGesuchtePerson; stays 0 if that method never runs or finds no
        /// matching row.
        /// </summary>
        decimal eBillKonfigurationId;
        UpdatePerson _updatePerson;

        public FrmUpdatePerson(String[] words, UpdatePerson updatePerson)
        {
            _words = words;
            _updatePerson = updatePerson;
            InitializeComponent();
        }

        public bool FillrTbGesuchtePerson(String[] words)
        {
            //Declares an array with 10 lines
            String[] eBillBenutzer = new String[10];
            // Index 0 is the eBill account ID; doubling each single quote keeps a quote in the ID
            // inside the SQL string literal, so O'X becomes O''X.
            string eBillAccountId = (words[0] ?? string.Empty).Replace("'", "''");

            DataSet dataset = SQLManager.Inst.CreateSqlDataset("Select * From TbKatPersonPendentEBillAccount where EBillAccountID ='" + eBillAccountId + "'",
            "TbEreEBillKonfiguration");
            DataTable data = dataset.Tables["TbEreEBillKonfiguration"];

            // With several rows the last row's ID wins; with none the loop is skipped, the
            // previous ID stays, and the method still returns true.
            foreach (DataRow row in data.Rows)
            {
                var konfigurationId = SQLManager.Inst.GetFieldValue(row, "TbEreEBillKonfiguration_ID");
                // An empty field counts as 0; non-numeric text makes Convert.ToDecimal throw a
                // FormatException.
                this.eBillKonfigurationId = konfigurationId == "" ? 0 : Convert.ToDecimal(konfigurationId);
                if (this.eBillKonfigurationId <= 0)
                {
                    MessageBox.Show("Für die Registrierung mit der eBill-Account-ID: '" + words[0] + "' wurde keine zugewiesene Konfiguration gefunden. Bitte kontaktieren sie den Support");
                    return false;
                }
            }

            // words needs at least 15 elements, since indexes up to 14 are read; PadRight(18)
            // lines the values up in the fixed-width Courier New box.
            eBillBenutzer[0] = "Name:".PadRight(18) + words[1];
            eBillBenutzer[1] = "Vorname:".PadRight(18) + words[2];
            eBillBenutzer[2] = "Strasse:".PadRight(18) + words[3];
            eBillBenutzer[3] = "HausNr:".PadRight(18) + words[4];
            // Appends words[9] after the house number, so '12' and 'a' give '12 a'.
            eBillBenutzer[3] += " " + words[9];
            eBillBenutzer[4] = "PLZ:".PadRight(18) + words[5];
            eBillBenutzer[5] = "Ort:".PadRight(18) + words[6];
            eBillBenutzer[6] = "TelefonNr:".PadRight(18) + words[7];
            eBillBenutzer[7] = "E-Mail:".PadRight(18) + words[8];
            eBillBenutzer[8] = "Fakturanummer:".PadRight(18) + words[11];
            
            // Codes '1' and '2' show green; any other value, null included, is shown as Abmeldung
            // on tomato red.
            if (words[14] == "1")
            {
                eBillBenutzer[9] = "Status:".PadRight(18) + "Anmeldung";
                rTbGesuchtePerson.BackColor = System.Drawing.Color.LightGreen;
            }
            else if (words[14] == "2")
            {
                eBillBenutzer[9] = "Status:".PadRight(18) + "Direktanmeldung";
                rTbGesuchtePerson.BackColor = System.Drawing.Color.LightGreen;
            }
            else
            {
                eBillBenutzer[9] = "Status:".PadRight(18) + "Abmeldung";
                rTbGesuchtePerson.BackColor = System.Drawing.Color.Tomato;
            }

            //assigned string array to the lines property, each element of array writes on each line
            rTbGesuchtePerson.Lines = eBillBenutzer;
            return true;
        }

        public void FilllvVorselektierteTreffer(DataTable dataTable)
        {
            foreach (DataRow row in dataTable.Rows)
            {
                // Sub-items follow the ListView's column order, and the TbAdrPerson_ID item text
                // is what the double-click handler reads back.
                ListViewItem listViewItem = new ListViewItem(row["TbAdrPerson_ID"].ToString());
                listViewItem.SubItems.Add(row["Name"].ToString());
                listViewItem.SubItems.Add(row["Vorname"].ToString());
                listViewItem.SubItems.Add(row["Strasse"].ToString());
                listViewItem.SubItems.Add(row["HausNr"].ToString());
                listViewItem.SubItems.Add(row["HausNrZusatz"].ToString());
                listViewItem.SubItems.Add(row["PLZ"].ToString());
                listViewItem.SubItems.Add(row["Ort"].ToString());
                listViewItem.SubItems.Add(String.Format("{0:d}",row["GEBDAT"]));
                // Items are appended without clearing, so a second call adds the rows again.
                lvVorselektierteTreffer.Items.Add(listViewItem);
            }
            lvVorselektierteTreffer.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize);
        }

        private void ADGVMoeglicheTreffer_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            // MultiSelect is off and rows are selected whole, so the first selected cell's row is
            // the person the user picked.
            string TbAdrPerson_ID = ADGVMoeglicheTreffer.SelectedCells[0].OwningRow.Cells["TbAdrPerson_ID"].Value.ToString();
            _updatePerson.UpdatePersonWithEBillAccountId(_words, TbAdrPerson_ID, eBillKonfigurationId);
            Close();
        }

        private void btnAnzeigen_Click(object sender, EventArgs e)
        {
            // Loads every person with a current main address: Adressart 'MAIN' and no GUELTIGBIS
            // end date, joined through TBADRART to TBADRADRESS.
            DataSet person = SQLManager.Inst.CreateSqlDataset("SELECT DISTINCT a.TbAdrPerson_ID, a.Name, a.Vorname, c.Strasse, c.HausNr, c.HAUSNRZUSATZ, c.PLZ, c.Ort, a.GEBDAT FROM tbadrperson AS a INNER JOIN TBADRART AS b ON a.TBADRPERSON_ID = b.TBADRPERSON_ID INNER JOIN TBADRADRESS AS c ON b.TBADRADRESS_ID = c.TBADRADRESS_ID WHERE b.Adressart = 'MAIN' AND b.GUELTIGBIS IS NULL", "tbadrperson");
            bindingSource_main.DataSource = person.Tables["tbadrperson"];
            ADGVMoeglicheTreffer.SetDoubleBuffered();
            ADGVMoeglicheTreffer.DataSource = bindingSource_main;
            ADGVMoeglicheTreffer.AutoGenerateColumns = true;
            ADGVMoeglicheTreffer.ReadOnly = true;
            // Widths are set after binding because the columns are generated from the bound table;
            // each name must match one of its columns.
            ADGVMoeglicheTreffer.Columns["TbAdrPerson_ID"].Width = 110;
            ADGVMoeglicheTreffer.Columns["Name"].Width = 245;
            ADGVMoeglicheTreffer.Columns["Vorname"].Width = 245;
            ADGVMoeglicheTreffer.Columns["Strasse"].Width = 245;
            ADGVMoeglicheTreffer.Columns["HausNr"].Width = 60;
            ADGVMoeglicheTreffer.Columns["HausNrZusatz"].Width = 60;
            ADGVMoeglicheTreffer.Columns["PLZ"].Width = 60;
            ADGVMoeglicheTreffer.Columns["Ort"].Width = 135;
            ADGVMoeglicheTreffer.Columns["GEBDAT"].Width = 91;

        }

        private void btnUeberspringen_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void lvVorselektierteTreffer_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            // The focused item's text is its first column, the person's TbAdrPerson_ID.
            string TbAdrPerson_ID = lvVorselektierteTreffer.FocusedItem.Text;
            _updatePerson.UpdatePersonWithEBillAccountId(_words, TbAdrPerson_ID, eBillKonfigurationId);
            Close();
        }
        private void btnDelete_Click(object sender, EventArgs e)
        {
            // Removes the pending registration for these fields without linking any person.
            _updatePerson.DeleteFromPendentEBillAccountId(_words);
            Close();
        }
    }
}
