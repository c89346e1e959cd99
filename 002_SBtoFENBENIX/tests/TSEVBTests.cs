/*
 * Checks the stages that TSEVB steps a new module through: opening, setup, self test, time and
 * signed transactions. After each call the tests read the error code before the first ';' and the
 * enable flags. Each test starts from the reset module that the base class prepares, and Bereit
 * brings it to the point where transactions are allowed. Transaction tests follow the number from
 * the start through the update and finish. They check how the signature counter grows and that the
 * hex and Base64 forms of the signature match. The module data tests compare counters before and
 * after a signed step.
 */
using System;
using System.Linq;
using System.Text;
using System.Threading;
using Xunit;

namespace SBtoFENBENIXTests
{
    /// <summary>
    /// Start-up, setup, time and transactions through TSEVB, and the module's data.
    /// </summary>
    public class TSEVBTests : NeueTse
    {
        [Fact]
        public void DriveClientAndKeepAlive()
        {
            Assert.Equal("E", tse.GET_TSE_Drive);
            Assert.Equal("E", tse.TSE_USB_Drive(" "));
            Assert.Equal("F", tse.TSE_USB_Drive("F"));
            Assert.Equal("F", tse.GET_TSE_Drive);
            Assert.Equal("Kasse1", tse.CLIENT_ID);
            tse.SET_TSE_KeepAlive = 30;
            tse.DoInit();
            Assert.Equal("", tse.TSE_FehlerText);
            tse.SET_TSE_KeepAlive = -1;
            tse.DoInit();
            Assert.Equal("01b", Fehlercode());
        }

        [Fact]
        public void DoInit_NewModuleAsksForSetupOnly()
        {
            Assert.True(tse.OK_Setup_Enabled);
            Assert.False(tse.OK_AfterInit_Enabled);
            Assert.False(tse.OK_Transaction_Start_Enabled);
            var ohneLaufwerk = new SBtoFENBENIX.TSEVB();
            ohneLaufwerk.DoInit();
            Assert.Equal("01a", ohneLaufwerk.TSE_FehlerText.Split(';')[0]);
            Assert.Null(ohneLaufwerk.myWorm);
        }

        [Fact]
        public void DoSetup_InitializesAndRefusesBadPinsOrASecondSetup()
        {
            tse.Set_TSE_PIN = "1234";
            tse.DoSetup();
            Assert.Equal("02", Fehlercode());
            tse.Set_TSE_PIN = "12345";
            tse.DoSetup();
            Assert.Equal("", tse.TSE_FehlerText);
            Assert.False(tse.OK_Setup_Enabled);
            Assert.True(tse.OK_AfterInit_Enabled);
            Assert.False(tse.OK_Transaction_Start_Enabled);
            tse.DoSetup();
            Assert.Equal("02", Fehlercode());
        }

        [Fact]
        public void DoSelfTest_NeedsRegisteredClientAndActivatesInterface()
        {
            tse.DoSelfTest();
            Assert.Equal("03", Fehlercode());
            tse.DoSetup();
            Assert.False(tse.TSE_HasPassedSelftest_Info);
            tse.DoSelfTest();
            Assert.Equal("", tse.TSE_FehlerText);
            Assert.True(tse.TSE_HasPassedSelftest_Info);
            Assert.False(tse.OK_SelfTest_Enabled);
            Assert.True(tse.OK_Decommission_Enabled && tse.OK_ExportTar_Enabled && tse.OK_SetTime_Enabled);
            Assert.False(tse.OK_Transaction_Start_Enabled);
        }

        [Fact]
        public void DoUpdateTime_NeedsTimeAdminPinAndEnablesTransactions()
        {
            tse.DoSetup();
            tse.DoSelfTest();
            tse.Set_TSE_TA_PIN_AKTUELL = "11111";
            tse.DoUpdateTime();
            Assert.Equal("06", Fehlercode());
            Assert.False(tse.TSE_HasValidTime_Info);
            tse.Set_TSE_TA_PIN_AKTUELL = "98765";
            tse.DoUpdateTime();
            Assert.Equal("", tse.TSE_FehlerText);
            Assert.True(tse.TSE_HasValidTime_Info);
            Assert.True(tse.OK_Transaction_Start_Enabled);
        }

