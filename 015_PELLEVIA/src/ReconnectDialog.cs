/*
 * Shows a modal notice that the connection has dropped and returns the user's choice.
 * ShowReconnectDialog waits in ShowDialog until a button sets DialogResult, which closes the modal
 * form, and then returns that value.
 */
using System ;
using System . Collections . Generic ;
using System . Linq ;
using System . Text ;
using System . Windows . Forms ;

///公共类_重新连接服务器
public partial class ReconnectDialog : BaseForm
{
    public ReconnectDialog ( )
    {
        InitializeComponent ( );
    }

    private void frmPub_ReConnect_Load ( object sender , EventArgs e )
    {
    }

    public DialogResult ShowReconnectDialog ( )
    {
        this . ShowDialog ( );
        return this . DialogResult;
    }

    private void btnOk_Click ( object sender , EventArgs e )
    {
        DialogResult = DialogResult . OK;
    }

    private void btnCancel_Click ( object sender , EventArgs e )
    {
        DialogResult = DialogResult . Cancel;
    }
}
