/*
 * Declares a callback that receives a message string and a title string.
 */
using CLDBCommon;
namespace ESBasePrint
{
    public delegate void MyMsg(string msg, string title);
}
