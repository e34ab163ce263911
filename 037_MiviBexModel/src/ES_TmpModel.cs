/*
 * Describes one record by RtId and ObjId with its number, name, state, class and audit fields,
 * check-out details, protection settings, index settings and ordering. Two parallel groups hold
 * rules by expression, one for locking and one for delete locking, each with a flag, text, spec,
 * date dependency, table list and join condition.
 */
using System;

namespace MiviBex.Model
{
    public class ES_TmpModel
    {
        public string RtId { get; set; }
        public int ObjId { get; set; }
        public string RtNo { get; set; }
        public string RtName { get; set; }
        public int State { get; set; }
        public int ClassId { get; set; }
        public DateTime CreTime { get; set; }
        public int CreUId { get; set; }
        public string CreUName { get; set; }
        public DateTime UpdTime { get; set; }
        public int UpdUId { get; set; }
        public string UpdUName { get; set; }
        public int QryOnly { get; set; }
        /// <summary>
        /// IfCheckOut sits apart from CheckOutBy, CheckOutByName and CheckOutBySesId; nothing here
        /// clears those when IfCheckOut is set back to 0.
        /// </summary>
        public int IfCheckOut { get; set; }
        public int CheckOutBy { get; set; }
        public string CheckOutByName { get; set; }
        public string CheckOutBySesId { get; set; }
        public int ProtectType { get; set; }
        public string RtPwd { get; set; }
        /// <summary>
        /// This group (IfLockByExp through LockDependDate, plus LockDts and LockJoinCond) mirrors
        /// the LockDelete group below member for member, with the same types.
        /// </summary>
        public int IfLockByExp { get; set; }
        public string LockExpText { get; set; }
        public string LockExpSpec { get; set; }
        public int LockDependDate { get; set; }
        public int IfMakeWeb { get; set; }
        public int Ver { get; set; }
        public int IndexType { get; set; }
        public string IndexDesc { get; set; }
        public string IndexSpec { get; set; }
        public int HasNoticeExp { get; set; }
        public int FileFormat { get; set; }
        public int IsCaxForm { get; set; }
        public int HasGrp { get; set; }
        public int IfLockDeleteByExp { get; set; }
        public string LockDeleteExpText { get; set; }
        public string LockDeleteExpSpec { get; set; }
        public int LockDeleteDependDate { get; set; }
        public int OrdNum { get; set; }
        public string LockDts { get; set; }
        public string LockJoinCond { get; set; }
        public string LockDeleteDts { get; set; }
        public string LockDeleteJoinCond { get; set; }
    }
}
