/*
 * Plain record holding a work item's id, type, sub-item counters and state.
 */
namespace CynoRen.CLES.Core {
public class cVirtualWi {
    public string WiId = "";
    public CESEnum_wiType WiType;
    public int SubWiNum = 0;
    public int SubWiComp = 0;
    public CESEnum_wiState State;
}
}
