/*
 * Sends TAXIPAYREQUEST envelopes on the POS port for configuration, driver sign-in, terminal
 * registration and trip validation, and checks the result tags and the database. Each test seeds
 * its own rows in tblRegister, tblTaxiPayDriver, tblTerminal or the voucher store. Dispose then
 * deletes the fixed keys TAXI1, D100 and PLATE9, so every test starts with those keys absent. The
 * last test briefly changes DBServer's private connection string through reflection and restores
 * it in finally.
 */
using System;
using System.Reflection;
using System.Text.RegularExpressions;
using BeldeTra;
using ca.renvolia.TaxiPayCore.Accounting;
using Xunit;

namespace BeldeTra.Tests
{
    /// <summary>TAXIPAYREQUEST on the POS port: the taxi terminal's configuration, driver sign-in, registration and trip check.</summary>
    [Collection("service")]
    public class TaxiPayTests : IDisposable
    {
        readonly ServiceFixture service;

        public TaxiPayTests(ServiceFixture fixture)
        {
            service = fixture;
        }

        public void Dispose()
        {
            // The rows are removed by fixed key, so tests inserting TAXI1, D100 or PLATE9 can run
            // again without duplicate-key errors.
            DBServer.ExecuteNonQuery("DELETE FROM [tblTerminal] WHERE [terminal_id]='TAXI1'");
            DBServer.ExecuteNonQuery("DELETE FROM [tblTaxiPayDriver] WHERE [driverNumber]='D100'");
            DBServer.ExecuteNonQuery("DELETE FROM [tblRegister] WHERE [reg_code] IN ('PLATE9', 'TAXI1')");
        }

        static string Tag(string reply, string tag)
        {
            // The first element's text is found with a non-greedy, Singleline match, and a missing
            // tag gives null.
            Match m = Regex.Match(reply, "<" + tag + ">(.*?)</" + tag + ">", RegexOptions.Singleline);
            return m.Success ? m.Groups[1].Value : null;
        }

        string Send(string inner, string serial = "")
        {
            string reply = service.Send("<TAXIPAYREQUEST><CLIENTID /><TERMINALIP>127.0.0.1</TERMINALIP><TERMINALSERIAL>" + serial + "</TERMINALSERIAL>" + inner + "</TAXIPAYREQUEST>");
            Assert.StartsWith("<TAXIPAYRESPONSE", reply);
            return reply;
        }

        [Fact]
        public void ConfigurationUpdateReadsThePlateRegister()
        {
            // The plate's ext_TaxiPay string carries SIGNINREQUIRED=TRUE and integrationType is 1.
            // The reply below reflects both.
            DBServer.ExecuteNonQuery("INSERT INTO tblRegister (reg_code, loc_id, reg_desc, ext_TaxiPay, integrationType) VALUES ('PLATE9', '1', 'Cab 9', 'FLEET=9;SIGNINREQUIRED=TRUE', 1)");
            string reply = Send("<CONFIGURATIONUPDATEREQUEST><PLATEID>PLATE9</PLATEID></CONFIGURATIONUPDATEREQUEST>");
            Assert.Equal("1", Tag(reply, "RESULT"));
            Assert.Equal("1", Tag(reply, "INTEGRATIONTYPE"));
            // Compared ignoring case, so "TRUE" from the settings and "True" are treated as equal.
            Assert.Equal("True", Tag(reply, "DRIVERSIGNINREQUIRED"), StringComparer.OrdinalIgnoreCase);

            string unknown = Send("<CONFIGURATIONUPDATEREQUEST><PLATEID>NOPLATE</PLATEID></CONFIGURATIONUPDATEREQUEST>");
            Assert.Equal("Device not Configured", Tag(unknown, "RESULTMESSAGE"));
        }

