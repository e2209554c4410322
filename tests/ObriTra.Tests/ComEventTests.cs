/*
 * Checks two members of ObriTra.Programm from two sides. One test creates the component late-bound
 * through its COM registration and reads the service URLs that TestSettings returns. The other
 * test constructs Programm directly and shows that the list built by TestEvents reaches a
 * subscribed handler unchanged when OnRechnungenListChangedEvent is raised.
 */
using Microsoft.VisualBasic;
using Xunit;

namespace ObriTra.Tests
{
    /// <summary>
    /// TestSettings / TestEvents of ObriTra.Programm, and the list event that the ERP's COM sinks receive.
    /// </summary>
    public class ComEventTests
    {
        [Fact]
        public void TestSettings_GivesTheEBillServiceAddresses()
        {
            // Interaction.CreateObject resolves the ProgID through the COM registry, so this test
            // only runs where the assembly is registered for COM.
            dynamic programm = Interaction.CreateObject("ObriTra.Programm");

            dynamic settings = programm.TestSettings();

            Assert.EndsWith("/UploadInvoice.asmx", (string)settings.UrlUploadInvoice);
            Assert.EndsWith("/DownloadInvoice.asmx", (string)settings.UrlDownloadInvoice);
            Assert.EndsWith("/BillerDownloadServices.asmx", (string)settings.UrlBillerDownloadServices);
        }

        [Fact]
        public void TestEvents_ListReachesTheSinkOfOnRechnungenListChanged()
        {
            var programm = new Programm();
            RechnungenListEventArgs received = null;
            programm.OnRechnungenListChanged += e => received = e;

            RechnungenListEventArgs list = programm.TestEvents();
            programm.OnRechnungenListChangedEvent(list);

            Assert.Same(list, received);
            Assert.Equal(2, received.ResultSize);
            Assert.Equal("-=BillerID 1=-", received.Res(1).BillerID);
        }
    }
}
