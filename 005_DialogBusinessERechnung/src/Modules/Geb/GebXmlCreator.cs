/*
 * Builds one e-invoice XML file per invoice row, using the output directory taken from the
 * biller's configuration row. Each row becomes a bill header (invoice data, sender from the
 * invoice setup, receiver and delivery parties), line items with a tax summary, and delivery info,
 * and CreateXml writes them out. FillRow sizes the line-item array and FillSummaryType fills it,
 * so both must use the same position filter. All queries run between ConOpen and ConClose in
 * CreateXmlFileInner.
 */
using System;
using System.IO;
using System.Linq;
using Dialog.Business.ERechnung.Generated;
using Dialog.Business.ERechnung.Model;
using Dialog.Business.ERechnung.Transport;
using System.Data;

namespace Dialog.Business.ERechnung.Modules.Geb
{
    public class GebXmlCreator
    {
        public static string CreateXmlFileInner(string strTbFibSerieId, string strPdfPath, string strBillerId, double dblFaktFaktId)
        {
            SQLManager.Inst.ConOpen();
            DataRow rowKonfig = GetKonfigByBillerId(strBillerId);
            string strXmlSavePath = SQLManager.Inst.GetFieldValue(rowKonfig, "XML_Pfad_NG");
            // The directory is checked once before any invoice is processed, so a missing path
            // stops the run before any file is written.
            if (!Directory.Exists(strXmlSavePath)) throw new Exception(string.Format("Directory [{0}] ist nicht vorhanden", strXmlSavePath));
            foreach (DataRow rowFakFakt in GebHelper.GetFakturaDataSet(strTbFibSerieId, dblFaktFaktId).Tables["TbFakFakt"].Rows)
            {
                // The biller ID must parse as a 64-bit integer; a non-numeric value throws here,
                // after the configuration query has already used it.
                FillRow(rowFakFakt, strPdfPath, dblFaktFaktId, Int64.Parse(strBillerId), strXmlSavePath);
            }
            SQLManager.Inst.ConClose();
            return "Erfolgreich";
        }

        private static DataRow GetKonfigByBillerId(string billerId)
        {
            // Takes the first matching configuration row; if the biller has no row, Rows[0] throws
            // an IndexOutOfRangeException.
            return SQLManager.Inst.CreateSqlDataset(string.Format("SELECT * FROM TbEreEBillKonfiguration WHERE BillerID = {0}", billerId), "TbEreEBillKonfiguration").Tables["TbEreEBillKonfiguration"].Rows[0];
        }

        private static void FillRow(DataRow rowFakFakt, string strPdfPath, double dblFaktFaktId, Int64 billerId, string strXmlSavePath)
        {
            XmlBillHeader xmlBillHeader = new XmlBillHeader();
            CreateXml cxml = new CreateXml();
            string faktAdr_ID = SQLManager.Inst.GetFieldValue(rowFakFakt, "TbAdrPerson_ID_Adr");
            string faktLief_ID = SQLManager.Inst.GetFieldValue(rowFakFakt, "TbAdrPerson_ID_Versand");
            Int64 invoiceeProviderId = Int64.Parse(SQLManager.Inst.GetFieldValue(rowFakFakt, "EBillAcountID"));
            string strInvoiceNumber = SQLManager.Inst.GetFieldValue(rowFakFakt, "FaktNr");
            string strTbFakFakt_Id = SQLManager.Inst.GetFieldValue(rowFakFakt, "TbFakFakt_ID");
            xmlBillHeader = FillXmlBillHeaderRechnung(xmlBillHeader, rowFakFakt);
            string strSql = string.Format("Select * from TbFakFaktSetup where TbFakFaktSetup_ID ={0}", SQLManager.Inst.GetFieldValue(rowFakFakt, "TbFakFaktSetup_ID"));
            foreach (DataRow rowFakFaktSetup in SQLManager.Inst.CreateSqlDataset(strSql, "TbFakFaktSetup").Tables["TbFakFaktSetup"].Rows)
            {
                // Each setup row overwrites the sender fields, so if there are several rows the
                // last one wins.
                xmlBillHeader = FillXmlBillHeaderSenderParty(xmlBillHeader, rowFakFaktSetup);
            }
            xmlBillHeader = cxml.FillXmlBillHeaderReceiverParty(xmlBillHeader, faktAdr_ID, false);
            xmlBillHeader = cxml.FillXmlBillHeaderDeliveryParty(xmlBillHeader, faktLief_ID, false);
            BillTypeHeader xmlBillTypeInfo = cxml.GetXmlBillHeader(xmlBillHeader);
            // The array length is the count of positions that pass the same Zeilenart filter
            // FillSummaryType queries. FillSummaryType fills the array in place and must run
            // before CreateXmlFile, so the two filters have to stay identical.
            LineItemType[] xmlBillLineItem = new LineItemType[SQLManager.Inst.GetCount("TbFakFaktPos", "*", string.Format("TbFakFakt_ID ={0} AND Zeilenart in ('1', '4', '6', '8', '11', '9')", strTbFakFakt_Id))];
            AppendixType xmlBillAppendiz = cxml.GetXmlAppendixType(strPdfPath);
            SummaryType xmlSummary = FillSummaryType(dblFaktFaktId, cxml, xmlBillLineItem);
            DeliveryType xmlDeliveryInfo = cxml.GetXmlDeliveryInfo(billerId, invoiceeProviderId, DateTime.Now, SQLManager.Inst.GetFieldValue(rowFakFakt, "FaktNr"));
            cxml.CreateXmlFile(xmlDeliveryInfo, xmlBillTypeInfo, xmlBillLineItem, xmlBillAppendiz, billerId, strInvoiceNumber, xmlSummary, strXmlSavePath);
        }

