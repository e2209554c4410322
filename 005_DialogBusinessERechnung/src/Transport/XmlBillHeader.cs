/*
 * Carries the invoice header values: dates, number, sender, receiver and delivery addresses, and
 * payment references. SteXmlCreator fills the sender and payment fields from the Faktura row,
 * passes the header through FillXmlBillHeaderReceiverParty and FillXmlBillHeaderDeliveryParty, and
 * then hands it to GetXmlBillHeader. The class only stores values and has no logic.
 */
namespace Dialog.Business.ERechnung.Transport
{
    using System;
    using ERechnung.Generated;

    public class XmlBillHeader
    {
        public DateTime Rechnungsdatum { get; set; }
        public DateTime Faelligkeitsdatum { get; set; }
        /// <summary>
        /// SteXmlCreator puts the transaction id here, and it also names the XML delivery.
        /// </summary>
        public string Rechnungsnummer { get; set; }

        #region Rechnungssteller

        public string TitleSenderParty { get; set; }
        public string CompanyNameSenderParty { get; set; }
        public string CompanyDivisionSenderParty { get; set; }
        public string Adress1SenderParty { get; set; }
        public string Adress2SenderParty { get; set; }
        public string PoBoxSenderParty { get; set; }
        public string PlzSenderParty { get; set; }
        /// <summary>
        /// SteXmlCreator fills the postal code and town by splitting PlzOrt at its first space;
        /// both stay null if that text has no space.
        /// </summary>
        public string OrtSenderParty { get; set; }
        /// <summary>
        /// SteXmlCreator always sets this to "CH".
        /// </summary>
        public string LandSenderParty { get; set; }
        public string FamilyNameSenderParty { get; set; }
        public string GivenNameSenderParty { get; set; }
        public string EmailSenderParty { get; set; }
        public string Contact1SenderParty { get; set; }
        public string Contact2SenderParty { get; set; }
        #endregion

        #region Rechnungsempfänger

        public string TitleReceiveParty { get; set; }
        public string CompanyNameReceiveParty { get; set; }
        public string CompanyDivisionReceiveParty { get; set; }
        public string Adress1ReceiveParty { get; set; }
        public string Adress2ReceiveParty { get; set; }
        public string PoBoxReceiveParty { get; set; }
        public string PlzReceiveParty { get; set; }
        public string OrtReceiveParty { get; set; }
        public string LandReceiveParty { get; set; }
        public string FamilyNameReceiveParty { get; set; }
        public string GivenNameReceiveParty { get; set; }
        public string EmailReceiveParty { get; set; }
        public string Contact1ReceiveParty { get; set; }
        public string Contact2ReceiveParty { get; set; }
        #endregion

        #region Lieferadresse

        public string TitleDeliveryPlace { get; set; }
        public string CompanyNameDeliveryPlace { get; set; }
        public string CompanyDivisionDeliveryPlace { get; set; }
        public string Adress1DeliveryPlace { get; set; }
        public string Adress2DeliveryPlace { get; set; }
        public string PoBoxDeliveryPlace { get; set; }
        public string PlzDeliveryPlace { get; set; }
        public string OrtDeliveryPlace { get; set; }
        public string LandDeliveryPlace { get; set; }
        public string FamilyNameDeliveryPlace { get; set; }
        public string GivenNameDeliveryPlace { get; set; }
        #endregion

        /// <summary>
        /// Receives ESRCustomerNumber, already formatted by the Faktura query.
        /// </summary>
        public string KontoNr { get; set; }
        /// <summary>
        /// GetRaten copies this reference into every instalment.
        /// </summary>
        public string Esrnr { get; set; }
        /// <summary>
        /// When set, GetRaten labels instalment references as CreditorReference instead of
        /// ESRReferenceNr.
        /// </summary>
        public string QrIban { get; set; }
    }
}
