/*
 * Field option values are single bits from 1 to 16, so OR-ing them all gives 31.
 */
#pragma warning disable 1591

namespace INDEXLib
{
    
    
    [System.Runtime.InteropServices.GuidAttribute("5DACB0A0-C10C-4C8B-9C69-806A08DC465B")]
    public enum FIELD_FLAGS
    {
        
        FF_MULTISELECTION = 1,
        
        FF_COMBOBOX4SINGLESELLIST = 2,
        
        /// <summary>
        /// FF_READONLY (4) OR-ed with FF_SEARCHONLY (8) gives 12.
        /// </summary>
        FF_READONLY = 4,
        
        FF_SEARCHONLY = 8,
        
        FF_INDEXONLY = 16,
    }
}

#pragma warning restore 1591