        private static XmlBillHeader FillXmlBillHeaderRechnung(XmlBillHeader xmlBillHeader, DataRow row)
        {
            string strZvrReferenceNumber = SQLManager.Inst.GetFieldValue(row, "VESRRefNr");
            // Keeps the text after the first '>', at most 27 characters of it; with no '>',
            // IndexOf yields -1 and the start is 0. Example: "AB>1234" gives start 3 and length
            // min(27, 4) = 4, so "1234".
            int referenceStart = strZvrReferenceNumber.IndexOf(">", StringComparison.Ordinal) + 1;
            strZvrReferenceNumber = strZvrReferenceNumber.Substring(referenceStart, Math.Min(27, strZvrReferenceNumber.Length - referenceStart));
            xmlBillHeader.Rechnungsdatum = Convert.ToDateTime(SQLManager.Inst.GetFieldValue(row, "FaktDatum"));
            xmlBillHeader.Faelligkeitsdatum = Convert.ToDateTime(SQLManager.Inst.GetFieldValue(row, "FaelligkeitsDatum"));
            xmlBillHeader.Rechnungsnummer = SQLManager.Inst.GetFieldValue(row, "FaktNr");
            // If the invoice's payment office has a QR IBAN, the invoice is sent with that IBAN;
            // otherwise TeilnehmerNr is used as the account. The reference is set the same way in
            // both cases.
            if (string.IsNullOrEmpty(SQLManager.Inst.GetFieldValue(row, "IBANKontoQR")))
            {
                xmlBillHeader.KontoNr = SQLManager.Inst.GetFieldValue(row, "TeilnehmerNr");
                xmlBillHeader.Esrnr = strZvrReferenceNumber;
            }
            else
            {
                xmlBillHeader.QrIban = SQLManager.Inst.GetFieldValue(row, "IBANKontoQR");
                xmlBillHeader.Esrnr = strZvrReferenceNumber;
            }

            return xmlBillHeader;
        }


        private static XmlBillHeader FillXmlBillHeaderSenderParty(XmlBillHeader xmlBillHeader, DataRow row)
        {
            xmlBillHeader.Adress1SenderParty = SQLManager.Inst.GetFieldValue(row, "Adresse1");
            // The sender country is fixed to CH and the personal and secondary address fields are
            // cleared, so only company name, first address line, email and postcode/town come from
            // the setup row.
            xmlBillHeader.LandSenderParty = "CH";
            xmlBillHeader.EmailSenderParty = SQLManager.Inst.GetFieldValue(row, "EMail");
            xmlBillHeader.CompanyNameSenderParty = SQLManager.Inst.GetFieldValue(row, "BezStelle");
            xmlBillHeader.TitleSenderParty = null;
            xmlBillHeader.FamilyNameSenderParty = null;
            xmlBillHeader.GivenNameSenderParty = null;
            xmlBillHeader.Contact1SenderParty = null;
            xmlBillHeader.Contact2SenderParty = null;
            xmlBillHeader.Adress2SenderParty = null;
            xmlBillHeader.PoBoxSenderParty = null;
            string strPlzOrt = SQLManager.Inst.GetFieldValue(row, "PLZOrt");
            if (!string.IsNullOrEmpty(strPlzOrt))
            {
                // The first space-separated token becomes the postcode and the rest the town:
                // "3000 Bern 1" gives "3000" and "Bern 1". A value without a space leaves both
                // fields unset.
                string[] splitSender = strPlzOrt.Split(' ');
                if (splitSender.Length > 1)
                {
                    xmlBillHeader.PlzSenderParty = splitSender.First();
                    xmlBillHeader.OrtSenderParty = string.Join(" ", splitSender.Skip(1));
                }
            }
            return xmlBillHeader;
        }



