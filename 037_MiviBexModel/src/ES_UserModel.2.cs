namespace MiviBex.Model
{
    public partial class ES_UserModel
    {
        public ESUserRoles Roles { get; set; }
    }
}