        [Fact]
        public void DriverAuthenticationChecksNumberPinAndActiveFlag()
        {
            // Seeds an active driver D100 with PIN 4321. The test later deactivates this row.
            DBServer.ExecuteNonQuery("INSERT INTO tblTaxiPayDriver (driverNumber, name, pin, isActive) VALUES ('D100', 'Ann Driver', '4321', 1)");
            string reply = Send("<DRIVERAUTHENTICATIONREQUEST><DRIVERNUMBER>D100</DRIVERNUMBER><DRIVERPIN>4321</DRIVERPIN></DRIVERAUTHENTICATIONREQUEST>");
            Assert.Equal("Authentication Successful", Tag(reply, "RESULTMESSAGE"));
            Assert.Contains("Ann Driver", reply);

            string wrongPin = Send("<DRIVERAUTHENTICATIONREQUEST><DRIVERNUMBER>D100</DRIVERNUMBER><DRIVERPIN>1111</DRIVERPIN></DRIVERAUTHENTICATIONREQUEST>");
            Assert.Equal("Driver Number or PIN Invalid", Tag(wrongPin, "RESULTMESSAGE"));
            DBServer.ExecuteNonQuery("UPDATE tblTaxiPayDriver SET isActive = 0 WHERE driverNumber = 'D100'");
            string inactive = Send("<DRIVERAUTHENTICATIONREQUEST><DRIVERNUMBER>D100</DRIVERNUMBER><DRIVERPIN>4321</DRIVERPIN></DRIVERAUTHENTICATIONREQUEST>");
            // An inactive driver gets the same message as a wrong PIN.
            Assert.Equal("Driver Number or PIN Invalid", Tag(inactive, "RESULTMESSAGE"));
        }

        [Fact]
        public void TerminalRegistrationUsesTheActivationCodeOnce()
        {
            // The terminal row holds the one-time activation code ACT-77.
            DBServer.ExecuteNonQuery("INSERT INTO tblTerminal (terminal_id, locationId, ethernet_ip, port_number, comm_type, term_status, isDeleted, createdOn, taxiPayActivationCode) VALUES ('TAXI1', '1', '10.0.0.9', 0, 'ETHERNET', 'ON', 0, GETDATE(), 'ACT-77')");
            string reply = Send("<TERMINALREGISTRATIONREQUEST><ACTIVATIONCODE>ACT-77</ACTIVATIONCODE><IMEI>356938035643809</IMEI></TERMINALREGISTRATIONREQUEST>", "SN-TAXI-1");
            Assert.Equal("Activation Success", Tag(reply, "RESULTMESSAGE"));
            Assert.Equal("TAXI1", Tag(reply, "PLATEID"));
            // Registration copies the envelope's serial into serialNumber and the IMEI into
            // simNumber.
            Assert.Equal("SN-TAXI-1", ServiceFixture.Scalar("SELECT serialNumber FROM tblTerminal WHERE terminal_id='TAXI1'"));
            Assert.Equal("356938035643809", ServiceFixture.Scalar("SELECT simNumber FROM tblTerminal WHERE terminal_id='TAXI1'"));
            // The activation code must be cleared. Null is mapped to DBNull, so both an empty
            // column and a missing row pass.
            Assert.Equal(DBNull.Value, ServiceFixture.Scalar("SELECT taxiPayActivationCode FROM tblTerminal WHERE terminal_id='TAXI1'") ?? DBNull.Value);

            string again = Send("<TERMINALREGISTRATIONREQUEST><ACTIVATIONCODE>ACT-77</ACTIVATIONCODE><IMEI>1</IMEI></TERMINALREGISTRATIONREQUEST>", "SN-OTHER");
            // The cleared code can no longer activate any terminal.
            Assert.Equal("Invalid Activation Code", Tag(again, "RESULTMESSAGE"));
        }

