/*
 * Checks the admin side of TSEVB on a module that is set up or fully ready: changing the PIN and
 * PUK and the retry counts, unblocking with the PUK, and registering and listing clients. It also
 * checks decommissioning, TAR export, deleting data, factory reset and closing a client's open
 * transactions. Each test reads the error code before the first ';' and then the module state that
 * the action should have changed. A few tests call myWorm directly, to start a transaction for a
 * second client, to stop an export from its callback, or to install firmware. Each test relies on
 * the reset module and the PINs that the base class sets.
 */
using System;
using System.IO;
using System.Text;
using TSEDLLAccess;
using Xunit;

namespace SBtoFENBENIXTests
{
    /// <summary>
    /// PIN and PUK, clients, decommissioning, export, deletion, factory reset and orphaned
    /// transactions through TSEVB, and the store and firmware calls of WormAccess.
    /// </summary>
    public class VerwaltungTests : NeueTse
    {
        [Fact]
        public void DoNewPuk_NeedsTheCurrentPukAndReportsRetries()
        {
            tse.DoSetup();
            tse.Set_TSE_PUK_AKTUELL = "654321";
            tse.Set_TSE_PUK_SET_NEU = "111111";
            tse.DoNewPuk();
            Assert.Equal("11", Fehlercode());
            Assert.Contains("Remaining Retries: 2", tse.TSE_FehlerText);
            tse.Set_TSE_PUK_AKTUELL = "123456";
            tse.Set_TSE_PUK_SET_NEU = "1111";
            tse.DoNewPuk();
            Assert.Equal("11", Fehlercode());
            tse.Set_TSE_PUK_SET_NEU = "111111";
            tse.DoNewPuk();
            Assert.Equal("", tse.TSE_FehlerText);
            Assert.Equal("3", tse.TSE_Puk_Retries_Left);
            tse.DoNewPuk();
            Assert.Equal("11", Fehlercode());
        }

        [Fact]
        public void DoNewPin_LogsInWithTheCurrentPinAndSetsTheNewOne()
        {
            tse.DoSetup();
            tse.Set_TSE_PIN_AKTUELL = "00000";
            tse.Set_TSE_PIN_SET_NEU = "54321";
            tse.DoNewPin();
            Assert.Equal("12a", Fehlercode());
            tse.Set_TSE_PIN_AKTUELL = "12345";
            tse.Set_TSE_PIN_SET_NEU = "543";
            tse.DoNewPin();
            Assert.Equal("12b", Fehlercode());
            Assert.Equal("3", tse.TSE_Pin_Retries_Left);
            tse.Set_TSE_PIN_SET_NEU = "54321";
            tse.DoNewPin();
            Assert.Equal("", tse.TSE_FehlerText);
            tse.DoRegisterClient("Kasse2");
            Assert.Equal("16", Fehlercode());
            tse.Set_TSE_PIN_AKTUELL = "54321";
            tse.DoRegisterClient("Kasse2");
            Assert.Equal("", tse.TSE_FehlerText);
        }

        [Fact]
        public void DoResetPin_UnblocksTheAdminWithThePuk()
        {
            tse.DoSetup();
            tse.Set_TSE_PIN_AKTUELL = "00000";
            // Four wrong logins use up the admin retries. After that even the right PIN is refused
            // with 12a.
            for (int i = 0; i < 4; i++)
            {
                tse.DoNewPin();
            }
            Assert.Contains("Remaining Retries: 0", tse.TSE_FehlerText);
            tse.Set_TSE_PIN_AKTUELL = "12345";
            tse.DoNewPin();
            Assert.Equal("12a", Fehlercode());

            tse.Set_TSE_PUK_AKTUELL = "000000";
            tse.Set_TSE_PIN_SET_NEU = "22222";
            // A wrong PUK gives 15. The right PUK sets PIN_SET_NEU as the admin PIN and shows 3
            // PUK retries. A login with that new PIN then restores 3 PIN retries.
            tse.DoResetPin();
            Assert.Equal("15", Fehlercode());
            tse.Set_TSE_PUK_AKTUELL = "123456";
            tse.DoResetPin();
            Assert.Equal("", tse.TSE_FehlerText);
            Assert.Equal("3", tse.TSE_Puk_Retries_Left);
            tse.Set_TSE_PIN_AKTUELL = "22222";
            tse.doListClients();
            Assert.Equal("", tse.TSE_FehlerText);
            Assert.Equal("3", tse.TSE_Pin_Retries_Left);
        }

