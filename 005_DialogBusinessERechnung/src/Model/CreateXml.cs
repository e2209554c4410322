/*
 * Builds the parts of an e-bill XML envelope from plain values and writes the envelope to disk.
 * Callers fill an XmlBillHeader, optionally through the two Fill methods that read stored
 * addresses through SQLManager. They then turn the header into a BillTypeHeader and build the line
 * items, the summary, a PDF appendix and the delivery info. Finally they pass all of these to
 * CreateXmlFile. CreateXmlFile wraps them in an Envelope with a software header, downgrades the
 * text to ASCII, serializes it with XmlSerializer and returns the written path. The class keeps no
 * fields; its only shared inputs are global values read through MainHelper.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Globalization;
using System.Xml.Serialization;
using Dialog.Business.ERechnung.Generated;
using Dialog.Business.ERechnung.Helpers;
using Dialog.Business.ERechnung.Transport;

namespace Dialog.Business.ERechnung.Model
{
	public class CreateXml
	{
		/// <summary>
		/// Unpacks the header object field by field into the private overload. The argument order
		/// must match that parameter list exactly, because nearly all parameters are strings and a
		/// swapped pair would still compile.
		/// </summary>
		public BillTypeHeader GetXmlBillHeader(XmlBillHeader xmlBillHeader)
		{
			return GetXmlBillHeader(xmlBillHeader.Rechnungsdatum,
				xmlBillHeader.Faelligkeitsdatum,
				xmlBillHeader.Rechnungsnummer,
				xmlBillHeader.TitleSenderParty,
				xmlBillHeader.CompanyNameSenderParty,
				xmlBillHeader.CompanyDivisionSenderParty,
				xmlBillHeader.Adress1SenderParty,
				xmlBillHeader.Adress2SenderParty,
				xmlBillHeader.PoBoxSenderParty,
				xmlBillHeader.PlzSenderParty,
				xmlBillHeader.OrtSenderParty,
				xmlBillHeader.LandSenderParty,
				xmlBillHeader.FamilyNameSenderParty,
				xmlBillHeader.GivenNameSenderParty,
				xmlBillHeader.EmailSenderParty,
				xmlBillHeader.Contact1SenderParty,
				xmlBillHeader.Contact2SenderParty,
				xmlBillHeader.TitleReceiveParty,
				xmlBillHeader.CompanyNameReceiveParty,
				xmlBillHeader.CompanyDivisionReceiveParty,
				xmlBillHeader.Adress1ReceiveParty,
				xmlBillHeader.Adress2ReceiveParty,
				xmlBillHeader.PoBoxReceiveParty,
				xmlBillHeader.PlzReceiveParty,
				xmlBillHeader.OrtReceiveParty,
				xmlBillHeader.LandReceiveParty,
				xmlBillHeader.FamilyNameReceiveParty,
				xmlBillHeader.GivenNameReceiveParty,
				xmlBillHeader.EmailReceiveParty,
				xmlBillHeader.Contact1ReceiveParty,
				xmlBillHeader.Contact2ReceiveParty,
				xmlBillHeader.TitleDeliveryPlace,
				xmlBillHeader.CompanyNameDeliveryPlace,
				xmlBillHeader.CompanyDivisionDeliveryPlace,
				xmlBillHeader.Adress1DeliveryPlace,
				xmlBillHeader.Adress2DeliveryPlace,
				xmlBillHeader.PoBoxDeliveryPlace,
				xmlBillHeader.PlzDeliveryPlace,
				xmlBillHeader.OrtDeliveryPlace,
				xmlBillHeader.LandDeliveryPlace,
				xmlBillHeader.FamilyNameDeliveryPlace,
				xmlBillHeader.GivenNameDeliveryPlace,
				xmlBillHeader.KontoNr,
				xmlBillHeader.Esrnr,
				xmlBillHeader.QrIban
			);
		}

		/// <summary>
		/// Builds three address blocks (sender, receiver, delivery place), the service period and
		/// the payment block, then joins them into one header. Strings are assigned as given, with
		/// no trimming or validation.
		/// </summary>
		private BillTypeHeader GetXmlBillHeader(DateTime dtRechnungsdatum,
				DateTime dtFaelligkeitsdatum,
				string strRechnungsnummer,
				string strTitleSenderParty,
				string strCompanyNameSenderParty,
				string strCompanyDivisionSenderParty,
				string strAdress1SenderParty,
				string strAdress2SenderParty,
				string strPoBoxSenderParty,
				string strPlzSenderParty,
				string strOrtSenderParty,
				string strLandSenderParty,
				string strFamilyNameSenderParty,
				string strGivenNameSenderParty,
				string strEmailSenderParty,
				string strContact1SenderParty,
				string strContact2SenderParty,
				string strTitleReceiveParty,
				string strCompanyNameReceiveParty,
				string strCompanyDivisionReceiveParty,
				string strAdress1ReceiveParty,
				string strAdress2ReceiveParty,
				string strPoBoxReceiveParty,
				string strPlzReceiveParty,
				string strOrtReceiveParty,
				string strLandReceiveParty,
				string strFamilyNameReceiveParty,
				string strGivenNameReceiveParty,
				string strEmailReceiveParty,
				string strContact1ReceiveParty,
				string strContact2ReceiveParty,
				string strTitleDeliveryPlace,
				string strCompanyNameDeliveryPlace,
				string strCompanyDivisionDeliveryPlace,
				string strAdress1DeliveryPlace,
				string strAdress2DeliveryPlace,
				string strPoBoxDeliveryPlace,
				string strPlzDeliveryPlace,
				string strOrtDeliveryPlace,
				string strLandDeliveryPlace,
				string strFamilyNameDeliveryPlace,
				string strGivenNameDeliveryPlace,
				string strKontoNr,
				string strEsrnr,
				string strQrIban
			)
		{
			var addressTypeSenderParty = new AddressType
			{
				Title = strTitleSenderParty,
				CompanyName = strCompanyNameSenderParty,
				Address1 = strAdress1SenderParty,
				FamilyName = strFamilyNameSenderParty,
				GivenName = strGivenNameSenderParty,
				CompanyDivision = strCompanyDivisionSenderParty,
				Address2 = strAdress2SenderParty,
				POBox = strPoBoxSenderParty,
				ZIP = strPlzSenderParty,
				City = strOrtSenderParty,
				Country = strLandSenderParty,
				Email = strEmailSenderParty,
				Contact1 = strContact1SenderParty,
				Contact2 = strContact2SenderParty,
			};

			// Sender and receiver are wrapped twice (AddressType inside PartyType inside a
			// BillHeaderType wrapper), while the delivery place below is used as a bare PartyType.
			var partyTypeSenderParty = new PartyType { Address = addressTypeSenderParty } ;

			var billHeaderTypeSenderParty = new BillHeaderTypeSenderParty
			{
				PartyType = partyTypeSenderParty
			};


			var addressTypeReceiveParty = new AddressType
			{
				Title = strTitleReceiveParty,
				CompanyName = strCompanyNameReceiveParty,
				Address1 = strAdress1ReceiveParty,
				FamilyName = strFamilyNameReceiveParty,
				GivenName = strGivenNameReceiveParty,
				CompanyDivision = strCompanyDivisionReceiveParty,
				Address2 = strAdress2ReceiveParty,
				POBox = strPoBoxReceiveParty,
				ZIP = strPlzReceiveParty,
				City = strOrtReceiveParty,
				Country = strLandReceiveParty,
				Email = strEmailReceiveParty,
				Contact1 = strContact1ReceiveParty,
				Contact2 = strContact2ReceiveParty,
			};

			var partyTypeReceiveParty = new PartyType { Address = addressTypeReceiveParty } ;

			var billHeaderTypeReceiverParty = new BillHeaderTypeReceiverParty
			{
				PartyType = partyTypeReceiveParty
			};

			// Unlike the other two parties, the delivery place gets no Email or Contact fields.
			var addressTypeDeliveryPlace = new AddressType
			{
				Title = strTitleDeliveryPlace,
				CompanyName = strCompanyNameDeliveryPlace,
				Address1 = strAdress1DeliveryPlace,
				FamilyName = strFamilyNameDeliveryPlace,
				GivenName = strGivenNameDeliveryPlace,
				CompanyDivision = strCompanyDivisionDeliveryPlace,
				Address2 = strAdress2DeliveryPlace,
				POBox = strPoBoxDeliveryPlace,
				ZIP = strPlzDeliveryPlace,
				City = strOrtDeliveryPlace,
				Country = strLandDeliveryPlace
			};

			var partyTypeDeliveryPlace = new PartyType { Address = addressTypeDeliveryPlace };

			// The service period runs from the invoice date to the due date; the same two dates
			// feed DocumentDate and PaymentDueDate below.
			var achievementDateType = new AchievementDateType
			{
				StartDateAchievement = dtRechnungsdatum,
				EndDateAchievement = dtFaelligkeitsdatum
			};

			var billHeaderTypePaymentInformation = new BillHeaderTypePaymentInformation
			{
				PaymentDueDate = dtFaelligkeitsdatum
			};
			// A null or empty QR-IBAN selects ESR payment, with the account number as ESR customer
			// number; any other value selects IBAN payment. The Esrnr value is used in both
			// branches, once as ESR reference and once as creditor reference.
			if (string.IsNullOrEmpty(strQrIban))
			{
				billHeaderTypePaymentInformation.PaymentType = BillHeaderTypePaymentInformationPaymentType.ESR;

				var billHeaderTypePaymentInformationEsr = new BillHeaderTypePaymentInformationESR
				{
					ESRCustomerNumber = strKontoNr,
					ESRReferenceNumber = strEsrnr
				};
				billHeaderTypePaymentInformation.ESR = billHeaderTypePaymentInformationEsr;
			}
			else
			{
				billHeaderTypePaymentInformation.PaymentType = BillHeaderTypePaymentInformationPaymentType.IBAN;

				var billHeaderTypePaymentInformationIBAN = new BillHeaderTypePaymentInformationIBAN
				{
					IBAN = strQrIban,
					CreditorReference = strEsrnr
				};
				billHeaderTypePaymentInformation.IBAN = billHeaderTypePaymentInformationIBAN;
			}

			var billTypeHeader = new BillTypeHeader
			{
				SenderParty = billHeaderTypeSenderParty,
				ReceiverParty = billHeaderTypeReceiverParty,
				DeliveryPlace = partyTypeDeliveryPlace,
				DocumentDate = dtRechnungsdatum,
				AchievementDate = achievementDateType,
				DocumentID = strRechnungsnummer,
				PaymentInformation = billHeaderTypePaymentInformation,
			};

			return billTypeHeader;
		}

		//<LineItemType>
		public LineItemType GetXmlBillLineItems(
				string strId,
				string strProductionGroup,
				string strProductionSubGroup,
				string strTarifbezeichnung,
				decimal decMenge,
				decimal decPreisohneMwst,
				decimal decPreismitMwst,
				decimal decMwstBetrag,
				decimal decMwstAnsatz,
				decimal decAnsatzMitMwst,
				decimal decAnsatzOhneMwst
			)
		{
			// Builds one invoice line. The decAnsatz values fill the per-unit prices, while the
			// decPreis values fill the line amounts and the tax base. decMwstBetrag serves both as
			// the detail amount and as the line's total tax.
			var taxDetailType = new TaxDetailType
			{
				Rate = decMwstAnsatz,
				Amount = decMwstBetrag,
				BaseAmountExclusiveTax = decPreisohneMwst,
				BaseAmountInclusiveTax = decPreismitMwst
			};
			var taxType = new TaxLineItemType
			{
				TaxDetail = taxDetailType,
				TotalTax = decMwstBetrag
			};
			// QuantityDescription is fixed to "Other" and PriceUnit to 1 for every line. Setting
			// the Specified flags to true makes XmlSerializer write those optional elements; left
			// false, it would omit them.
			var lineItemType = new LineItemType
			{
				LineItemID = strId,
				ProductGroup = strProductionGroup,
				ProductSubGroup = strProductionSubGroup,
				ProductDescription = strTarifbezeichnung,
				Quantity = decMenge,
				QuantityDescription = "Other",
				PriceUnit = 1,
				PriceExclusiveTax = decAnsatzOhneMwst,
				PriceExclusiveTaxSpecified = true,
				PriceInclusiveTax = decAnsatzMitMwst,
				PriceInclusiveTaxSpecified = true,
				AmountExclusiveTax = decPreisohneMwst,
				AmountInclusiveTax = decPreismitMwst,
				AmountInclusiveTaxSpecified = true,
				Tax = taxType
			};

			return lineItemType;
		}

		/// <summary>
		/// Summary with a single tax-detail entry whose rate, tax amount and inclusive base are all
		/// zero and whose exclusive base is the net total. The total tax passed in still goes to
		/// TotalTax. TotalAmountDue equals the gross total.
		/// </summary>
		public SummaryType GetXmlSummaryType(
				decimal decTotalPreismitMwst,
				decimal decTotalPreisohneMwst,
				decimal decTotalMwstBetrag)
		{
			var taxDetailTypes = new[]
			{
				new TaxDetailType
				{
					Rate = 0.0M,
					Amount = 0.0M,
					BaseAmountInclusiveTax = 0.0M,
					BaseAmountExclusiveTax = decTotalPreisohneMwst,
				}
			};

			var taxType = new TaxType
			{
				TaxDetail = taxDetailTypes,
				TotalTax = decTotalMwstBetrag
			};
			var summaryType = new SummaryType
			{
				Tax = taxType,
				TotalAmountInclusiveTax = decTotalPreismitMwst,
				TotalAmountExclusiveTax = decTotalPreisohneMwst,
				TotalAmountDue = decTotalPreismitMwst,
				TotalAmountDueSpecified = true
			};

			return summaryType;
		}

		/// <summary>
		/// Overload for several tax rates. Each list entry is copied into a new TaxDetailType in
		/// list order, so later changes to the caller's objects do not reach the summary. A null
		/// list throws ArgumentNullException, and an empty list yields an empty detail array.
		/// Totals are set as in the other overload.
		/// </summary>
		public SummaryType GetXmlSummaryType(
			decimal decTotalPreismitMwst,
			decimal decTotalPreisohneMwst,
			decimal decTotalMwstBetrag,
			List<TaxDetailType> taxDetailTemp)
		{
			if (taxDetailTemp == null) throw new ArgumentNullException("taxDetailTemp");
			TaxDetailType[] taxDetailTypes = new TaxDetailType[taxDetailTemp.Count];

			int index = 0;
			foreach (TaxDetailType taxdetail in taxDetailTemp)
			{
				taxDetailTypes[index] = new TaxDetailType
				{
					Rate = taxdetail.Rate,
					Amount = taxdetail.Amount,
					BaseAmountInclusiveTax = taxdetail.BaseAmountInclusiveTax,
					BaseAmountExclusiveTax = taxdetail.BaseAmountExclusiveTax
				};
				index++;
			}

			var taxType = new TaxType
			{
				TaxDetail = taxDetailTypes,
				TotalTax = decTotalMwstBetrag
			};
			var summaryType = new SummaryType
			{
				Tax = taxType,
				TotalAmountInclusiveTax = decTotalPreismitMwst,
				TotalAmountExclusiveTax = decTotalPreisohneMwst,
				TotalAmountDue = decTotalPreismitMwst,
				TotalAmountDueSpecified = true
			};

			return summaryType;
		}
		/// <summary>
		/// Reads the file at the given path through PdFtoBase64 and embeds its bytes
		/// base64-encoded; any file read error from there propagates to the caller.
		/// </summary>
		public AppendixType GetXmlAppendixType(string strPdfPath)
		{
			var pdfToBase64 = new PdFtoBase64();
			return GetXmlAppendixTypeByBase64String(pdfToBase64.GetBase64FromPdf(strPdfPath));
		}
		public AppendixType GetXmlAppendixTypeByBase64String(string base64)
		{
			// The appendix always holds exactly one document, tagged with the fixed MIME type
			// string shown.
			AppendixTypeDocument[] appendixTypeDocuments = new AppendixTypeDocument[1];
			appendixTypeDocuments[0] = new AppendixTypeDocument { MimeType = "x-Application/PDFAppendix", Value = base64 };

			AppendixType appendixType = new AppendixType
			{
				Document = appendixTypeDocuments
			};
			return appendixType;
		}

//		<DeliveryInfo>
		public DeliveryType GetXmlDeliveryInfo(long lngBillerId, long lngEBillAccountId, DateTime dtDeliveryDate, string strTransactionId)
		{
			// The e-bill account id goes into the generic Item member. Because bill details are
			// declared as a PDF appendix, the details URL is left empty.
			DeliveryType deliveryType = new DeliveryType
			{
				BillerID = lngBillerId,
				Item = lngEBillAccountId,
				DeliveryDate = dtDeliveryDate,
				TransactionID = strTransactionId,
				BillDetailsType = DeliveryTypeBillDetailsType.PDFAppendix,
				URLBillDetails = string.Empty
			};

			return deliveryType;
		}

		public string CreateXmlFile(DeliveryType deliveryType, BillTypeHeader billTypeHeader, LineItemType[] lineItemType, AppendixType appendix, long lngBillerId, string strTransactionId, SummaryType summaryType, string strXmlSavePath)
		{
			// Nests header, line items and summary into the bill, and the bill, the delivery info
			// and the appendix into the invoice body.
			ybInvoiceType backboneInvoiceType = new ybInvoiceType
			{
				DeliveryInfo = deliveryType,
				Bill = new BillType
				{
					Header = billTypeHeader,
					LineItems = lineItemType,
					Summary = summaryType
				},
				Appendix = appendix
			};

			// Sender name for the envelope header, read from global values in GetCustomerName.
			string from = GetCustomerName();
			// SoftwareVersion is built from KAT_DBUPDATE as its first character, a dot, then the
			// next two characters; for example "123" gives "1.23". A value shorter than three
			// characters makes Substring throw ArgumentOutOfRangeException.
			HeaderType headerType = new HeaderType
			{
				From = from,
				SoftwareName = "ObvaVo NG",
				SoftwareVersion = $"{MainHelper.GetGlobalValue("KAT_DBUPDATE").Substring(0, 1)}.{MainHelper.GetGlobalValue("KAT_DBUPDATE").Substring(1, 2)}",
				Version = GetVersion()
			};

			var xmlEnvelope = new Envelope
			{
				Body = backboneInvoiceType,
				Header = headerType,
				type = "String"
			};

			//Für den Upload wird der Zeichensatz auf Ascii heruntergesetzt.
			var xmlEnvelopeEx = CharactersetDowngrader.DowngradeEnvelopeToAscii(xmlEnvelope);



			// Only the downgraded copy is serialized; the original envelope object is never
			// written.
			XmlSerializer mySerializer = new XmlSerializer(typeof(Envelope));


			// The file name joins biller id and transaction id; for example biller 4100 and
			// transaction "T7" give "4100_T7.xml" inside strXmlSavePath. StreamWriter creates or
			// overwrites that file using UTF-8.
			string path = Path.Combine(strXmlSavePath, $"{lngBillerId}_{strTransactionId}.xml");

			using (var myWriter = new StreamWriter(path))
			{
				mySerializer.Serialize(myWriter, xmlEnvelopeEx);
			}
			return path;
		}

		/// <summary>
		/// Returns "A, B C", where A is KAT_Gemeindename, B is EWK_GEMEINDEPLZ and C is
		/// EWK_GEMEINDENAME. If reading KAT_Gemeindename throws any exception, A falls back to
		/// EWK_GEMEINDENAME.
		/// </summary>
		public string GetCustomerName()
		{ 
			SQLManager.Inst.ConOpen();

			var CustName = "";
			try
			{
				CustName = MainHelper.GetGlobalValue("KAT_Gemeindename");
			}
			catch
			{  // andere Datenbank Version
				CustName = MainHelper.GetGlobalValue("EWK_GEMEINDENAME");
			}

			return CustName + ", "
				+ MainHelper.GetGlobalValue("EWK_GEMEINDEPLZ") + " "
				+ MainHelper.GetGlobalValue("EWK_GEMEINDENAME");
		}

		/// <summary>
		/// Overwrites the receiver fields with the address stored for the given person, then
		/// returns the same object it modified. The id string must parse as an int, otherwise
		/// int.Parse throws FormatException.
		/// </summary>
		public XmlBillHeader FillXmlBillHeaderReceiverParty(XmlBillHeader xmlBillHeader, string tbAdrPersonId, bool isSteuern)
		{
			int personId = int.Parse(tbAdrPersonId);
			var executeGetAddresCommand = SQLManager.Inst.ExecuteGetAddresCommand(personId, true, isSteuern);
			if (!string.IsNullOrWhiteSpace(executeGetAddresCommand))
			{
				// The address text must split on CRLF into exactly 8 lines: title, name, given
				// name, street, PO box, ZIP, city, country. Any other count, or blank text, leaves
				// the header unchanged.
				var adress = executeGetAddresCommand.Split(new[] { "\r\n" }, StringSplitOptions.None);
				if (adress.Length == 8)
				{
					xmlBillHeader.TitleReceiveParty = adress[0];
					// A blank given-name line means the name line is a company name; otherwise it
					// is the family name. The unused fields are set to null, so values from an
					// earlier fill do not linger.
					if (string.IsNullOrWhiteSpace(adress[2]))
					{
						xmlBillHeader.CompanyNameReceiveParty = adress[1];
						xmlBillHeader.FamilyNameReceiveParty = null;
						xmlBillHeader.GivenNameReceiveParty = null;
					}
					else
					{
						xmlBillHeader.CompanyNameReceiveParty = null;
						xmlBillHeader.FamilyNameReceiveParty = adress[1];
						xmlBillHeader.GivenNameReceiveParty = adress[2];
					}

					xmlBillHeader.Adress1ReceiveParty = adress[3];
					// A blank PO box becomes null instead of whitespace.
					xmlBillHeader.PoBoxReceiveParty = string.IsNullOrWhiteSpace(adress[4]) ? null : adress[4];
					xmlBillHeader.PlzReceiveParty = adress[5];
					xmlBillHeader.OrtReceiveParty = adress[6];
					xmlBillHeader.LandReceiveParty = adress[7];
				}
			}
			return xmlBillHeader;
		}

		/// <summary>
		/// Same parsing as the receiver variant; it differs only by passing false as the second
		/// argument and by writing the delivery-place fields.
		/// </summary>
		public XmlBillHeader FillXmlBillHeaderDeliveryParty(XmlBillHeader xmlBillHeader, string tbAdrPersonIdVersand, bool isSteuern)
		{
			int personId = int.Parse(tbAdrPersonIdVersand);
			var executeGetAddresCommand = SQLManager.Inst.ExecuteGetAddresCommand(personId, false, isSteuern);
			if (!string.IsNullOrWhiteSpace(executeGetAddresCommand))
			{
				var adress = executeGetAddresCommand.Split(new[] { "\r\n" }, StringSplitOptions.None);
				if (adress.Length == 8)
				{
					xmlBillHeader.TitleDeliveryPlace = adress[0];
					if (string.IsNullOrWhiteSpace(adress[2]))
					{
						xmlBillHeader.CompanyNameDeliveryPlace = adress[1];
						xmlBillHeader.FamilyNameDeliveryPlace = null;
						xmlBillHeader.GivenNameDeliveryPlace = null;
					}
					else
					{
						xmlBillHeader.CompanyNameDeliveryPlace = null;
						xmlBillHeader.FamilyNameDeliveryPlace = adress[1];
						xmlBillHeader.GivenNameDeliveryPlace = adress[2];
					}

					xmlBillHeader.Adress1DeliveryPlace = adress[3];
					xmlBillHeader.PoBoxDeliveryPlace = string.IsNullOrWhiteSpace(adress[4]) ? null : adress[4];
					xmlBillHeader.PlzDeliveryPlace = adress[5];
					xmlBillHeader.OrtDeliveryPlace = adress[6];
					xmlBillHeader.LandDeliveryPlace = adress[7];
				}
			}

			return xmlBillHeader;
		}

		/// <summary>
		/// Yields 2.0 in any culture. The literal is written with the current decimal separator
		/// because decimal.Parse reads it with the current culture, where a mismatched separator
		/// could be taken as a group separator. The parsed scale of one is kept, so the value
		/// prints as 2.0.
		/// </summary>
		private decimal GetVersion()
		{
			var currentInfo = NumberFormatInfo.CurrentInfo;
			return decimal.Parse(currentInfo.NumberDecimalSeparator.Equals(",") ? "2,0" : "2.0");
		}
	}
}
