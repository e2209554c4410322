/*
 * Shows the protocol entries of one invoice, oldest first, in a read-only grid titled with its
 * invoice number. The double constructor runs both lookups by TbFakFakt_ID, fills a second
 * instance created with the parameterless constructor and shows that instance modally, so the call
 * returns only after the dialog closes.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Dialog.Business.ERechnung.Model;

namespace ObriTra
{
    [ComVisible(false)]
    public partial class frmERechnungProtokoll : Form
    {

        public frmERechnungProtokoll()
        {
            InitializeComponent();
        }


        public frmERechnungProtokoll(double vdFaktID)
        {
            // Title and data go onto frm, not onto this instance; frm is what ShowDialog displays.
            frmERechnungProtokoll frm = new frmERechnungProtokoll();
            InitializeComponent();

            // SQL zum holen der Rechnungsnummer
            string strSqlFaktNr = "SELECT FaktNr FROM TbFakFakt WHERE TbFakFakt_ID = " + vdFaktID;
            DataSet dsFaktNr = SQLManager.Inst.CreateSqlDataset(strSqlFaktNr, "FaktNr");

            // Rows[0] requires that the ID exists; an empty result throws here.
            frm.Text = "Protokoll zu Rechnung " + SQLManager.Inst.GetFieldValue(dsFaktNr.Tables["FaktNr"].Rows[0], "FaktNr");


            // SQL zum holen der Protokolldaten
            string strSqlProtokoll = "SELECT ErfDatum As Datum, Aktion, Status, Visum FROM TbFakERechnungProtokoll WHERE TbFakFakt_ID = " + vdFaktID + " ORDER BY ErfDatum";
            // ORDER BY ErfDatum lists the entries in chronological order.
            DataSet dsProtokoll = SQLManager.Inst.CreateSqlDataset(strSqlProtokoll, "Protokoll");

            frm.dGvERechnungProtokoll.AutoGenerateColumns = true;
            frm.dGvERechnungProtokoll.ReadOnly = true;
            frm.dGvERechnungProtokoll.DataSource = dsProtokoll.Tables["Protokoll"];
            // These names come from the query, including the alias Datum for ErfDatum.
            frm.dGvERechnungProtokoll.Columns["Datum"].Width = 100;
            frm.dGvERechnungProtokoll.Columns["Aktion"].Width = 200;
            frm.dGvERechnungProtokoll.Columns["Status"].Width = 40;
            frm.dGvERechnungProtokoll.Columns["Visum"].Width = 40;

            frm.ShowDialog();
        }

        private void btn_close_Click(object sender, EventArgs e)
        {
            this.Close();
        }

    }
}