        [Fact]
        public void DoTransaction_StartUpdateFinishAreSignedInTurn()
        {
            Bereit();
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            Assert.Equal("", tse.TSE_FehlerText);
            // After a start, the store text carries the update marker that showUpdateRequired
            // adds.
            Assert.EndsWith(" (*)", tse.Read_WormStore_Text);
            string nummer = tse.TSE_TransaktionNumber_String;
            Assert.Equal(1UL, tse.TSE_TransaktionNumber);
            Assert.Equal(1UL, tse.TSE_SignatureCounter);
            string ersteSignatur = tse.TSE_Signature;

            tse.doTransaction(1, "Kassenbeleg-V1", "Beleg^2.50", nummer);
            Assert.Equal("2", tse.TSE_SignatureCounter_String);
            tse.doTransaction(2, "Kassenbeleg-V1", "Beleg^2.50^2.50:Bar", nummer);
            Assert.Equal("", tse.TSE_FehlerText);
            Assert.Equal(nummer, tse.TSE_TransaktionNumber_String);
            Assert.Equal(3UL, tse.TSE_SignatureCounter);
            Assert.Equal(64, Convert.FromBase64String(tse.TSE_Signature).Length);
            Assert.NotEqual(ersteSignatur, tse.TSE_Signature);
            // Rebuilds the signature from TSE_Signature_HEX by parsing two hex characters for each
            // byte: i = 0 reads characters 0 to 1 and i = 63 reads characters 126 to 127. The
            // result has to give the same Base64, so the hex string covers the same 64 bytes.
            Assert.Equal(tse.TSE_Signature, Convert.ToBase64String(Enumerable.Range(0, 64).Select(i => Convert.ToByte(tse.TSE_Signature_HEX.Substring(2 * i, 2), 16)).ToArray()));
            Assert.Equal(tse.TSE_SerialNumber_Info(), tse.TSE_SerialNumber_Response);
            Assert.Equal(tse.TSE_SerialNumber_Info_HEX(), tse.TSE_SerialNumber_Response_HEX);
            // TSE_TransaktionLogTime is expected to begin with today's local short date.
            Assert.StartsWith(DateTime.Now.ToShortDateString(), tse.TSE_TransaktionLogTime);
            long jetzt = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            // The raw log time has to lie within the five seconds before the test reads the clock.
            Assert.InRange((long)tse.response.LogTime(), jetzt - 5, jetzt);
            Assert.True(tse.TSE_TransaktionTime >= 0);
            Assert.Equal(3U, tse.TSE_Created_Signatures);
        }

        [Fact]
        public void DoTransaction_ErrorsAreReportedAs05()
        {
            tse.DoSetup();
            tse.DoSelfTest();
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            Assert.Equal("05", Fehlercode());
            tse.DoUpdateTime();
            tse.doTransaction(1, "Kassenbeleg-V1", "", "7");
            Assert.Equal("05", Fehlercode());
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            string nummer = tse.TSE_TransaktionNumber_String;
            tse.doTransaction(2, "Kassenbeleg-V1", "", nummer);
            Assert.Equal("", tse.TSE_FehlerText);
            tse.doTransaction(2, "Kassenbeleg-V1", "", nummer);
            Assert.Equal("05", Fehlercode());
            tse.doTransaction(3, "Kassenbeleg-V1", "", nummer);
            Assert.Equal("05", Fehlercode());
            // DoInit has to run again so the changed client id is used for the next start.
            tse.Client_ID_Kasse = "Unbekannt";
            tse.DoInit();
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            Assert.Equal("05", Fehlercode());
        }

        [Fact]
        public void ShowUpdateRequiredAndNotRequired_MarkTheStoreTextOnce()
        {
            tse.Read_WormStore_Text = "Speicher";
            tse.showUpdateRequired();
            tse.showUpdateRequired();
            Assert.Equal("Speicher (*)", tse.Read_WormStore_Text);
            Assert.False(tse.b_Display_Data_Enabled);
            tse.showUpdateNotRequired();
            Assert.Equal("Speicher", tse.Read_WormStore_Text);
            Assert.True(tse.b_Display_Data_Enabled);
        }

