/*
 * Feature switches as bit flags: each nonzero member is a distinct power of two, so values combine
 * with | and are tested with &; 128 | 256 gives 384.
 */
using System;

namespace ca.renvolia.TablePay {
    [Flags]
    public enum TablePaySupportedFeatures {
        /// <summary>
        /// Zero is the empty set, so HasFlag(Undefined) is true for every value.
        /// </summary>
        Undefined = 0,
        AllowConfiguration = 1,
        UseTablePayQueue = 2,
        RequireServerEntry = 128,
        RequireTableNumberEntry = 256,
        RequireCheckNumberEntry = 512,
        SelectTableByEntry = 1024,
        SelectTableByList = 2048,
        SelectCheckByEntry = 16384,
        SelectCheckByList = 32768
    }
}
