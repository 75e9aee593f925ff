/*
 * Field event identifiers are distinct powers of two, so several can be OR-ed into one mask.
 */
#pragma warning disable 1591

namespace INDEXLib
{
    
    
    [System.Runtime.InteropServices.GuidAttribute("CA2095D0-5AD4-4D73-B019-062916C53491")]
    public enum FIELD_EVENTS
    {
        
        EVENT_ID_CLICKED = 1,
        
        EVENT_ID_SETFOCUS = 2,
        
        EVENT_ID_KILLFOCUS = 4,
        
        EVENT_ID_CHANGED = 8,
    }
}

#pragma warning restore 1591
