/*
 * Checks RenvoliaPlatform and RenvoliaInstallationProfile in memory, with no database or service.
 * A platform's options go in as a 64-bit mask through SetPlatformEnabled, are read as named flags
 * from PlatformEnabled, and turn back into the mask with GetEnableValue. Profiles are copied by
 * assigning one instance's Xml to a new one, so the asserts prove what that XML keeps.
 */
using System;
using ca.renvolia.SynoRex;
using Xunit;

namespace SynoRex.Tests
{
    /// <summary>
    /// The installation records that the service (platform options from tblPlatform) and the
    /// updater (installation profile sent to and read back from the web service) rest on.
    /// </summary>
    public class InstallationTests
    {
        [Fact]
        public void PlatformEnableMask_DecodesTheOptionsTheServiceLaunchesWith()
        {
            var platform = new RenvoliaPlatform();
            // Bits 1, 2 and 35 make 34359738374; bit 35 lies past 32 bits, hence the long shifts.
            platform.SetPlatformEnabled = (1L << 1) | (1L << 2) | (1L << 35);

            Assert.True(platform.PlatformEnabled.TablePay);
            Assert.True(platform.PlatformEnabled.GiftCard);
            Assert.True(platform.PlatformEnabled.Bermuda);
            // These two staying false shows the mask turns on only the options on its set bits.
            Assert.False(platform.PlatformEnabled.CashierPay);
            Assert.False(platform.PlatformEnabled.UNIO);
        }

        [Fact]
        public void PlatformEnableValue_EncodesBermudaAsBit35()
        {
            var platform = new RenvoliaPlatform();
            platform.SetPlatformEnabled = (1L << 0) | (1L << 4) | (1L << 35);

            // Mask to flags and back must give the same number, here 34359738385, so bits 0 and 4
            // survive as well.
            Assert.Equal((1L << 0) | (1L << 4) | (1L << 35), platform.GetEnableValue(platform.PlatformEnabled));
        }

        [Fact]
        public void ConversionNumber_TakesFourCharactersOrNothing()
        {
            var platform = new RenvoliaPlatform { PtreeConversionNumber = "0042" };
            Assert.Equal("0042", platform.PtreeConversionNumber);
            // Assert.Throws wants exactly Exception, and the rejected value leaves the old one in
            // place.
            Assert.Throws<Exception>(() => platform.PtreeConversionNumber = "42");
            Assert.Equal("0042", platform.PtreeConversionNumber);
            // An empty string is accepted and replaces the number.
            platform.PtreeConversionNumber = "";
            Assert.Equal("", platform.PtreeConversionNumber);
        }

        [Fact]
        public void InstallationProfile_RoundTripsThroughItsXml()
        {
            // The name holds markup characters, so the round trip shows the Xml escapes them and
            // restores them on read.
            var profile = new RenvoliaInstallationProfile { ClientId = "R000000042", ClientName = "Cafe <&> Bar" };
            profile.InstallationDetail.ConfigurationLevel = "1";
            profile.InstallationDetail.TerminalDetail.Add(new RenvoliaInstallationProfile.Detail_Installation.Detail_TerminalConfiguration
            {
                TerminalId = "T1", TerminalPort = "9001", LastUsed = new DateTime(2025, 5, 6, 7, 8, 9)
            });

            // The copy is filled only from the Xml string, so every field checked below passed
            // through it.
            var copy = new RenvoliaInstallationProfile { Xml = profile.Xml };

            Assert.Equal("R000000042", copy.ClientId);
            Assert.Equal("Cafe <&> Bar", copy.ClientName);
            Assert.Equal("1", copy.InstallationDetail.ConfigurationLevel);
            // Exactly one terminal must come back, so reading adds none.
            var terminal = Assert.Single(copy.InstallationDetail.TerminalDetail);
            Assert.Equal("T1", terminal.TerminalId);
            Assert.Equal("9001", terminal.TerminalPort);
            Assert.Equal(new DateTime(2025, 5, 6, 7, 8, 9), terminal.LastUsed);
        }

        [Fact]
        public void InstallationProfile_KeepsItsPlatformConfiguration()
        {
            var profile = new RenvoliaInstallationProfile { ClientId = "R000000042" };
            profile.InstallationDetail.PlatformDetail.PlatformId = "GIVEX";
            // The platform values are XML themselves and must come back unchanged inside the
            // profile's XML.
            profile.InstallationDetail.PlatformDetail.PlatformValues = "<PLATFORMCONFIGURATION><PLATFORM id=\"GIVEX\" enable=\"1\" /></PLATFORMCONFIGURATION>";

            var copy = new RenvoliaInstallationProfile { Xml = profile.Xml };

            Assert.Equal("GIVEX", copy.InstallationDetail.PlatformDetail.PlatformId);
            Assert.Equal(profile.InstallationDetail.PlatformDetail.PlatformValues, copy.InstallationDetail.PlatformDetail.PlatformValues);
        }
    }
}
