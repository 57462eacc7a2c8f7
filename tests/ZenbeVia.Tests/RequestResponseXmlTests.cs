/*
 * Round-trips three message types through their XML: a credit/debit request with its nested
 * CustomValue, a response that recorded a failed attempt before being approved, and the runtime
 * configuration commands. Each test serializes one object, reads the text into a fresh one and
 * compares field by field. A field dropped in either direction therefore shows up as a mismatch.
 */
using System;
using Xunit;

namespace ZenbeVia.Tests
{
    /// <summary>The &lt;ReqInfo&gt;/&lt;RespInfo&gt; XML as the service writes it and a processor reads it, and back.</summary>
    public class RequestResponseXmlTests
    {
        [Fact]
        public void CrDbRequestSurvivesTheTripToTheProcessor()
        {
            var sent = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = "MID7", Amount = "2599", Action = "10", TransTO = "90000", CompType = "SERIAL", SerialPort = "3",
                VoidOrigAthCode = "A1B2", TipAmount = "150", Country = "CAN", IsOnline = true, UseManualCardEntry = true, IsEBT = true,
                AllowSplit = false, SplitNumber = 2, TaxAmount = 130, TablePayTransactionToken = Guid.NewGuid(), CardNumber = "4111",
            };
            // Nested values are set after the initializer, through the CustomValue, Menu and Input
            // objects the request already holds.
            sent.CustomValue.Country = "CAN";
            sent.CustomValue.ProcMerchantID = "M-42";
            sent.CustomValue.GprsID = "G9";
            sent.CustomValue.TerminalAuthKey = "KEY";
            sent.CustomValue.Menu.Title = "Tip?";
            sent.CustomValue.Menu.Items = "10%|15%";
            sent.CustomValue.Input.Prompt = "Table";

            var read = new ProcessorRequestParamCrDB();
            read.DeSerializeXMLRequest(sent.SerializeRequest());

            // One array comparison covers ten strings, and a failure prints both arrays.
            Assert.Equal(new object[] { "MID7", "2599", "10", "90000", "SERIAL", "3", "A1B2", "150", "CAN", "4111" },
                new object[] { read.MessageIdentifier, read.Amount, read.Action, read.TransTO, read.CompType, read.SerialPort, read.VoidOrigAthCode, read.TipAmount, read.Country, read.CardNumber });
            Assert.True(read.IsOnline && read.UseManualCardEntry && read.IsEBT);
            Assert.False(read.AllowSplit);
            Assert.Equal(2, read.SplitNumber);
            Assert.Equal(130, read.TaxAmount);
            // A new GUID rules out a match that comes from a default value.
            Assert.Equal(sent.TablePayTransactionToken, read.TablePayTransactionToken);
            Assert.Equal(new[] { "M-42", "G9", "KEY", "Tip?", "10%|15%", "Table" },
                new[] { read.CustomValue.ProcMerchantID, read.CustomValue.GprsID, read.CustomValue.TerminalAuthKey, read.CustomValue.Menu.Title, read.CustomValue.Menu.Items, read.CustomValue.Input.Prompt });
        }

        [Fact]
        public void ResponseWithAFailedAttemptSurvivesTheTripToTheService()
        {
            var sent = new ProcessorResponseParam { ResponseCode = "303", Verbiage = "DECLINED", ApprovedAmount = "0", CardType = "VI", CardNumber = "************1111", AuthCode = "", Token = "TK1", TokenExp = "2912", EMVAcType = "ARQC" };
            // MoveToFailure records the decline, and the assignments that follow turn the same
            // object into an approval.
            sent.MoveToFailure();
            sent.ResponseCode = "0";
            sent.Verbiage = "APPROVED";
            sent.ApprovedAmount = "2599";
            sent.AuthCode = "123456";

            var read = new ProcessorResponseParam();
            read.DeSerializeXMLResponse(sent.SerializeResponse());

            // The card, token and EMV fields set before MoveToFailure still come back on the
            // approved response.
            Assert.Equal(new[] { "0", "APPROVED", "2599", "123456", "VI", "************1111", "TK1", "2912", "ARQC" },
                new[] { read.ResponseCode, read.Verbiage, read.ApprovedAmount, read.AuthCode, read.CardType, read.CardNumber, read.Token, read.TokenExp, read.EMVAcType });
            // PrintReceipt is never set here, yet it reads back true.
            Assert.True(read.PrintReceipt);
            var failed = Assert.Single(read.FailedResponse);
            // The failed attempt keeps the decline's code and verbiage, its amount as ProcessAmt
            // and its card type as CardCode.
            Assert.Equal(new[] { "303", "DECLINED", "0", "VI" }, new[] { failed.ResponseCode, failed.Verbiage, failed.ProcessAmt, failed.CardCode });
        }

        [Fact]
        public void RuntimeConfigurationCommandsSurviveTheTripToTheService()
        {
            var sent = new ProcessorRuntimeConfigurationUpdate();
            // Both ids travel with the command and are read back as LocationId and RegisterId.
            sent.SetGetLastRenvoliaTransaction("0001", "0002");
            var read = new ProcessorRuntimeConfigurationUpdate { Xml = sent.Xml };
            Assert.True(read.HasGetLastRenvoliaTransaction);
            Assert.Equal(new[] { "0001", "0002" }, new[] { read.LocationId, read.RegisterId });

            // Each command is written on a fresh update object.
            sent = new ProcessorRuntimeConfigurationUpdate();
            sent.SetLastReceiptForRegisterId("0003");
            read = new ProcessorRuntimeConfigurationUpdate { Xml = sent.Xml };
            Assert.True(read.HasLastReceiptForRegisterId);
            Assert.Equal("0003", read.LastReceiptForRegisterId);

            sent = new ProcessorRuntimeConfigurationUpdate();
            sent.TriggerBatchCloseForAllTerminals();
            Assert.True(new ProcessorRuntimeConfigurationUpdate { Xml = sent.Xml }.HasCloseBatchForAllTerminals);
        }
    }
}
