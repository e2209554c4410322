/*
 * Builds the e-bill XML file for one tax object. Faktura data from SteHelper.GetFakturaDataSet
 * fills or completes an ISteuerRechnung, and CreateXmlFile turns it into a header, payment
 * details, a single line item and the PDF attachment, which CreateXml writes to the temp folder.
 * CreateXmlFileInner builds the invoice entirely from the database row. CreateXmlFileInternal
 * keeps the caller's amount, dates, reference and instalments and adds only recipient, transaction
 * and sender data. Both open the shared SQLManager connection, use only the first row, and close
 * the connection after the file is written.
 */
using Dialog.Business.ERechnung.Generated;
namespace Dialog.Business.ERechnung.Modules.Ste
{
    using Model;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data;
    using System.IO;
    using System.Linq;
    using Transport;

    /// <summary>
    /// Has only static members and keeps no state between calls.
    /// </summary>
    public class SteXmlCreator
    {
        /// <summary>
        /// Throws when the tax object has no tax posting. Otherwise it returns the path of the
        /// generated XML file.
        /// </summary>
        public static string CreateXmlFileInner(int steuerObjektId, int fileId, string connectionStringFileDb)
        {
            string filename=string.Empty;
            SQLManager.Inst.ConOpen();
            var ds = SteHelper.GetFakturaDataSet(steuerObjektId);
            if (ds.Tables["FAKTURA"].Rows.Count == 0)
            {
                throw new InvalidEnumArgumentException($"Für das Steuerobjekt {steuerObjektId} kann keine Rechung gefunden werden, oder das Steuerobjekt {steuerObjektId} rxistiert nicht.");
            }
            foreach (DataRow dr in ds.Tables["FAKTURA"].Rows)
            {
                // Betrag comes from TotalAmountExclusiveTax, which is the same SALDO as the other
                // amount columns, and is parsed with the current culture. Raten is null, so the
                // bill gets no instalments. BetragtUeberschreibbar false leaves the fixed-amount
                // setting as GetXmlBillHeader produced it.
                var steuerRechnung = new SteuerRechnung()
                {
                    Betrag = double.Parse(SQLManager.Inst.GetFieldValue(dr, "TotalAmountExclusiveTax")),
                    BetragtUeberschreibbar = false,
                    Betreff = SQLManager.Inst.GetFieldValue(dr, "ProductDescription"),
                    Bis = Convert.ToDateTime(SQLManager.Inst.GetFieldValue(dr, "EndDateAchievement")),
                    ConnectionStringToFileDB = connectionStringFileDb,
                    Datum = Convert.ToDateTime(SQLManager.Inst.GetFieldValue(dr, "DocumentDate")),
                    DmsFileId = fileId,
                    Raten = null,
                    RefNr = SQLManager.Inst.GetFieldValue(dr, "ESRReferenceNumber"),
                    SteuerObjektId = steuerObjektId,
                    Valuta = Convert.ToDateTime(SQLManager.Inst.GetFieldValue(dr, "PaymentDueDate")),
                    Von = Convert.ToDateTime(SQLManager.Inst.GetFieldValue(dr, "StartDateAchievement")),
                    TransactionId = SQLManager.Inst.GetFieldValue(dr, "TransactionID"),
                    EsrCustomerNumber = SQLManager.Inst.GetFieldValue(dr, "ESRCustomerNumber"),
                    TbAdrPersonId = SQLManager.Inst.GetFieldValue(dr, "ReceiverParty"),
                    EBillAccountId = Convert.ToInt64(SQLManager.Inst.GetFieldValue(dr, "EBillAccountId")),
                    QrIban = SQLManager.Inst.GetFieldValue(dr, "IBANKontoQR"),
                };
                FillSenderInformation(dr, steuerRechnung);
                filename = CreateXmlFile(steuerRechnung);
                // Only the first row is turned into a bill.
                break;
            }

            // The connection is closed only after CreateXmlFile, because loading the attachment
            // still uses the shared connection and reopens it after switching databases.
            SQLManager.Inst.ConClose();
            return filename;
        }

