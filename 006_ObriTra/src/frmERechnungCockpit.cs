/*
 * Shows invoice history rows in a filterable, read-only grid and lets the user open a row's
 * protocol, view its stored PDF or copy its invoice number. The Load handler runs one joined
 * query, binds the result through bindingSource_main, then sizes or hides columns by the aliases
 * that query defines, so a renamed alias must change in both places. RowsAdded colors rows from
 * the hidden StatusIntern, StatusPost and StornoSerie_ID columns. Each selection-based action
 * reads the FaktNr cell of the selected row and fetches further data by that number.
 * addFlashMessage and timerHideLabel together show a short confirmation in lblFlashMessage.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Diagnostics;
using System.Runtime.InteropServices;

using Dialog.Business.ERechnung.Model;

namespace ObriTra
{
    [ComVisible(false)]
    public partial class frmERechnungCockpit : Form
    {
        /// <summary>
        /// Timer hinzufügen für die Meldungsanzeige im Label
        /// </summary>
        private Timer timerHideLabel = new Timer();


        /// <summary>
        /// Initialisierung der Form
        /// </summary>
        public frmERechnungCockpit()
        {
            // Must run first, because it creates every control the following lines touch.
            InitializeComponent();

            // Both buttons stay off until Load finds at least one row; the designer disables only
            // btn_details, so btnCopyRechnungsNr needs this line.
            btn_details.Enabled = false;
            btnCopyRechnungsNr.Enabled = false;
            // The label starts empty and hidden; addFlashMessage is what makes it visible.
            lblFlashMessage.Text = "";
            lblFlashMessage.Visible = false;
        }


        /// <summary>
        /// Hide Label nach Timer-Tick
        /// </summary>
        /// <param name="sender">Aufrufer des Ereignisbehandlungsprogramms/param>
        /// <param name="e">Die Ereignisdaten</param>
        private void TimerHideLabel_Tick(object sender, EventArgs e)
        {
            // Runs after the 5000 ms interval set in addFlashMessage; stopping the timer keeps the
            // label from being hidden again until the next message starts it.
            lblFlashMessage.Visible = false;
            lblFlashMessage.Text = "";
            timerHideLabel.Stop();
        }


        /// <summary>
        /// Laden der Daten für DataGridView
        /// </summary>
        /// <param name="sender">Aufrufer des Ereignisbehandlungsprogramms/param>
        /// <param name="e">Die Ereignisdaten</param>
        private void frmERechnungCockpit_Load(object sender, EventArgs e)
        {
            // The inner joins drop any history row whose invoice, setup, person or series is
            // missing. The aliases defined here are the column names used by the width settings
            // below and by RowsAdded, and StatusIntern, StatusPost and StornoSerie_ID come back
            // raw beside their text forms because the coloring compares raw values. A code not
            // listed in a CASE yields NULL text; a person without VORNAME shows NAME alone,
            // otherwise NAME plus space plus VORNAME. StatusRechnung becomes 'Abgeschlossen' only
            // when ReasonText is NULL and StatusPost is 'OK'. ISNULL turns a missing
            // StornoSerie_ID into 0.
            string strSQL = "SELECT " +
                         	"TbFakFakt.FaktNr, " +
                    		"CAST(TbFakFakt.FaktDatum AS DATE) AS 'Fakt-Datum', " +
                    		"CASE WHEN TbFakFakt.StornoSerie_ID IS NOT NULL THEN 'Ja' ELSE 'Nein' END AS 'Storniert', " +
                    		"CASE WHEN TBADRPERSON.VORNAME IS NULL THEN TBADRPERSON.NAME ELSE TBADRPERSON.NAME + ' ' + TBADRPERSON.VORNAME END AS Rechnungsempfänger, " + 
                    		"TbFakFaktSetup.Code + ' - ' + TbFakFaktSetup.BEZ AS 'Faktura-Setup', " +
                    		"TBFIBSERIE.BEZ as Serie, " + 
				            "CASE TbFakERechnungHistory.ErstellungsModul " +
                    			   "WHEN 'GEB' THEN 'Gebührenfakturierung' " +
                    			   "WHEN 'DEB' THEN 'Debitorenverwaltung' " +
                    			   "WHEN 'STE' THEN 'Steuern' " +
                    		"END AS Herkunft, " +
                    		"CASE TbFakERechnungHistory.StatusIntern " +
                    			 "WHEN 0 THEN 'Rechnung gedruckt' " +
                    			 "WHEN 1 THEN 'Rechnung versendet' " +
                    			 "WHEN 2 THEN 'Rechnung an Debitoren übergeben' " +
                    			 "WHEN 3 THEN 'Rechnung bezahlt' " +
                    		"END AS StatusInternText, " +
                    		"CASE TbFakERechnungHistory.StatusPost " +
                    			 "WHEN 'Nicht OK' THEN 'Nicht überprüft' " +
                    			 "WHEN 'OK' THEN 'OK von Post' " +
                    		"END AS StatusPostText, " +
                    		"CASE WHEN TbFakERechnungHistory.ReasonText IS NULL AND TbFakERechnungHistory.StatusPost = 'OK' THEN 'Abgeschlossen' ELSE TbFakERechnungHistory.ReasonText END AS StatusRechnung, " +
                    		"TbFakERechnungHistory.StatusIntern AS StatusIntern, " +
                    		"TbFakERechnungHistory.StatusPost AS StatusPost, " +
                            "ISNULL(TbFakFakt.StornoSerie_ID, 0) AS StornoSerie_ID " +
                    "FROM " +
                    	"TbFakERechnungHistory " +
                    		"INNER JOIN TbFakFakt ON TbFakERechnungHistory.TbFakFakt_ID = TbFakFakt.TbFakFakt_ID " +
                    		"INNER JOIN TbFakFaktSetup ON TbFakFakt.TbFakFaktSetup_ID = TbFakFaktSetup.TbFakFaktSetup_ID " +
                    		"INNER JOIN TBADRPERSON ON TbFakFakt.TbAdrPerson_ID_Adr = TBADRPERSON.TBADRPERSON_ID " +
                    		"INNER JOIN TBFIBSERIE ON TbFakFakt.TbFibSerie_ID = TBFIBSERIE.TBFIBSERIE_ID " +
                    "ORDER BY TbFakFakt.FaktDatum DESC";

            // The result table is named "fakturen"; the row check below reads Tables[0], which is
            // the same table as long as the dataset holds only this one.
            DataSet ds = SQLManager.Inst.CreateSqlDataset(strSQL, "fakturen");
            bindingSource_main.DataSource = ds.Tables["fakturen"];

            // An empty result leaves both row-based buttons disabled; any row enables them.
            if (ds.Tables[0].Rows.Count == 0)
            {
                btn_details.Enabled = false;
                btnCopyRechnungsNr.Enabled = false;
            }
            else
            {
                btn_details.Enabled = true;
                btnCopyRechnungsNr.Enabled = true;
            }

            // Setting the various properties
            ADGVFakturen.SetDoubleBuffered();
            // The column lookups below rely on columns generated from the bound table; a name
            // missing from the query makes Columns[...] return null and the Width assignment
            // throw.
            ADGVFakturen.DataSource = bindingSource_main;
            ADGVFakturen.AutoGenerateColumns = true;
            ADGVFakturen.ReadOnly = true;
            ADGVFakturen.Columns["FaktNr"].Width = 100;
            ADGVFakturen.Columns["Fakt-Datum"].Width = 80;
            ADGVFakturen.Columns["Storniert"].Width = 70;
            ADGVFakturen.Columns["Rechnungsempfänger"].Width = 150;
            ADGVFakturen.Columns["Faktura-Setup"].Width = 200;
            ADGVFakturen.Columns["Serie"].Width = 200;
            ADGVFakturen.Columns["Herkunft"].Width = 120;
            ADGVFakturen.Columns["StatusInternText"].Width = 120;
            ADGVFakturen.Columns["StatusPostText"].Width = 120;
            ADGVFakturen.Columns["StatusRechnung"].Width = 120;
            // Hidden, but still read by RowsAdded for the row colors.
            ADGVFakturen.Columns["StatusIntern"].Visible = false;
            ADGVFakturen.Columns["StatusPost"].Visible = false;
            ADGVFakturen.Columns["StornoSerie_ID"].Visible = false;
        }


        /// <summary>
        /// Einfärben der DataGridView-Zeilen
        /// </summary>
        /// <param name="sender">Aufrufer des Ereignisbehandlungsprogramms/param>
        /// <param name="e">Die Ereignisdaten</param>
        private void ADGVFakturen_RowsAdded(object sender, DataGridViewRowsAddedEventArgs e)
        {
            // Every RowsAdded event recolors all rows in the grid, not only the added range. Later
            // tests overwrite earlier ones, so cancelled beats NOK, NOK beats OK, and OK beats
            // unpaid. Example: StatusIntern 1, StatusPost 'OK', StornoSerie_ID 0 turns orange,
            // then light green, and ends light green; a row matching no test keeps the default
            // color.
            foreach (DataGridViewRow row in ADGVFakturen.Rows)
            {
                // Rows without a FaktNr value are skipped and keep their color.
                if (row.Cells["FaktNr"].Value != null)
                {

                    int intStatusIntern = Convert.ToInt32(row.Cells["StatusIntern"].Value);
                    // A DBNull StatusPost turns into an empty string here and matches none of the
                    // string tests.
                    string strStatusPost = row.Cells["StatusPost"].Value.ToString();
                    int intStornoSerie = Convert.ToInt32(row.Cells["StornoSerie_ID"].Value);

                    // In the query, StatusIntern 3 is the paid state, so any lower value marks a
                    // not yet paid invoice.
                    if (intStatusIntern < 3)
                    {
                        row.DefaultCellStyle.BackColor = Color.Orange;
                    }

                    if (strStatusPost == "OK")
                    {
                        row.DefaultCellStyle.BackColor = Color.LightGreen;
                    }

                    if (strStatusPost == "NOK")
                    {
                        row.DefaultCellStyle.BackColor = Color.Tomato;
                    }

                    // A nonzero StornoSerie_ID is the same condition the query shows as
                    // 'Storniert' = 'Ja'; tested last so it always wins.
                    if (intStornoSerie != 0)
                    {
                        row.DefaultCellStyle.BackColor = Color.MediumPurple;
                    }
                }

            }
        }


        /// <summary>
        /// Cockpit schliessen
        /// </summary>
        /// <param name="sender">Aufrufer des Ereignisbehandlungsprogramms/param>
        /// <param name="e">Die Ereignisdaten</param>
        private void btn_close_Click(object sender, EventArgs e)
        {
            Close();
        }


        /// <summary>
        /// Alle Fehler als gelesen markieren
        /// </summary>
        /// <param name="sender">Aufrufer des Ereignisbehandlungsprogramms/param>
        /// <param name="e">Die Ereignisdaten</param>
        private void btn_fehlergelesen_Click(object sender, EventArgs e)
        {
            // Passes the history table and the expressions FehlerGelesen = 1 and FehlerGelesen =
            // 0; the grid is not reloaded afterwards.
            SQLManager.Inst.Update("TbFakERechnungHistory", "FehlerGelesen = 1", "FehlerGelesen = 0");
        }


        /// <summary>
        /// Protokollansicht mit Details der Rechnung öffnen
        /// </summary>
        /// <param name="sender">Aufrufer des Ereignisbehandlungsprogramms/param>
        /// <param name="e">Die Ereignisdaten</param>
        private void btn_details_Click(object sender, EventArgs e)
        {
            // With FullRowSelect and MultiSelect off, all selected cells lie in one row, so the
            // first cell's RowIndex identifies it.
            if (ADGVFakturen.SelectedCells.Count > 0)
            {
                LoadFrmERechnungProtokoll(ADGVFakturen.SelectedCells[0].RowIndex);
            }
            else
            {
                MessageBox.Show("Es muss eine Rechnung selektiert werden");
            }

        }


        /// <summary>
        /// Zelle in DataGridView mit Doppelklick zur Detailsansicht öffnen
        /// </summary>
        /// <param name="sender">Aufrufer des Ereignisbehandlungsprogramms/param>
        /// <param name="e">Die Ereignisdaten</param>
        private void ADGVFakturen_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            // Unlike the button, a double click without a selection does nothing and shows no
            // message.
            if (ADGVFakturen.SelectedCells.Count > 0)
            {
                LoadFrmERechnungProtokoll(ADGVFakturen.SelectedCells[0].RowIndex);
            }
        }


        /// <summary>
        /// Protokoll öffnen
        /// </summary>
        /// <param name="rowindex">Row-Index des selektierten Eintrags in der DataGridView</param>
        public void LoadFrmERechnungProtokoll(int rowindex)
        {
            // Single quotes in the number are doubled so it stays one SQL literal, e.g. O'1
            // becomes 'O''1'. The looked-up ID is converted to double for the protocol form's
            // constructor, which shows its dialog by itself, so no reference is kept here.
            string strFaktNr = Convert.ToString(ADGVFakturen.Rows[rowindex].Cells["FaktNr"].Value);
            new frmERechnungProtokoll(Convert.ToDouble(SQLManager.Inst.GetFieldValue("TbFakFakt", "TbFakFakt_ID", "FaktNr = '" + strFaktNr.Replace("'", "''") + "'")));
        }


        /// <summary>
        /// BASE64-String in Std-Temp-Pfad als PDF speichern und anzeigen 
        /// </summary>
        /// <param name="sender">Aufrufer des Ereignisbehandlungsprogramms/param>
        /// <param name="e">Die Ereignisdaten</param>
        private void btnPdfAnzeigen_Click(object sender, EventArgs e)
        {
            if (ADGVFakturen.SelectedCells.Count > 0)
            {
                // Same FaktNr lookup and quote doubling as LoadFrmERechnungProtokoll, but reading
                // the Base64 column.
                string strFaktNr = Convert.ToString(ADGVFakturen.Rows[ADGVFakturen.SelectedCells[0].RowIndex].Cells["FaktNr"].Value);
                string strBase64 = SQLManager.Inst.GetFieldValue("TbFakFakt", "Base64", "FaktNr = '" + strFaktNr.Replace("'", "''") + "'");

                PdFtoBase64 oPdfToBase64 = new PdFtoBase64();
                // A fixed file name in the temp folder, so each click overwrites the PDF written
                // by the previous one.
                string strPdfFileName = System.IO.Path.GetTempPath() + "ERechnung.pdf";
                oPdfToBase64.DecodeBase64(strBase64, strPdfFileName);

                try
                {
                    // Only an existing file is opened; an exception from Process.Start is caught
                    // and shown together with the path.
                    if (new System.IO.FileInfo(strPdfFileName).Exists)
                    {
                        Process.Start(strPdfFileName);
                    }

                }
                catch (Exception ex)
                {
                    MessageBox.Show(strPdfFileName + ": " + ex.Message);
                }
                
            }
            else
            {
                MessageBox.Show("Es muss eine Rechnung selektiert werden");
            }
        }


        /// <summary>
        /// Die Rechnungsnr in die Zwischenablage legen
        /// </summary>
        /// <param name="sender">Aufrufer des Ereignisbehandlungsprogramms/param>
        /// <param name="e">Die Ereignisdaten</param>
        private void btnCopyRechnungsNr_Click(object sender, EventArgs e)
        {
            // Uses SelectedRows, filled because of FullRowSelect; with no selected row it returns
            // without a message.
            if (ADGVFakturen.SelectedRows.Count == 0) return;
            Clipboard.SetText(ADGVFakturen.SelectedRows[0].Cells["FaktNr"].Value.ToString());
            addFlashMessage("Rechnungsnummer in Zwischenablage kopiert", 1);
        }


        /// <summary>
        /// Die Rechnungsnr in die Zwischenablage legen via Ctrl+C
        /// </summary>
        /// <param name="sender">Aufrufer des Ereignisbehandlungsprogramms/param>
        /// <param name="e">Die Ereignisdaten</param>
        private void ADGVFakturen_KeyUp(object sender, KeyEventArgs e)
        {
            // Ctrl+C in the grid does the same as btnCopyRechnungsNr.
            if (e.Control && e.KeyCode == Keys.C)
            {
                e.SuppressKeyPress = true;
                if (ADGVFakturen.SelectedRows.Count == 0) return;
                Clipboard.SetText(ADGVFakturen.SelectedRows[0].Cells["FaktNr"].Value.ToString());
                addFlashMessage("Rechnungsnummer in Zwischenablage kopiert", 1);
            }

        }

        /// <summary>
        /// Mode 1 paints the label light green; any other mode keeps its current background. The
        /// text stays visible for 5000 ms, until TimerHideLabel_Tick clears and hides it.
        /// </summary>
        private void addFlashMessage(string text, int mode)
        {
            // Positive Meldung
            if (mode == 1)
            {
                lblFlashMessage.BackColor = System.Drawing.Color.LightGreen;
            }

            lblFlashMessage.Text = text;
            lblFlashMessage.Visible = true;
            timerHideLabel.Interval = 5000;
            timerHideLabel.Tick += new EventHandler(TimerHideLabel_Tick);
            timerHideLabel.Start();
        }
    }
}
