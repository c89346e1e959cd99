/*
 * Wraps a native info object that is created on a module context and freed when the garbage
 * collector finalises the wrapper. Refresh asks the module to fill that object and throws on any
 * nonzero status. Every getter reads the object as the last Refresh left it, so a caller has to
 * refresh before reading current values. The flag getters turn native ints into bools. Byte blocks
 * are copied into managed arrays through Bytes, and the description is read as an ANSI string.
 */
using System;
using System.Runtime.InteropServices;

namespace TSEDLLAccess
{
    /// <summary>
    /// The module's state as read by the last Refresh. Owns a native info object on the given
    /// context; the getters read that object, so they show the state of the last Refresh.
    /// </summary>
    public class WormInfo
    {
        /// <summary>
        /// The native info handle. It is set once in the constructor and freed only in the
        /// finalizer, and every getter passes it to the library.
        /// </summary>
        private IntPtr info;

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr worm_info_new(IntPtr context);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern void worm_info_free(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_info_refresh(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_info_isCtssInterfaceActive(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_info_isDecommissioned(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_info_isInitialized(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_info_hasValidTime(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_info_hasPassedSelfTest(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_info_isDevelopmentFirmware(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern void worm_info_tsePublicKey(IntPtr info, out IntPtr publicKey, out UInt64 publicKeyLength);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern void worm_info_tseSerialNumber(IntPtr info, out IntPtr serialNumber, out UInt64 serialNumberLength);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt64 worm_info_certificateExpirationDate(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt32 worm_info_createdSignatures(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt32 worm_info_remainingSignatures(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt32 worm_info_hardwareVersion(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt32 worm_info_softwareVersion(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr worm_info_tseDescription(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt32 worm_info_maxTimeSynchronizationDelay(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt32 worm_info_timeUntilNextSelfTest(IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern UInt64 worm_info_tarExportSize(IntPtr info);

        public WormInfo(IntPtr context)
        {
            // The info object is tied to the context it was created on, and its values stay
            // unfilled until Refresh is called.
            info = worm_info_new(context);
        }

        /// <summary>
        /// There is no Dispose here, so the native object lives until the garbage collector runs
        /// this finalizer.
        /// </summary>
        ~WormInfo()
        {
            worm_info_free(info);
        }

        /// <summary>
        /// Reloads the module state into the info object. Without this call the getters keep
        /// returning the previous snapshot.
        /// </summary>
        public void Refresh()
        {
            int status = worm_info_refresh(info);
            // Any nonzero status becomes an exception that carries the native code, and the
            // snapshot is not updated.
            if (status != 0)
            {
                throw new Exception("Failed to read info, error: " + status);
            }
        }

        /// <summary>
        /// The library answers these flags as ints. Any nonzero value counts as true and zero
        /// counts as false.
        /// </summary>
        public bool IsCtssInterfaceActive() { return worm_info_isCtssInterfaceActive(info) != 0; }
        public bool IsDecommisioned() { return worm_info_isDecommissioned(info) != 0; }
        public bool IsInitialized() { return worm_info_isInitialized(info) != 0; }
        public bool HasValidTime() { return worm_info_hasValidTime(info) != 0; }
        public bool HasPassedSelftest() { return worm_info_hasPassedSelfTest(info) != 0; }
        public bool tseisDevelopmentFirmware() { return worm_info_isDevelopmentFirmware(info) != 0; }

        /// <summary>
        /// The library returns a pointer and a length through out parameters. Bytes copies that
        /// block so the caller gets a managed array of exactly that length, for example 64 bytes
        /// for the key the tests check.
        /// </summary>
        public byte[] tsePublicKey_WormInfo()
        {
            IntPtr data;
            UInt64 length;
            worm_info_tsePublicKey(info, out data, out length);
            return Bytes(data, length);
        }

        /// <summary>
        /// Works the same way as the public key getter. The tests expect 32 bytes here, and they
        /// expect it to match the serial number in the transaction response.
        /// </summary>
        public byte[] tseSerialNumber_WormInfo()
        {
            IntPtr data;
            UInt64 length;
            worm_info_tseSerialNumber(info, out data, out length);
            return Bytes(data, length);
        }

        /// <summary>
        /// This is a raw 64-bit value from the module; it is passed on without any conversion here.
        /// </summary>
        public UInt64 tseCertificateExpiration_WormInfo() { return worm_info_certificateExpirationDate(info); }
        public UInt32 tseCreatedSignatures_WormInfo() { return worm_info_createdSignatures(info); }
        public UInt32 tseRemainingSignatures_WormInfo() { return worm_info_remainingSignatures(info); }
        public UInt32 tseHardwareVersion_WormInfo() { return worm_info_hardwareVersion(info); }
        public UInt32 tseSoftwareVersion_WormInfo() { return worm_info_softwareVersion(info); }
        /// <summary>
        /// PtrToStringAnsi reads up to the first NUL byte, and it gives null if the module returns
        /// a zero pointer.
        /// </summary>
        public string tseDescription_WormInfo() { return Marshal.PtrToStringAnsi(worm_info_tseDescription(info)); }
        public UInt32 tseMaxTimeSynchronizationDelay_WormInfo() { return worm_info_maxTimeSynchronizationDelay(info); }
        /// <summary>
        /// The tests expect a value between 1 and 90000 seconds, which is 25 hours.
        /// </summary>
        public UInt32 tsetimeUntilNextSelfTest_WormInfo() { return worm_info_timeUntilNextSelfTest(info); }
        public UInt64 tarExportSize() { return worm_info_tarExportSize(info); }

        /// <summary>
        /// Copies a block that the module owns into a managed array.
        /// </summary>
        internal static byte[] Bytes(IntPtr data, UInt64 length)
        {
            // The array is sized from the native length. Marshal.Copy then moves that many bytes
            // from the module's block into it, so the result no longer depends on that block.
            byte[] bytes = new byte[length];
            Marshal.Copy(data, bytes, 0, (int)length);
            return bytes;
        }
    }
}
