using System.Data.Common;
using CLDBCommon;

////-------------------colums---------//
public class DDColumns : BOList<CESType_DDColumn>
{
}