        private static SummaryType FillSummaryType(double dblFaktFaktId, CreateXml cxml, LineItemType[] lineItemType)
        {
            decimal decTotalWithOutTax;
            decimal decTotalTaxAmount;
            decimal decTotalInclusiveTax;
            decimal decPricePerUnitExclusiveTax;
            decTotalInclusiveTax = 0;
            decTotalWithOutTax = 0;
            decTotalTaxAmount = 0;

            string strSql = string.Format("Select * from TbFakFaktPos where TbFakFakt_ID ={0} AND Zeilenart in ('1', '4', '6', '8', '11', '9')", dblFaktFaktId);
            DataSet ds = SQLManager.Inst.CreateSqlDataset(strSql, "FakFaktPos");
            TaxDetailType newTaxDetail;
            System.Collections.Generic.List<TaxDetailType> taxDetails = new System.Collections.Generic.List<TaxDetailType>();
            int p = 0;
            foreach (DataRow rowFakFaktPos in ds.Tables["FakFaktPos"].Rows)
            {
                decimal decTaxAmount;
                decTaxAmount = 0;
                decimal decRatio;
                decRatio = 0;
                int mwstBerechnungsArt = Convert.ToInt16(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "MwstBerechnungsart"));
                decimal decTotalValue;
                // Rows of Zeilenart 9 have their amount negated, here and for the net line total
                // further down, so they reduce every total.
                if (SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Zeilenart") == "9")
                    decTotalValue = Math.Round(Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Betrag")), 2) * -1;
                else
                    decTotalValue = Math.Round(Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Betrag")), 2);
                if (rowFakFaktPos["MWST_Betrag"] != DBNull.Value)
                {
                    // The tax amount is compared as text. A row with a null tax or a tax shown as
                    // "0.0000" keeps tax amount and rate at 0, and so it falls into the rate-0
                    // group.
                    if (rowFakFaktPos["MWST_Betrag"].ToString() != "0.0000")
                    {
                        // Calculation type 1 treats Betrag as net, so the tax is added to get the
                        // gross line total; other types keep Betrag as the gross value.
                        if (mwstBerechnungsArt == 1)
                            decTotalValue += Math.Round(Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "MWST_Betrag")), 2);
                        decTaxAmount = Math.Round(Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "MWST_Betrag")), 2);
                        decRatio = Math.Round(Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "MWST_Ansatz")), 2);
                    }
                }
                decimal decLineTotalValue;
                // The net line total is Betrag for types above 0 and Betrag minus the tax for the
                // rest; the switch below resets it to 0 for every type other than 0 and 1.
                if (mwstBerechnungsArt > 0)
                    decLineTotalValue = Math.Round(Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Betrag")), 2);
                else
                    decLineTotalValue = Math.Round(Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Betrag")), 2) - Math.Round(Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "MWST_Betrag")), 2);
                if (SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Zeilenart") == "9")
                    decLineTotalValue *= -1;

                string sqlRechenartcheck = String.Format("SELECT Count(*) AS Count FROM TbFakFaktPos a INNER JOIN TbFakGrundtarif b ON a.TarifNr = b.TARIFNR INNER JOIN TbFakRechenart c ON b.TbFakRechenart_ID = c.TbFakRechenart_ID WHERE c.BEZ in ('Betrag', 'Wert')AND a.TbFakFaktPos_ID = {0}",
                    SQLManager.Inst.GetFieldValue(rowFakFaktPos, "TbFakFaktPos_ID"));
                DataSet checkRechenart = SQLManager.Inst.CreateSqlDataset(sqlRechenartcheck, "Count");
                decimal decQuantity;
                decimal decPricePerUnit;
                // A position whose tariff uses the Rechenart 'Betrag' or 'Wert', or a row of
                // Zeilenart 4, is billed as one unit priced at the full, unrounded Betrag; other
                // positions use Menge (0 when null) and Ansatz (0 when empty).
                if (Convert.ToInt16(SQLManager.Inst.GetFieldValue(checkRechenart.Tables["Count"].Rows[0], "Count")) > 0 || SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Zeilenart") == "4")
                {
                    decQuantity = 1;
                    decPricePerUnit = Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Betrag"));
                }
                else
                {
                    decQuantity = rowFakFaktPos["Menge"] != DBNull.Value ? Math.Round(Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Menge")), 2) : 0;
                    decPricePerUnit = SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Ansatz") == "" ? 0 : Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Ansatz"));
                }
                // Derives the unit price without tax and recomputes the gross unit price from it.
                // Type 0 treats the price as gross: 107.70 at rate 7.7 gives 107.70 / 1.077 =
                // 100.00 net and 107.70 gross again. Type 1 treats it as net: 100 at 7.7 gives
                // 107.70 gross. Type 2 uses the tax amount as the unit price and zeroes the net
                // values, and any other type zeroes them too.
                switch (mwstBerechnungsArt)
                {
                    case 0:
                        decPricePerUnitExclusiveTax = decPricePerUnit / (Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "MWST_Ansatz")) / 100 + 1);
                        decPricePerUnit = decPricePerUnitExclusiveTax + decPricePerUnitExclusiveTax / 100 * Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "MWST_Ansatz"));
                        break;
                    case 1:
                        decPricePerUnitExclusiveTax = decPricePerUnit;
                        decPricePerUnit = decPricePerUnitExclusiveTax + decPricePerUnitExclusiveTax / 100 * Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "MWST_Ansatz"));
                        break;
                    case 2:
                        decPricePerUnit = Convert.ToDecimal(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "MWST_Betrag"));
                        decPricePerUnitExclusiveTax = 0;
                        decLineTotalValue = 0;
                        break;
                    default:
                        decPricePerUnitExclusiveTax = 0;
                        decLineTotalValue = 0;
                        break;
                }
                //Roundings
                decPricePerUnitExclusiveTax = (Math.Round(decPricePerUnitExclusiveTax * 20, MidpointRounding.AwayFromZero)) * (decimal)0.05;
                decPricePerUnit = (Math.Round(decPricePerUnit * 20, MidpointRounding.AwayFromZero)) * (decimal)0.05;
                // Items are stored in query order at index p, so the array needs at least as many
                // slots as this query returns rows.
                lineItemType[p] = cxml.GetXmlBillLineItems(SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Zeile"), null, null, SQLManager.Inst.GetFieldValue(rowFakFaktPos, "Positionstext"), decQuantity, decLineTotalValue, decTotalValue, decTaxAmount, decRatio, decPricePerUnit, decPricePerUnitExclusiveTax);
                decTotalWithOutTax += decLineTotalValue;
                decTotalInclusiveTax += decTotalValue;
                decTotalTaxAmount += decTaxAmount;
                int i = 0;
                int flag = 0;
                // Finds the tax group with the same rate by linear search; i stops at that group's
                // index, and flag marks a match.
                if (taxDetails.Count > 0)
                {
                    foreach (TaxDetailType taxDetail in taxDetails)
                    {
                        if (taxDetail.Rate == decRatio)
                        {
                            flag = 1;
                            break;
                        }
                        i++;
                    }
                }
                // A matching rate adds this position to that group's tax, net and gross sums;
                // otherwise a new group is created. taxDetails therefore holds one entry per
                // distinct rate, in order of first appearance.
                if (flag == 1)
                {
                    taxDetails[i].Amount = taxDetails[i].Amount + decTaxAmount;
                    taxDetails[i].BaseAmountExclusiveTax = taxDetails[i].BaseAmountExclusiveTax + decLineTotalValue;
                    taxDetails[i].BaseAmountInclusiveTax = taxDetails[i].BaseAmountInclusiveTax + decTotalValue;
                }
                else
                {
                    newTaxDetail = new TaxDetailType
                    {
                        Rate = decRatio,
                        Amount = decTaxAmount,
                        BaseAmountInclusiveTax = decTotalValue,
                        BaseAmountExclusiveTax = decLineTotalValue
                    };
                    taxDetails.Add(newTaxDetail);
                }
                p++;
            }
            // The overall gross, net and tax totals are plain sums of the per-position values, so
            // they equal the sums across all tax groups.
            return cxml.GetXmlSummaryType(decTotalInclusiveTax, decTotalWithOutTax, decTotalTaxAmount, taxDetails);
        }
    }


}