        /// <summary>
        /// Uses the caller's invoice, which needs SteuerObjektId, DmsFileId and
        /// ConnectionStringToFileDB set. Only the fields assigned below are overwritten.
        /// </summary>
        public static string CreateXmlFileInternal(ISteuerRechnung steuerRechnung)
        {
            string filename = string.Empty;
            SQLManager.Inst.ConOpen();
            var ds = SteHelper.GetFakturaDataSet(steuerRechnung.SteuerObjektId);
            if (ds.Tables["FAKTURA"].Rows.Count == 0)
            {
                throw new InvalidEnumArgumentException($"Für das Steuerobjekt {steuerRechnung.SteuerObjektId} kann keine Rechung gefunden werden, oder das Steuerobjekt {steuerRechnung.SteuerObjektId} rxistiert nicht.");
            }
            foreach (DataRow dr in ds.Tables["FAKTURA"].Rows)
            {
                steuerRechnung.TransactionId = SQLManager.Inst.GetFieldValue(dr, "TransactionID");
                steuerRechnung.TbAdrPersonId = SQLManager.Inst.GetFieldValue(dr, "ReceiverParty");
                // Convert.ToInt64 throws if the stored account id is not a whole number.
                steuerRechnung.EBillAccountId = Convert.ToInt64(SQLManager.Inst.GetFieldValue(dr, "EBillAccountId"));
                steuerRechnung.QrIban = SQLManager.Inst.GetFieldValue(dr, "IBANKontoQR");
                FillSenderInformation(dr, steuerRechnung);
                filename = CreateXmlFile(steuerRechnung);
                break;
            }

            SQLManager.Inst.ConClose();
            return filename;
        }

        /// <summary>
        /// Copies the billing-setup sender fields and the ESR customer number from the Faktura row
        /// onto the invoice.
        /// </summary>
        private static void FillSenderInformation(DataRow dataRow, ISteuerRechnung steuerRechnung)
        {
            steuerRechnung.EsrCustomerNumber = SQLManager.Inst.GetFieldValue(dataRow, "ESRCustomerNumber");
            steuerRechnung.Adresse = SQLManager.Inst.GetFieldValue(dataRow, "Adresse1");
            steuerRechnung.EMail = SQLManager.Inst.GetFieldValue(dataRow, "EMail");
            steuerRechnung.BezStelle = SQLManager.Inst.GetFieldValue(dataRow, "BezStelle");
            steuerRechnung.PlzOrt = SQLManager.Inst.GetFieldValue(dataRow, "PLZOrt");

        }