        [Fact]
        public void StartTransaktionTimer_StartsTheWatchThatTransaktionTimeReads()
        {
            // TSE_TransaktionTime reads the watch that this call starts. The test sleeps 50 ms but
            // only expects at least 40, which allows for timer slack.
            tse.Start_Transaktion_Timer();
            Thread.Sleep(50);
            Assert.True(tse.TSE_TransaktionTime >= 40);
        }

        [Fact]
        public void ModuleData_FollowsTheModule()
        {
            Bereit();
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            Assert.Equal(64, Convert.FromBase64String(tse.TSE_PublicKey).Length);
            // BitConverter.ToString gives uppercase hex pairs joined by dashes. Once the dashes
            // are removed it has to equal TSE_PublicKey_HEX for the same 64 bytes.
            Assert.Equal(BitConverter.ToString(Convert.FromBase64String(tse.TSE_PublicKey)).Replace("-", ""), tse.TSE_PublicKey_HEX);
            Assert.Equal(32, Convert.FromBase64String(tse.TSE_SerialNumber_Info()).Length);
            // 5 * 365 is 1825 days from now, shown as a local short date. Only the part before the
            // first comma is compared.
            Assert.Equal(DateTime.UtcNow.AddDays(5 * 365).ToLocalTime().ToShortDateString(), tse.TSE_ZertifikatAblaufdatum.Split(',')[0]);
            Assert.Equal("unixTime", tse.TSE_TimeFormat);
            Assert.NotEmpty(tse.TSE_SignatureAlgorithm);
            Assert.Equal(1U, tse.TSE_Created_Signatures);
            Assert.Equal("1", tse.TSE_Created_Signatures_String);
            uint verbleibend = tse.TSE_Remaining_Signatures;
            Assert.Equal(verbleibend.ToString(), tse.TSE_Remaining_Signatures_String);
            tse.doTransaction(1, "Kassenbeleg-V1", "", tse.TSE_TransaktionNumber_String);
            Assert.Equal(2U, tse.TSE_Created_Signatures);
            Assert.Equal(verbleibend - 1, tse.TSE_Remaining_Signatures);
            Assert.True(tse.TSE_Hardware_Version > 0 && tse.TSE_Software_Version > 0);
            Assert.NotEmpty(tse.TSE_Description);
            Assert.True(tse.TSE_Max_UpdateDelay > 0);
            // The next self test is due within 1 to 90000 seconds, which is 25 hours.
            Assert.InRange(tse.TSE_TimeUntilNextSelfTest, 1U, 25U * 3600);
            Assert.True(tse.TSE_IsDevelopmentFirmware);
            Assert.False(tse.TSE_IsDecommisioned);
            Assert.NotEmpty(tse.SBDLL_Version);
            // PEXDLL_Version is expected to be the version of the assembly that contains TSEVB.
            Assert.Equal(typeof(SBtoFENBENIX.TSEVB).Assembly.GetName().Version.ToString(), tse.PEXDLL_Version);
        }

        [Fact]
        public void SerialAndPublicKey_ComeFromTheCredentialSeed()
        {
            tse.DoSetup();
            string serial = tse.TSE_SerialNumber_Info_HEX(), key = tse.TSE_PublicKey;
            tse.doFactoryReset();
            tse.credentialSeed = Encoding.ASCII.GetBytes("ANDERER_SEED");
            tse.DoSetup();
            Assert.NotEqual(serial, tse.TSE_SerialNumber_Info_HEX());
            Assert.NotEqual(key, tse.TSE_PublicKey);
        }

        [Fact]
        public void HoleZertifikat_AfterSetupOnlyAndErrorTextReset()
        {
            Assert.Null(tse.TSE_Hole_Zertifikat());
            Assert.Equal("19", Fehlercode());
            tse.TSE_Reset_ErrorText();
            Assert.Equal("", tse.TSE_FehlerText);
            tse.DoSetup();
            Assert.Contains(tse.TSE_SerialNumber_Info_HEX(), tse.TSE_Hole_Zertifikat());
            Assert.Equal("", tse.TSE_FehlerText);
        }

        [Fact]
        public void Base64_EncodesUtf8AndDecodesBack()
        {
            Assert.Equal("R3LDvMOfZQ==", tse.PEXDLL_Base64Encode("Grüße"));
            Assert.Equal("Grüße", tse.PEXDLL_Base64Decode("R3LDvMOfZQ=="));
        }
    }
}
