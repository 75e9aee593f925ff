#pragma warning disable 1591

namespace INDEXLib
{
    
    
    [System.Runtime.InteropServices.GuidAttribute("CE099077-D5FB-4034-B44B-AD2A4D28D72B")]
    public enum FC_TYPE
    {
        
        /// <summary>
        /// Zero is also the default value of any FC_TYPE field that is never assigned.
        /// </summary>
        FC_NONE = 0,
        
        FC_STATICBITMAP = 1,
        
        FC_STATICTEXT = 2,
        
        FC_STATICFRAME = 3,
        
        FC_ENTRYFIELD = 4,
        
        FC_TEXTEDIT = 5,
        
        FC_BUTTON = 6,
        
        FC_CHECKBOX = 7,
        
        FC_LISTBOX = 8,
        
        FC_COMBOBOX = 9,
        
        FC_DROPDOWNLIST = 10,
        
        FC_DP = 11,
        
        FC_CLIPBOARD = 12,
        
        FC_OPTION = 13,
        
        FC_CHECKBOXLIST = 14,
        
        FC_LISTCTRL = 15,
        
        FC_FLEXGRID = 16,
        
        FC_TP = 17,
        
        FC_DTP = 18,
        
        /// <summary>
        /// Stands apart from the contiguous 0–18 run, so the codes between 19 and 999 are unused.
        /// </summary>
        FC_VIRTUAL = 1000,
    }
}

#pragma warning restore 1591