        /// <summary>
        /// Assembles the header, payment data, line item and PDF attachment, then writes the XML to
        /// the temp folder and returns the path CreateXml reports.
        /// </summary>
        private static string CreateXmlFile(ISteuerRechnung steuerRechnung)
        {
            string plz = null;
            string ort = null;
            // Splits at spaces: "1234 Ober Dorf" gives plz "1234" and ort "Ober Dorf". A single
            // word leaves both null.
            if (!string.IsNullOrEmpty(steuerRechnung.PlzOrt))
            {
                var plzOrt = steuerRechnung.PlzOrt.Split(' ');
                if (plzOrt.Length > 1)
                {
                    plz = plzOrt.First();
                    ort = string.Join(" ", plzOrt.Skip(1));
                }
            }

            var xmlBillHeader = new XmlBillHeader()
            {
                Rechnungsdatum = steuerRechnung.Datum,
                Faelligkeitsdatum = steuerRechnung.Valuta,
                Rechnungsnummer = steuerRechnung.TransactionId,
                KontoNr = steuerRechnung.EsrCustomerNumber,
                Esrnr = steuerRechnung.RefNr,
                Adress1SenderParty = steuerRechnung.Adresse,
                LandSenderParty = "CH",
                EmailSenderParty = steuerRechnung.EMail,
                CompanyNameSenderParty = steuerRechnung.BezStelle,
                PlzSenderParty = plz,
                OrtSenderParty = ort,
                QrIban = steuerRechnung.QrIban,
            };

            var createXml = new CreateXml();
            // Receiver and delivery party are both taken from the same person id.
            xmlBillHeader = createXml.FillXmlBillHeaderReceiverParty(xmlBillHeader, steuerRechnung.TbAdrPersonId, true);
            xmlBillHeader = createXml.FillXmlBillHeaderDeliveryParty(xmlBillHeader, steuerRechnung.TbAdrPersonId, true);

            // The PDF is rewritten before embedding, see SteHelper.GetConvertedFileBase64.
            var stringFile = SteHelper.GetConvertedFileBase64(steuerRechnung.DmsFileId, steuerRechnung.ConnectionStringToFileDB);
            if (string.IsNullOrWhiteSpace(stringFile))
            {
                throw new InvalidEnumArgumentException($"Der Rechnungsbeleg mit der Id {steuerRechnung.DmsFileId} ist nicht vorhanden oder leer.");
            }
            
            var appendix = createXml.GetXmlAppendixTypeByBase64String(stringFile);
            var billHeader = createXml.GetXmlBillHeader(xmlBillHeader);

            billHeader.AchievementDate = new AchievementDateType()
            {
                StartDateAchievement = steuerRechnung.Von,
                EndDateAchievement = steuerRechnung.Bis
            };

            var amount = (decimal) steuerRechnung.Betrag;
            // A zero or negative amount is sent as a credit: ESR and IBAN data are removed and no
            // instalments are set.
            if (amount <= 0)
            {
                billHeader.PaymentInformation.PaymentType = BillHeaderTypePaymentInformationPaymentType.CREDIT;
                billHeader.PaymentInformation.ESR = null;
                billHeader.PaymentInformation.IBAN = null;
            }
            else
            {
                // fixAmount is changed only when the amount may be overwritten; otherwise the
                // header keeps the value GetXmlBillHeader gave it.
                if (steuerRechnung.BetragtUeberschreibbar)
                {
                    billHeader.PaymentInformation.fixAmount = BillHeaderTypePaymentInformationFixAmount.No;
                }

                billHeader.PaymentInformation.Instalments = GetRaten(steuerRechnung.Raten, xmlBillHeader);
            }

            // The whole amount is one line item, with the same value inclusive and exclusive of
            // tax and zero for the remaining numeric arguments.
            var xmlLineItems = new[]
            {
                createXml.GetXmlBillLineItems("1", null, null, steuerRechnung.Betreff, 1, amount, amount, 0, 0, 0, 0),
            };
            var summaryType = createXml.GetXmlSummaryType(amount, amount, 0);

            // The biller id is read only after the PDF work, so a missing KAT_ERechnung_Biller_ID
            // fails at this point.
            long billerId = SteHelper.GetBillerId();
            var filename = createXml.CreateXmlFile(
                createXml.GetXmlDeliveryInfo(billerId, steuerRechnung.EBillAccountId, DateTime.Now, steuerRechnung.TransactionId),
                billHeader,
                xmlLineItems,
                appendix,
                billerId,
                steuerRechnung.TransactionId,
                summaryType,
                Path.GetTempPath());
            return filename;
        }

        /// <summary>
        /// Turns the positive rates into one instalment group, or returns null when there are none.
        /// Rates of 100, 0 and 50 give two instalments.
        /// </summary>
        private static BillHeaderTypePaymentInformationInstalments[] GetRaten(IRate[] raten, XmlBillHeader xmlBillHeader)
        {
            if (raten == null)
            {
                return null;
            }

            var filterRaten = raten.Where(x => x.Betrag > 0);
            if (!filterRaten.Any())
            {
                return null;
            }

            // Every instalment carries the same reference number from the header.
            string esrNr = xmlBillHeader.Esrnr;
            var instalments = new List<InstalmentType>();
            foreach (var rate in filterRaten)
            {
                InstalmentType instalment = new InstalmentType()
                {
                    Description = rate.Bezeichnung,
                    Amount = (decimal)rate.Betrag,
                    PaymentDueDate = rate.Valuta,
                    Item = esrNr
                };
                // With a QR IBAN the reference is sent as CreditorReference; without one it is
                // sent as ESRReferenceNr.
                if (string.IsNullOrEmpty(xmlBillHeader.QrIban))
                {
                    instalment.ItemElementName = ItemChoiceType.ESRReferenceNr;
                }
                else
                {
                    instalment.ItemElementName = ItemChoiceType.CreditorReference;
                }

                instalments.Add(instalment);
            }

            // All instalments go into a single group, so the returned array always has one
            // element.
            var instalmentsGroup = new BillHeaderTypePaymentInformationInstalments()
            {
                Instalment = instalments.ToArray(),
            };

            var listOfRaten = new List<BillHeaderTypePaymentInformationInstalments>()
            {
                instalmentsGroup
            };

            return listOfRaten.ToArray();
        }
    }
}
