/*
 * Packs a variable's base value type into the low twelve bits and modifier flags such as Vector
 * and Fulltext into the higher bits.
 */
using System;
using System.Runtime.InteropServices;

namespace LorleTia
{
    [Guid("11F9F4C0-2FAF-11D3-B302-00104B066E1A")]
    public enum WMObjectVariableValueType
    {
        /// <summary>
        /// As an int, -4096 is 0xFFFFF000, the exact complement of TypeMask, so the two masks
        /// together split any value into its base type and its flags.
        /// </summary>
        WMObjectVariableValueFlagMask = -4096,

        WMObjectVariableValueTypeBaseProperty = 0x8000,
        WMObjectVariableValueTypeBoolean = 4,
        WMObjectVariableValueTypeCurrency = 8,
        WMObjectVariableValueTypeDate = 5,
        WMObjectVariableValueTypeDefaultValue = 0x4000,
        WMObjectVariableValueTypeFixedPoint = 6,
        WMObjectVariableValueTypeFloat = 3,
        WMObjectVariableValueTypeFulltext = 0x2000,
        WMObjectVariableValueTypeInteger = 2,
        /// <summary>
        /// For 0x1002, 0x1002 &amp; 0xfff = 2 (Integer) and 0x1002 &amp; FlagMask = 0x1000
        /// (Vector), which describes a vector of integers.
        /// </summary>
        WMObjectVariableValueTypeMask = 0xfff,
        WMObjectVariableValueTypeString = 1,
        WMObjectVariableValueTypeTime = 9,
        WMObjectVariableValueTypeTimeStamp = 7,
        WMObjectVariableValueTypeUndefined = 0,
        WMObjectVariableValueTypeVariant = 10,
        WMObjectVariableValueTypeVector = 0x1000
    }
}
