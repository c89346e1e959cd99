/*
 * Wraps a native TSE library behind one disposable object: the constructor opens a native context
 * for a drive, and every instance method passes that context to a native call and turns any
 * non-zero status into an exception. Static methods read library-wide strings and need no context.
 * A WormInfo object shares the same context and is refreshed on demand. Transaction calls hand a
 * native response buffer, owned by a WormTransactionResponse, to be filled in. Dispose or the
 * finalizer releases the context once, after which the handle is zero.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace TSEDLLAccess
{
    public class WormAccess : IDisposable
    {
        /// <summary>
        /// Native handle filled by worm_init. It is internal so other types in this assembly can
        /// use the same session, and it is set to IntPtr.Zero once released.
        /// </summary>
        internal IntPtr worm_context;
        /// <summary>
        /// Built once in the constructor around the same context and refreshed on each Info() call.
        /// It is cleared only on an explicit Dispose.
        /// </summary>
        private WormInfo info;

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        private static extern int worm_init(out IntPtr worm_context, [MarshalAs(UnmanagedType.LPStr)] string mountPoint);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_cleanup(IntPtr worm_context);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr worm_getVersion();

        /// <summary>
        /// The numeric values are passed straight to the native login, PIN-change and unblock calls
        /// as ints, so they must match what the library expects.
        /// </summary>
        public enum WormUserId
        {
            Unauthenticated = 0,
            Admin = 1,
            TimeAdmin = 2
        }

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_user_login(IntPtr worm_context, WormUserId id, byte[] pin, int pinLength, out int remainingRetries);


        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        private static extern int worm_transaction_start(IntPtr context, string clientId, byte[] processData, UInt64 processDataLength, string processType, IntPtr response);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        private static extern int worm_transaction_update(IntPtr context, string clientId, UInt64 transactionNumber, byte[] processData, UInt64 processDataLength, string processType, IntPtr response);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        private static extern int worm_transaction_finish(IntPtr context, string clientId, UInt64 transactionNumber, byte[] processData, UInt64 processDataLength, string processType, IntPtr response);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_tse_factoryReset(IntPtr context);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        private static extern int worm_tse_setup(IntPtr context, byte[] credentialSeed, int credentialSeedLength,
            byte[] adminPuk, int adminPukLength,
            byte[] adminPin, int adminPinLength,
            byte[] timeAdminPin, int timeAdminPinLength,
            string clientId);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_tse_decommission(IntPtr context);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi)]
        private static extern int worm_tse_runSelfTest(IntPtr context, string clientId);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_export_tar(IntPtr context, WormExportTarCallback callback, IntPtr callbackData);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_getLogMessageCertificate(IntPtr worm_context, IntPtr certificate, ref int certificateLength);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr worm_logTimeFormat();

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr worm_signatureAlgorithm();

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_tse_updateTime(IntPtr worm_context, ulong timestamp);


        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_tse_firmwareUpdate(IntPtr worm_context, byte[] firmwareData);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_user_change_puk(IntPtr worm_context, byte[] puk, int pukLength, byte[] newPuk, int newPukLength, out int remainingRetries);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_user_change_pin(IntPtr worm_context, WormUserId User_ID, byte[] pin, int pinLength, byte[] newPin, int newPinLength, out int remainingRetries);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_export_deleteStoredData(IntPtr worm_context);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_tse_listRegisteredClients(IntPtr worm_context, int toSkip, [Out] byte[] clients);


        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_user_unblock(IntPtr worm_context, WormUserId User_ID, byte[] puk, int pukLength, byte[] newPin, int newPinLength, out int remainingRetries);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_tse_registerClient(IntPtr worm_context, string id);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_tse_deregisterClient(IntPtr worm_context, string id);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_transaction_listStartedTransactions(IntPtr worm_context, string ClientID, int toSkip, UInt64[] transactionNumbers, int transactionNumbersLength, out int storedTransactionNumbers);

        /// <summary>
        /// Guards Dispose so a second call, or the finalizer after a manual Dispose, does not
        /// release the native context twice.
        /// </summary>
        private bool alreadyDisposed = false;

        /// <summary>
        /// The layout mirrors the 500-byte block read by List_Registered_Clients: a 4-byte count
        /// followed by 496 bytes of client IDs.
        /// </summary>
        public struct Clients
        {
            public int amount;

            /// <summary>
            /// SizeConst fixes the inline array at 496 elements, matching the byte count copied in
            /// List_Registered_Clients.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 496)]
            public char[] clientIds;
        }

        /// <summary>
        /// The drive letter becomes a mount string such as 'E' -&gt; "E:". The info object is only
        /// built after worm_init succeeds, so it never holds a context that failed to open.
        /// </summary>
        public WormAccess(char driveletter)
        {
            string drivestring = driveletter.ToString() + ':';
            int status = worm_init(out worm_context, drivestring);
            if (status != 0)
            {
                throw new Exception("Failed to initialize: " + status);
            }
            info = new WormInfo(worm_context);
        }

        /// <summary>
        /// Returns the same WormInfo instance each time, refreshed first, so earlier references
        /// also see the new values.
        /// </summary>
        public WormInfo Info()
        {
            info.Refresh();
            return info;
        }

        /// <summary>
        /// The returned pointer is copied into a managed string as ANSI. No context is needed, so
        /// this works before any WormAccess exists.
        /// </summary>
        public static string Version()
        {
            return Marshal.PtrToStringAnsi(worm_getVersion());
        }

        public void TseFactoryReset()
        {
            int status = worm_tse_factoryReset(worm_context);
            if (status != 0)
            {
                throw new Exception("Failed to reset, error: " + status);
            }
        }

        /// <summary>
        /// Each length is read from its array before the native call, so passing a null array
        /// throws NullReferenceException here rather than reaching the library.
        /// </summary>
        public void TseSetup(byte[] credentialSeed, byte[] adminPuk, byte[] adminPin, byte[] timeAdminPin, string clientId)
        {
            int status = worm_tse_setup(worm_context, credentialSeed, credentialSeed.Length, adminPuk, adminPuk.Length, adminPin, adminPin.Length, timeAdminPin, timeAdminPin.Length, clientId);
            if (status != 0)
            {
                throw new Exception("Failed to setup, error: " + status);
            }
        }

        public void TseFirmwareUpdate(byte[] firmwareData)
        {
            int status = worm_tse_firmwareUpdate(worm_context, firmwareData);
            if (status != 0)
            {
                throw new Exception("Failed to update firmware, error: " + status);
            }
        }

        public void TseRunSelfTest(string clientId)
        {
            int status = worm_tse_runSelfTest(worm_context, clientId);
            if (status != 0)
            {
                throw new Exception("Failed to run self test, error: " + status);
            }
        }

        public void TseDecommission()
        {
            int status = worm_tse_decommission(worm_context);
            if (status != 0)
            {
                throw new Exception("Failed to decommission, error: " + status);
            }
        }

        /// <summary>
        /// Walks the store as a linked chain: it starts from WormEntry.first and follows next()
        /// until it returns null. An empty store yields an empty list, and every entry is held in
        /// memory at once.
        /// </summary>
        public List<WormEntry> exportWormStore()
        {
            List<WormEntry> entries = new List<WormEntry>();
            WormEntry current = WormEntry.first(this);
            while (current != null)
            {
                entries.Add(current);
                current = current.next();
            }
            return entries;
        }

        /// <summary>
        /// Cdecl matches the library's calling convention. The callback's int return value goes
        /// back to the native side.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate int WormExportTarCallback(IntPtr chunk, uint chunkLength, IntPtr callbackData);

        /// <summary>
        /// The callback receives each chunk as a native pointer plus length, and its callbackData
        /// argument is always IntPtr.Zero here. The delegate stays reachable only for the duration
        /// of this call.
        /// </summary>
        public void exportTar(WormExportTarCallback callback)
        {
            int status = worm_export_tar(worm_context, callback, IntPtr.Zero);
            if (status != 0)
            {
                throw new Exception("Failed to export, error: " + status);
            }
        }

        /// <summary>
        /// Uses a two-call size query. The first call passes a null buffer so the library only
        /// reports the length, and the second call fills a buffer of exactly that size. For
        /// example, a reported length of 1200 allocates 1200 bytes, copies them out and decodes
        /// them as ASCII.
        /// </summary>
        public string getLogMessageCertificate()
        {
            int lengthOfBuffer = 0;
            int status = worm_getLogMessageCertificate(worm_context, IntPtr.Zero, ref lengthOfBuffer);
            if (status != 0)
            {
                throw new Exception("Failed to get certificate (1), error: " + status + ".");
            }
            // Marshal.SizeOf(byte) is 1, so the allocation equals lengthOfBuffer bytes. The memory
            // is unmanaged and must be freed on both the error path and the success path.
            IntPtr bufferPtr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(byte)) * lengthOfBuffer);
            status = worm_getLogMessageCertificate(worm_context, bufferPtr, ref lengthOfBuffer);
            if (status != 0)
            {
                Marshal.FreeHGlobal(bufferPtr);
                throw new Exception("Failed to get certificate (2), error: " + status + ".");
            }
            byte[] buffer = new byte[lengthOfBuffer];
            Marshal.Copy(bufferPtr, buffer, 0, lengthOfBuffer);
            Marshal.FreeHGlobal(bufferPtr);
            return Encoding.ASCII.GetString(buffer);
        }

        /// <summary>
        /// Remaining retries come back either way: on failure inside the exception message, on
        /// success as the return value.
        /// </summary>
        public int Login(WormUserId id, byte[] PIN)
        {
            int retries;
            int ret = worm_user_login(worm_context, id, PIN, PIN.Length, out retries);
            if (ret != 0)
            {
                throw new Exception("Failed to log in, error: " + ret + ". Remaining Retries: " + retries);
            }
            return retries;
        }

        /// <summary>
        /// Calls the same native time update as UpdateTime. The two differ only in the exception
        /// text.
        /// </summary>
        public void SetTime(ulong timestamp)
        {
            int status = worm_tse_updateTime(worm_context, timestamp);
            if (status != 0)
            {
                throw new Exception("Failed to set time, error: " + status);
            }
        }

        /// <summary>
        /// The response object is created first so its native buffer pointer can be filled by the
        /// library. On success the caller gets that filled object.
        /// </summary>
        public WormTransactionResponse TransactionStart(string clientId, byte[] processData, string processType)
        {
            WormTransactionResponse trsp = new WormTransactionResponse(worm_context);
            int status = worm_transaction_start(worm_context, clientId, processData, (ulong)processData.Length, processType, trsp.ptr);
            if (status != 0)
            {
                throw new Exception("Failed to start transaction, error: " + status);
            }
            return trsp;
        }

        /// <summary>
        /// Works like TransactionStart but also passes the transaction number that identifies which
        /// started transaction to extend.
        /// </summary>
        public WormTransactionResponse TransactionUpdate(string clientId, UInt64 transactionNumber, byte[] processData, string processType)
        {
            WormTransactionResponse trsp = new WormTransactionResponse(worm_context);
            int status = worm_transaction_update(worm_context, clientId, transactionNumber, processData, (ulong)processData.Length, processType, trsp.ptr);
            if (status != 0)
            {
                throw new Exception("Failed to update transaction, error: " + status);
            }
            return trsp;
        }

        /// <summary>
        /// Works like TransactionUpdate, sending the same number and data shape to the native
        /// finish call.
        /// </summary>
        public WormTransactionResponse TransactionFinish(string clientId, UInt64 transactionNumber, byte[] processData, string processType)
        {
            WormTransactionResponse trsp = new WormTransactionResponse(worm_context);
            int status = worm_transaction_finish(worm_context, clientId, transactionNumber, processData, (ulong)processData.Length, processType, trsp.ptr);
            if (status != 0)
            {
                throw new Exception("Failed to finish transaction, error: " + status);
            }
            return trsp;
        }

        /// <summary>
        /// Library-level strings, copied from native ANSI pointers and needing no open context.
        /// </summary>
        public static string LogTimeFormat()
        {
            return Marshal.PtrToStringAnsi(worm_logTimeFormat());
        }

        public static string SignatureAlg()
        {
            return Marshal.PtrToStringAnsi(worm_signatureAlgorithm());
        }

        /// <summary>
        /// Same native call and behaviour as SetTime, with a different failure message.
        /// </summary>
        public void UpdateTime(UInt64 timestamp)
        {
            int status = worm_tse_updateTime(worm_context, timestamp);
            if (status != 0)
            {
                throw new Exception("Failed to update time, error: " + status);
            }
        }

        /// <summary>
        /// Like Login, this reports remaining retries in the exception on failure and returns them
        /// on success.
        /// </summary>
        public int Change_Puk(byte[] puk, byte[] newPuk)
        {
            int retries;
            int ret = worm_user_change_puk(worm_context, puk, puk.Length, newPuk, newPuk.Length, out retries);
            if (ret != 0)
            {
                throw new Exception("Failed to change Puk, error: " + ret + ". Remaining Retries: " + retries);
            }
            return retries;
        }

        /// <summary>
        /// The user id selects whose PIN is changed. The lengths come from the arrays, so null
        /// arrays fail before the native call.
        /// </summary>
        public int Change_Pin(WormUserId UserID, byte[] pin, byte[] newPin)
        {
            int retries;
            int ret = worm_user_change_pin(worm_context, UserID, pin, pin.Length, newPin, newPin.Length, out retries);
            if (ret != 0)
            {
                throw new Exception("Failed to change Pin, error: " + ret + ". Remaining Retries: " + retries);
            }
            return retries;
        }

        /// <summary>
        /// Takes the PUK and a new PIN for the chosen user. The failure text says "reset Pin"
        /// although the native call is the unblock operation.
        /// </summary>
        public int Unblock_User(WormUserId UserID, byte[] puk, byte[] newPin)
        {
            int retries;
            int ret = worm_user_unblock(worm_context, UserID, puk, puk.Length, newPin, newPin.Length, out retries);
            if (ret != 0)
            {
                throw new Exception("Failed to reset Pin, error: " + ret + ". Remaining Retries: " + retries);
            }
            return retries;
        }

        public void Delete_Exported_TSE_Data()
        {
            int status = worm_export_deleteStoredData(worm_context);
            if (status != 0)
            {
                throw new Exception("Failed to delete exported TSE Data, error: " + status);
            }
        }

        /// <summary>
        /// The out struct is filled from the block before the status is checked, so its fields are
        /// assigned even when the method then throws.
        /// </summary>
        public void List_Registered_Clients(out Clients clients)
        {
            // The block is read as bytes and copied into the struct by hand, because Mono's
            // marshaller ends a char array at its first zero byte and so drops every ID after it.
            byte[] block = new byte[4 + 496];
            // Skip count 0 asks for the list from its first entry. The byte array is marked [Out]
            // so the native writes are copied back.
            int ret = worm_tse_listRegisteredClients(worm_context, 0, block);
            // BitConverter reads the count in the machine's byte order from bytes 0 to 3.
            clients.amount = BitConverter.ToInt32(block, 0);
            // Each of the 496 ID bytes becomes one char, zero bytes included, so separators
            // between IDs are kept.
            clients.clientIds = Encoding.ASCII.GetChars(block, 4, 496);
            if (ret != 0)
            {
                throw new Exception("Failed to list registered clients, error: " + ret);
            }
        }

        public void Register_Client(string id)
        {
            int ret = worm_tse_registerClient(worm_context, id);
            if (ret != 0)
            {
                throw new Exception("Failed to register Client, error: " + ret);
            }
        }

        public void DeRegister_Client(string id)
        {
            int ret = worm_tse_deregisterClient(worm_context, id);
            if (ret != 0)
            {
                throw new Exception("Failed to deregister Client, error: " + ret);
            }
        }

        #region  Support Functions

        /// <summary>
        /// Fills a fixed 62-slot array, and toSkip lets a caller page past earlier entries. The
        /// count the library reports in storedTransactionNumbers is not returned, so the caller
        /// always receives all 62 slots.
        /// </summary>
        public UInt64[] ReadListStartedTransactions(string ClientID, int toSkip)
        {
            UInt64[] transactionNumbers = new UInt64[62];
            int status, storedTransactionNumbers;
            status = worm_transaction_listStartedTransactions(worm_context, ClientID, toSkip, transactionNumbers, 62, out storedTransactionNumbers);

            if (status != 0)
            {
                throw new Exception("Failed to read open transactions, error: " + status);
            }
            return transactionNumbers;
        }

        #endregion

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_keepalive_configure(IntPtr worm_context, int intervalInSeconds);

        /// <summary>
        /// The interval in seconds is passed unchanged to the native keepalive setup, and a
        /// non-zero status throws.
        /// </summary>
        public void Keepalive_TSE(int intervalInSeconds)
        {
            int status = worm_keepalive_configure(worm_context, intervalInSeconds);
            if (status != 0)
            {
                throw new Exception("Failed to configure TSE-keepalive mechanism, error: " + status);
            }
        }

        /// <summary>
        /// In this standard dispose pattern, the managed reference is dropped only when called from
        /// Dispose(true). The native context is released on both paths because the finalizer must
        /// free it too. Zeroing the handle and setting the flag make later calls return early.
        /// </summary>
        protected virtual void Dispose(bool disposeManagedObjects)
        {
            if (alreadyDisposed)
            {
                return;
            }
            if (disposeManagedObjects)
            {
                info = null;
            }

            if (worm_context != IntPtr.Zero)
            {
                worm_cleanup(worm_context);
                worm_context = IntPtr.Zero;
            }
            alreadyDisposed = true;
        }

        /// <summary>
        /// Passes false so only the native context is released, without touching managed objects
        /// that may already be finalized.
        /// </summary>
        ~WormAccess()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            // The context is already released, so the finalizer would have nothing left to do and
            // is skipped.
            GC.SuppressFinalize(this);
        }
    }
}
