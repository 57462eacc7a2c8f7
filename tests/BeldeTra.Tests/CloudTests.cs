using System;
using System.Linq;
using BeldeTra;
using Newtonsoft.Json.Linq;
using Xunit;

namespace BeldeTra.Tests
{
    /// <summary>The jobs that reach the vendor's cloud over HTTPS: transaction posting and the gift-card provider of 98/85.</summary>
    [Collection("service")]
    public class CloudTests : IClassFixture<TerminalFixture>, IClassFixture<VendorCloudFixture>, IDisposable
    {
        readonly ServiceFixture service;
        readonly VendorCloudFixture cloud;

        public CloudTests(ServiceFixture fixture, TerminalFixture terminal, VendorCloudFixture cloud)
        {
            service = fixture;
            this.cloud = cloud;
            DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [port_number]=" + terminal.Terminal.Port + " WHERE [terminal_id]='T1'");
        }

        public void Dispose()
        {
            DBServer.ExecuteNonQuery("UPDATE [tblResponse] SET [acked]=1 WHERE [acked]=0");
        }

        [Fact]
        public void ApprovedTransactionIsPostedToTheCloud()
        {
            Driven sale = Driver.CreditDebit("00", "<AMOUNT>1888</AMOUNT><CASHIER>12</CASHIER>");
            Assert.Equal("0", sale.Tag("TransRespCode"));
            Func<JObject> posted = () => cloud.Cloud.Posted.FirstOrDefault(p => (string)p["ApprovalCode"] == sale.Tag("ProviderTransID"));
            Assert.True(ServiceFixture.WaitFor(() => posted() != null, 10000), "the sale reaches the posting service");
            Assert.Equal(1888, (long)posted()["AmountApproved"]);
            Assert.Equal("1", (string)posted()["RegisterId"]);
            Assert.Equal(1, (int)posted()["Source"]);
            Assert.Equal(0, (int)posted()["TransType"]);   // the action type of the request: 00, a sale
        }

        [Fact]
        public void GiftCardIsParsedFromTrackDataAfterTheClientsProvider()
        {
            Func<string, string> parse = track => service.Send("<TRANS><REQUEST_TYPE>98</REQUEST_TYPE><ACTION_TYPE>85</ACTION_TYPE><LOCATION>1</LOCATION><REGISTER>1</REGISTER><REQ_TRANS_ID>1</REQ_TRANS_ID><DATATOPARSE>" + track + "</DATATOPARSE></TRANS>");
            // no provider configured for this installation's client: the card number of track 2
            string plain = parse("%B6039531234567890^HOLDER/CARD^4912?;6039531234567890=4912?");
            Assert.Equal("0", Driver.Tag(plain, "TransRespCode"));
            Assert.Equal("6039531234567890", Driver.Tag(plain, "CardNo"));
            Assert.Equal("102", Driver.Tag(parse("?" + new string('7', 41)), "TransRespCode"));

            PAYLinqSettings saved = GlobalParams.PAYLSetup;
            try
            {
                PAYLinqSettings settings = saved;
                settings.RenvoliaClientID = VendorCloudFixture.ClientId;
                GlobalParams.PAYLSetup = settings;
                // FISERV: expiry digits, 8 digits of the card, the key reference of the encrypted track
                string fiserv = parse(";6039531234567890=49121010000000123456?");
                Assert.Equal("0", Driver.Tag(fiserv, "TransRespCode"));
                Assert.Equal("0121" + "23456789" + "3456", Driver.Tag(fiserv, "CardNo"));
            }
            finally
            {
                GlobalParams.PAYLSetup = saved;
            }
        }
    }
}