        [Fact]
        public void Clients_RegisterListAndDeregister()
        {
            tse.DoSetup();
            tse.DoRegisterClient("Kasse2");
            // This id is 30 characters long and is accepted.
            tse.DoRegisterClient("Kasse-mit-dreissig-Zeichen-123");
            Assert.Equal("", tse.TSE_FehlerText);
            tse.doListClients();
            // Index 16 gives the number of listed clients rather than an id.
            Assert.Equal("3", tse.PEXDLL_Hole_alle_Client_IDs(16));
            Assert.Equal("Kasse1", tse.PEXDLL_Hole_alle_Client_IDs(0));
            Assert.Equal("Kasse2", tse.PEXDLL_Hole_alle_Client_IDs(1));
            Assert.Equal("Kasse-mit-dreissig-Zeichen-123", tse.PEXDLL_Hole_alle_Client_IDs(2));
            // Registering the same client twice gives 16. Deregistering a client that is already
            // gone gives 17.
            tse.DoRegisterClient("Kasse2");
            Assert.Equal("16", Fehlercode());

            tse.DoDeRegisterClient("Kasse2");
            Assert.Equal("", tse.TSE_FehlerText);
            tse.DoDeRegisterClient("Kasse2");
            Assert.Equal("17", Fehlercode());
            tse.doListClients();
            Assert.Equal("2", tse.PEXDLL_Hole_alle_Client_IDs(16));
            // Once the middle client is removed, the later client moves up to index 1.
            Assert.Equal("Kasse-mit-dreissig-Zeichen-123", tse.PEXDLL_Hole_alle_Client_IDs(1));

            tse.Set_TSE_PIN_AKTUELL = "00000";
            tse.doListClients();
            // With a wrong PIN, listing fails with 14 and deregistering fails with 17.
            Assert.Equal("14", Fehlercode());
            tse.DoDeRegisterClient("Kasse1");
            Assert.Equal("17", Fehlercode());
        }

        [Fact]
        public void DoDecommission_LeavesTheModuleReadOnly()
        {
            Bereit();
            tse.Set_TSE_PIN_AKTUELL = "00000";
            tse.doDecommission();
            Assert.Equal("08", Fehlercode());
            Assert.False(tse.TSE_IsDecommisioned);
            tse.Set_TSE_PIN_AKTUELL = "12345";
            tse.doDecommission();
            Assert.Equal("", tse.TSE_FehlerText);
            Assert.True(tse.TSE_IsDecommisioned);
            Assert.False(tse.OK_Transaction_Start_Enabled);
            Assert.False(tse.OK_SetTime_Enabled);
            Assert.True(tse.OK_ExportTar_Enabled);
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            Assert.Equal("05", Fehlercode());
            tse.DoUpdateTime();
            Assert.Equal("06", Fehlercode());
            Assert.NotEmpty(tse.TSE_SerialNumber_Info());
        }

        [Fact]
        public void DoTARExport_WritesTheStoredEntries()
        {
            Bereit();
            tse.doTransaction(0, "Kassenbeleg-V1", new string('x', 700), "");
            tse.doTransaction(2, "Kassenbeleg-V1", "Beleg^2.50", tse.TSE_TransaktionNumber_String);
            string pfad = Path.GetTempFileName();
            tse.SET_TAR_ExportPfad = pfad;
            tse.doTARExport();
            Assert.Equal("", tse.TSE_FehlerText);
            byte[] export = File.ReadAllBytes(pfad);
            File.Delete(pfad);
            Assert.Equal((ulong)export.Length, tse.TSE_TAR_ExportSize);
            Assert.Equal(tse.TSE_TAR_ExportSize, tse.TSE_TAR_ExportedSize);
            Assert.Equal(tse.TSE_TAR_ExportSize_String, tse.TSE_TAR_ExportedSize_String);
            Assert.Contains("Beleg^2.50", Encoding.ASCII.GetString(export));
            Assert.Contains(new string('x', 700), Encoding.ASCII.GetString(export));

            // The temporary path is a file, so no directory can exist under it. The export fails
            // with 09.
            tse.SET_TAR_ExportPfad = Path.Combine(pfad, "fehlt", "export.tar");
            tse.doTARExport();
            Assert.Equal("09", Fehlercode());
        }

        [Fact]
        public void ExportTar_CallbackAnswerStopsTheExport()
        {
            Bereit();
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            int aufrufe = 0;
            Assert.Throws<Exception>(() => tse.myWorm.exportTar((chunk, length, data) => ++aufrufe));
            Assert.Equal(1, aufrufe);
        }

