/*
 * Holds one native response object that the module's transaction start, update and finish calls
 * fill through ptr. The getters read the transaction number, signature counter and log time
 * directly. They copy the signature and serial number into managed arrays through WormInfo.Bytes.
 * Each getter shows what the last call that used ptr wrote. In the tests the log time is in Unix
 * seconds and the signature is 64 bytes. The native object is freed only when the garbage
 * collector finalises the wrapper.
 */
using System;
using System.Runtime.InteropServices;

namespace TSEDLLAccess
{
    /// <summary>
    /// What the module answers to a transaction start, update or finish: ptr is the native
    /// response that those calls fill, and the getters read it.
    /// </summary>
    public class WormTransactionResponse
    {
        /// <summary>
        /// This is public so the caller can pass it to the native transaction calls as the object
        /// they fill. It must stay valid until the finalizer frees it.
        /// </summary>
        public IntPtr ptr;

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr worm_transaction_response_new(IntPtr context);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern void worm_transaction_response_free(IntPtr response);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt64 worm_transaction_response_transactionNumber(IntPtr response);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt64 worm_transaction_response_signatureCounter(IntPtr response);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt64 worm_transaction_response_logTime(IntPtr response);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern void worm_transaction_response_signature(IntPtr response, out IntPtr signature, out UInt64 signatureLength);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern void worm_transaction_response_serialNumber(IntPtr response, out IntPtr serialNumber, out UInt64 serialNumberLength);

        public WormTransactionResponse(IntPtr context)
        {
            // The response is created on the module context and holds no transaction until a
            // start, update or finish has filled it.
            ptr = worm_transaction_response_new(context);
        }

        ~WormTransactionResponse()
        {
            // This is the only place the native response is freed. That happens when the garbage
            // collector finalises the wrapper.
            worm_transaction_response_free(ptr);
        }

        /// <summary>
        /// The transaction number stays the same across the start, update and finish of one
        /// transaction. The signature counter goes up by one with each of those steps, for example
        /// 1, 2, 3.
        /// </summary>
        public UInt64 TransactionNumber() { return worm_transaction_response_transactionNumber(ptr); }
        public UInt64 SignatureCounter() { return worm_transaction_response_signatureCounter(ptr); }
        /// <summary>
        /// In the tests this is Unix time in seconds and falls within five seconds of the current
        /// UTC time.
        /// </summary>
        public UInt64 LogTime() { return worm_transaction_response_logTime(ptr); }

        /// <summary>
        /// This is a copy of the signature block. The tests see 64 bytes, which TSEVB shows as
        /// Base64 and as hex.
        /// </summary>
        public byte[] Signature()
        {
            IntPtr data;
            UInt64 length;
            worm_transaction_response_signature(ptr, out data, out length);
            return WormInfo.Bytes(data, length);
        }

        public byte[] SerialNumber()
        {
            IntPtr data;
            UInt64 length;
            worm_transaction_response_serialNumber(ptr, out data, out length);
            return WormInfo.Bytes(data, length);
        }
    }
}
