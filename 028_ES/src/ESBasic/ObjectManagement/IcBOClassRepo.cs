/*
 * Declares getting, saving and deleting cBOClass items by an int id or an ESClassType, plus
 * UpdateSubOrder with a superId and a list; through IErrInfo, every implementer also exposes an
 * error number and description.
 */
using Newtonsoft.Json;

namespace ESBasic.ObjectManagement
{
    public interface IcBOClassRepo : ESBasic.IErrInfo
    {
        cBOClass GetOne(int classId);

        cBOClasss GetAll(ESClassType classType);

        bool Save(cBOClass x);

        bool Delete(int classId);

        bool UpdateSubOrder(int superId, cBOClasss lst);

    }
}
