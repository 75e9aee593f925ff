/*
 * Gives access to one outgoing event interface of a COM object: the constructor stores the object
 * as a connection point container, and Init finds that interface's connection point and creates an
 * empty helper list. Dispose calls UnadviseAll and then suppresses finalization.
 */
namespace ZaldaRel {

  internal sealed partial class _IAISControlDataEvents_EventProvider : _IAISControlDataEvents_Event, System.IDisposable {
    private void Init() {
      System.Runtime.InteropServices.ComTypes.IConnectionPoint tmp = default(System.Runtime.InteropServices.ComTypes.IConnectionPoint);
      System.Guid tmp0 = default(System.Guid);
      
      byte[] iid_bytes = new byte[16];
      iid_bytes[0] = ((byte)(61));
      iid_bytes[1] = ((byte)(246));
      iid_bytes[2] = ((byte)(174));
      iid_bytes[3] = ((byte)(215));
      iid_bytes[4] = ((byte)(71));
      iid_bytes[5] = ((byte)(176));
      iid_bytes[6] = ((byte)(210));
      iid_bytes[7] = ((byte)(17));
      iid_bytes[8] = ((byte)(184));
      iid_bytes[9] = ((byte)(150));
      iid_bytes[10] = ((byte)(0));
      iid_bytes[11] = ((byte)(16));
      iid_bytes[12] = ((byte)(75));
      iid_bytes[13] = ((byte)(7));
      iid_bytes[14] = ((byte)(29));
      iid_bytes[15] = ((byte)(212));

      // The Guid(byte[]) constructor needs exactly 16 bytes.
      tmp0 = new System.Guid(iid_bytes);
      // A failed HRESULT, such as the container not offering this interface, surfaces as an
      // exception, and the fields below stay unset.
      this.m_ConnectionPointContainer.FindConnectionPoint(ref tmp0, out tmp);
      this.m_ConnectionPoint = ((System.Runtime.InteropServices.ComTypes.IConnectionPoint)(tmp));
      this.m_aEventSinkHelpers = new System.Collections.ArrayList();
    }
    
    private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
    
    /// <summary>
    /// Null until Init runs.
    /// </summary>
    private System.Collections.ArrayList m_aEventSinkHelpers;
    
    private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

    public _IAISControlDataEvents_EventProvider(object pContainer) {
      // A non-null object that lacks the interface throws InvalidCastException here, while null
      // passes and only fails in Init.
      this.m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(pContainer));
    }
    
    public void Dispose() {
      this.UnadviseAll();
      System.GC.SuppressFinalize(this);
    }
  }
}
