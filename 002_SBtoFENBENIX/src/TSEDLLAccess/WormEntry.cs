using System;
using System.Runtime.InteropServices;

namespace TSEDLLAccess
{
    /// <summary>
    /// One stored entry, a signed message, of the module's store. The module numbers its
    /// entries; first and next give null past the last one.
    /// </summary>
    public class WormEntry
    {
        private readonly WormAccess worm;
        private readonly UInt64 id;

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_entry_iterate_first(IntPtr context, out UInt64 id);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int worm_entry_iterate_next(IntPtr context, UInt64 id, out UInt64 nextId);

        private WormEntry(WormAccess worm, UInt64 id)
        {
            this.worm = worm;
            this.id = id;
        }

        /// <summary>
        /// The module answers id 0 when there is no such entry.
        /// </summary>
        private static WormEntry Found(WormAccess worm, int status, UInt64 id)
        {
            if (status != 0)
            {
                throw new Exception("Failed to read stored entry, error: " + status);
            }
            return id == 0 ? null : new WormEntry(worm, id);
        }

        public static WormEntry first(WormAccess worm)
        {
            UInt64 id;
            int status = worm_entry_iterate_first(worm.worm_context, out id);
            return Found(worm, status, id);
        }

        public WormEntry next()
        {
            UInt64 nextId;
            int status = worm_entry_iterate_next(worm.worm_context, id, out nextId);
            return Found(worm, status, nextId);
        }
    }
}
