using System;
using SBtoFENBENIX;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SBtoFENBENIXTests
{
    /// <summary>
    /// The stand-in is one module per process, so every test opens it on drive E and resets it
    /// to a new module first, as the point-of-sale side would find a new TSE.
    /// </summary>
    public abstract class NeueTse : IDisposable
    {
        protected readonly TSEVB tse = new TSEVB();

        protected NeueTse()
        {
            tse.SET_TSE_Drive = "E";
            tse.Client_ID_Kasse = "Kasse1";
            tse.DoInit();
            tse.doFactoryReset();
            Assert.Equal("", tse.TSE_FehlerText);
            tse.Set_TSE_PUK = "123456";
            tse.Set_TSE_PIN = "12345";
            tse.Set_TSE_TA_PIN = "98765";
            tse.Set_TSE_PIN_AKTUELL = "12345";
            tse.Set_TSE_TA_PIN_AKTUELL = "98765";
        }

        /// <summary>
        /// Setup, self test and time, after which transactions are allowed.
        /// </summary>
        protected void Bereit()
        {
            tse.DoSetup();
            tse.DoSelfTest();
            tse.DoUpdateTime();
            Assert.Equal("", tse.TSE_FehlerText);
            Assert.True(tse.OK_Transaction_Start_Enabled);
        }

        protected string Fehlercode()
        {
            return tse.TSE_FehlerText.Split(';')[0];
        }

        public void Dispose()
        {
            tse.myWorm?.Dispose();
        }
    }
}
