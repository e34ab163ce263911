namespace MiviBex.Model
{
    public partial class ES_UserModel
    {
        public ES.Kernel.BOList<ESUserRole> Roles { get; set; }
    }
}
