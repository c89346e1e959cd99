/*
 * Sets up a new point-of-sale client on one shared TSEVB and then runs a single sale through it.
 * It first fills in the drive, client id and PINs, then calls DoInit, then DoSetup (only while the
 * module still allows setup), then DoSelfTest and DoUpdateTime. After that it sends a start, an
 * update and a finish for the sale. The number the start returns is passed to the update and the
 * finish so that all three belong to one transaction. Every step reports through TSE_FehlerText,
 * and the final prints read the module data from the last response and state.
 */
using System;
using SBtoFENBENIX;

namespace SBtoFENBENIXExample
{
    /// <summary>
    /// Plays the point-of-sale side: opens the TSE on drive E, sets it up, tests it, sets its
    /// time and signs one sale from start to finish, printing what TSEVB answers.
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// The one instance that every step uses. Step reads its error text right after each
        /// action, so the steps have to run one after another on this object.
        /// </summary>
        private static TSEVB tse = new TSEVB();

        /// <summary>
        /// Runs the action, then prints "OK" when TSE_FehlerText is empty and prints the error text
        /// otherwise. Step does not clear the text itself.
        /// </summary>
        private static void Step(string name, Action action)
        {
            action();
            Console.WriteLine(name + ": " + (tse.TSE_FehlerText == "" ? "OK" : tse.TSE_FehlerText));
        }

        public static void Main()
        {
            tse.SET_TSE_Drive = "E";
            tse.Client_ID_Kasse = "Kasse1";
            tse.Set_TSE_PUK = "123456";
            tse.Set_TSE_PIN = "12345";
            tse.Set_TSE_TA_PIN = "98765";
            tse.Set_TSE_TA_PIN_AKTUELL = "98765";

            // DoInit has to come first because it opens the module on the drive. The enable flags
            // read below reflect the state that DoInit found.
            Step("DoInit", tse.DoInit);
            // Setup is only offered on a module that has not been initialised. The tests show that
            // a second DoSetup is refused with code 02.
            if (tse.OK_Setup_Enabled)
            {
                Step("DoSetup", tse.DoSetup);
            }
            Step("DoSelfTest", tse.DoSelfTest);
            Step("DoUpdateTime", tse.DoUpdateTime);
            // This prints true only after setup, self test and time have all succeeded. The time
            // is the last of the three.
            Console.WriteLine("OK_Transaction_Start_Enabled: " + tse.OK_Transaction_Start_Enabled);
            Console.WriteLine("OK_SetTime_Enabled: " + tse.OK_SetTime_Enabled + ", OK_Decommission_Enabled: " + tse.OK_Decommission_Enabled);

            // The start passes empty data and an empty transaction number. The number the module
            // assigns is read right after, before the next call replaces the response.
            Step("Start", () => tse.doTransaction(0, "Kassenbeleg-V1", "", ""));
            string number = tse.TSE_TransaktionNumber_String;
            // The update and the finish reuse the captured number. A number the module does not
            // know is reported as code 05.
            Step("Update", () => tse.doTransaction(1, "Kassenbeleg-V1", "Beleg^2.50_0.00_0.00_0.00_0.00", number));
            Step("Finish", () => tse.doTransaction(2, "Kassenbeleg-V1", "Beleg^2.50_0.00_0.00_0.00_0.00^2.50:Bar", number));

            // These getters show the response to the finish, the last signed step. In the tests,
            // one start, one update and one finish give signature counter 3.
            Console.WriteLine("Transaktion: " + tse.TSE_TransaktionNumber + ", Signaturzaehler: " + tse.TSE_SignatureCounter);
            Console.WriteLine("Signatur: " + tse.TSE_Signature);
            Console.WriteLine("Logzeit: " + tse.TSE_TransaktionLogTime + " (" + tse.TSE_TimeFormat + "), Dauer: " + tse.TSE_TransaktionTime + " ms");
            Console.WriteLine("Seriennummer: " + tse.TSE_SerialNumber_Info_HEX());
            Console.WriteLine("Public Key: " + tse.TSE_PublicKey);
            Console.WriteLine("Zertifikat gueltig bis: " + tse.TSE_ZertifikatAblaufdatum + ", Algorithmus: " + tse.TSE_SignatureAlgorithm);
            Console.WriteLine("Signaturen: " + tse.TSE_Created_Signatures + " erstellt, " + tse.TSE_Remaining_Signatures + " uebrig");
            Console.WriteLine("Beschreibung: " + tse.TSE_Description + ", Hardware " + tse.TSE_Hardware_Version + ", Software " + tse.TSE_Software_Version);
            Console.WriteLine("Selbsttest bestanden: " + tse.TSE_HasPassedSelftest_Info + ", naechster in " + tse.TSE_TimeUntilNextSelfTest + " s, Zeit gueltig: " + tse.TSE_HasValidTime_Info);
            Console.WriteLine("Bibliotheken: " + tse.SBDLL_Version + ", " + tse.PEXDLL_Version);
        }
    }
}
