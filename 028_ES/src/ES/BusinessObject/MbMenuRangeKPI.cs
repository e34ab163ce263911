using System.Data.Common;
using CLDBCommon;

namespace ES.BusinessObject
{
}
