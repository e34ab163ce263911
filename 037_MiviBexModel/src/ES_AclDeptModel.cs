/*
 * One department entry of the shape held in ES_AclModel.DeptList; it repeats that model's AuthId
 * and ObjId.
 */
namespace MiviBex.Model
{
    public class ES_AclDeptModel
    {
        public int AuthId { get; set; }
        public int DeptId { get; set; }
        public int ObjId { get; set; }
        public string DeptName { get; set; }
    }
}