        [Fact]
        public void DoDeleteTSEData_EmptiesTheStore()
        {
            Bereit();
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            tse.Set_TSE_PIN_AKTUELL = "00000";
            tse.doDeleteTSEData();
            Assert.Equal("13", Fehlercode());
            tse.Set_TSE_PIN_AKTUELL = "12345";
            tse.doDeleteTSEData();
            Assert.Equal("", tse.TSE_FehlerText);
            string pfad = Path.GetTempFileName();
            tse.SET_TAR_ExportPfad = pfad;
            tse.doTARExport();
            Assert.Equal(0L, new FileInfo(pfad).Length);
            File.Delete(pfad);
            Assert.Equal(0UL, tse.TSE_TAR_ExportSize);
            Assert.Empty(tse.myWorm.exportWormStore());
        }

        [Fact]
        public void DoFactoryReset_AsksForSetupAgain()
        {
            Bereit();
            tse.doFactoryReset();
            Assert.Equal("", tse.TSE_FehlerText);
            Assert.True(tse.OK_Setup_Enabled);
            Assert.False(tse.TSE_HasValidTime_Info);
            Assert.Equal(0U, tse.TSE_Created_Signatures);
            tse.DoSetup();
            Assert.Equal("", tse.TSE_FehlerText);
        }

        [Fact]
        public void DoCloseOpenTransactions_FinishesOnlyThisClientsOpenTransactions()
        {
            Bereit();
            tse.DoRegisterClient("Kasse2");
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            ulong erste = tse.TSE_TransaktionNumber;
            tse.myWorm.TransactionStart("Kasse2", new byte[0], "Kassenbeleg-V1");
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            tse.doTransaction(2, "Kassenbeleg-V1", "", tse.TSE_TransaktionNumber_String);

            Assert.Equal(2, tse.doCloseOpenTransactions());
            Assert.Equal("", tse.TSE_FehlerText);
            // The call with 62 returns the count. The other calls take a row and a column, so row
            // 0 column 0 is transaction 1, and row 1 gives transaction 3.
            Assert.Equal("2", tse.PEXDLL_Hole_verwaiste_Transaktionen(62, 0));
            Assert.Equal(erste.ToString(), tse.PEXDLL_Hole_verwaiste_Transaktionen(0, 0));
            Assert.Equal(erste.ToString(), tse.PEXDLL_Hole_verwaiste_Transaktionen(0, 1));
            Assert.Equal("3", tse.PEXDLL_Hole_verwaiste_Transaktionen(1, 0));
            // The test expects row 1's counter to equal the counter in the last response, so the
            // closing of transaction 3 is the last signed step.
            Assert.Equal(tse.TSE_SignatureCounter_String, tse.PEXDLL_Hole_verwaiste_Transaktionen(1, 2));
            Assert.Equal(tse.TSE_SerialNumber_Info_HEX(), tse.PEXDLL_Hole_verwaiste_Transaktionen(1, 4));
            ulong[] offen = tse.myWorm.ReadListStartedTransactions("Kasse2", 0);
            // The list for Kasse2 starts with its only open number, 2, and then a 0. Because every
            // open transaction was already closed, the second call closes none.
            Assert.Equal(new ulong[] { 2, 0 }, new[] { offen[0], offen[1] });
            Assert.Equal(0, tse.doCloseOpenTransactions());
        }

        [Fact]
        public void ExportWormStore_OneEntryPerSignedMessage()
        {
            Assert.Empty(tse.myWorm.exportWormStore());
            Bereit();
            tse.doTransaction(0, "Kassenbeleg-V1", "", "");
            tse.doTransaction(1, "Kassenbeleg-V1", "", tse.TSE_TransaktionNumber_String);
            tse.doTransaction(2, "Kassenbeleg-V1", "", tse.TSE_TransaktionNumber_String);
            Assert.Equal(3, tse.myWorm.exportWormStore().Count);
        }

        [Fact]
        public void TseFirmwareUpdate_TakesAnImageAndRefusesNone()
        {
            uint version = tse.TSE_Software_Version;
            tse.myWorm.TseFirmwareUpdate(new byte[] { 1, 2, 3 });
            Assert.Equal(version + 1, tse.TSE_Software_Version);
            Assert.Throws<Exception>(() => tse.myWorm.TseFirmwareUpdate(null));
        }
    }
}