        [Fact]
        public void RegistrationAndConfigurationUpdateTakeDriverSignInFromThePlateSettings()
        {
            DBServer.ExecuteNonQuery("INSERT INTO tblTerminal (terminal_id, locationId, ethernet_ip, port_number, comm_type, term_status, isDeleted, createdOn, taxiPayActivationCode) VALUES ('TAXI1', '1', '10.0.0.9', 0, 'ETHERNET', 'ON', 0, GETDATE(), 'ACT-78')");
            // The register's reg_code equals the terminal id TAXI1, which is the plate id returned
            // at registration.
            DBServer.ExecuteNonQuery("INSERT INTO tblRegister (reg_code, loc_id, reg_desc, ext_TaxiPay, integrationType) VALUES ('TAXI1', '1', 'Cab 1', 'FLEET=1;SIGNINREQUIRED=TRUE', 1)");
            string registered = Send("<TERMINALREGISTRATIONREQUEST><ACTIVATIONCODE>ACT-78</ACTIVATIONCODE><IMEI>1</IMEI></TERMINALREGISTRATIONREQUEST>", "SN-TAXI-2");
            Assert.Equal("True", Tag(registered, "DRIVERSIGNINREQUIRED"));
            Assert.Equal("True", Tag(Send("<CONFIGURATIONUPDATEREQUEST><PLATEID>TAXI1</PLATEID></CONFIGURATIONUPDATEREQUEST>"), "DRIVERSIGNINREQUIRED"));

            DBServer.ExecuteNonQuery("UPDATE tblRegister SET ext_TaxiPay = 'FLEET=1;SIGNINREQUIRED=FALSE' WHERE reg_code = 'TAXI1'");
            // ACT-78 was consumed by the first registration, so a new code is needed to register
            // again.
            DBServer.ExecuteNonQuery("UPDATE tblTerminal SET taxiPayActivationCode = 'ACT-79' WHERE terminal_id = 'TAXI1'");
            // With SIGNINREQUIRED=FALSE the registration reply leaves the tag out entirely, while
            // the configuration update below reports "False".
            Assert.Null(Tag(Send("<TERMINALREGISTRATIONREQUEST><ACTIVATIONCODE>ACT-79</ACTIVATIONCODE><IMEI>1</IMEI></TERMINALREGISTRATIONREQUEST>", "SN-TAXI-2"), "DRIVERSIGNINREQUIRED"));
            Assert.Equal("False", Tag(Send("<CONFIGURATIONUPDATEREQUEST><PLATEID>TAXI1</PLATEID></CONFIGURATIONUPDATEREQUEST>"), "DRIVERSIGNINREQUIRED"));
        }

        [Fact]
        public void TripValidationRefusesATripWithAVoucher()
        {
            // The tick count makes the trip id unique, so no earlier voucher can match it.
            string trip = "TRIP-" + DateTime.Now.Ticks;
            // The voucher that a taxi payment leaves (TransactionUtilities.CompleteTransaction hands it on).
            Assert.True(DBConnector.SaveVoucher(new Voucher { Number = trip, Amount = 2350, MeterAmount = 2100, DriverId = "D100", PlateId = "PLATE9", FleetId = "1", RenvoliaTransId = "T-" + trip, TripDate = DateTime.Now }));
            string used = Send("<TRIPVALIDATIONREQUEST><TRIPID>" + trip + "</TRIPID></TRIPVALIDATIONREQUEST>");
            // A trip with a stored voucher gives RESULT "3". The trip id with "-NEW" appended has
            // no voucher and gives RESULT "1".
            Assert.Equal("3", Tag(used, "RESULT"));
            Assert.Contains("previously used", Tag(used, "RESULTMESSAGE"));

            string fresh = Send("<TRIPVALIDATIONREQUEST><TRIPID>" + trip + "-NEW</TRIPID></TRIPVALIDATIONREQUEST>");
            Assert.Equal("1", Tag(fresh, "RESULT"));
            Assert.Equal("Trip Id Valid", Tag(fresh, "RESULTMESSAGE"));
        }

        [Fact]
        public void VoucherNumberIsNotMadeUpWhenTheDatabaseCannotBeRead()
        {
            // With the database reachable, the voucher number has at least eight digits.
            Assert.Matches(@"^\d{8,}$", DBConnector.GetVoucherAutoNumber());
            FieldInfo connString = typeof(DBServer).GetField("m_strConnString", BindingFlags.Static | BindingFlags.NonPublic);
            // The connection string is static, so it must be restored in finally, or later tests
            // in the collection would lose the database.
            object saved = connString.GetValue(null);
            try
            {
                connString.SetValue(null, "Data Source=127.0.0.1,9;Connect Timeout=2");   // no database server there
                // With no database reachable within the 2-second timeout, the method returns null
                // instead of producing a number.
                Assert.Null(DBConnector.GetVoucherAutoNumber());
            }
            finally
            {
                connString.SetValue(null, saved);
            }
        }
    }
}
