using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace ES_Tests
{
    /// <summary>The login window's labels come from the program's string table (they read "Undefined Resource R…" without it).</summary>
    public class StringTableTests
    {
        [Fact]
        public void TheLoginWindowShowsItsLabelsFromTheStringTable()
        {
            using (LoginForm login = new LoginForm())
            {
                login.Show();
                Control server = (Control)typeof(LoginForm).GetField("label1", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(login);
                Assert.Equal("服务器：", server.Text);
                login.Close();
            }
        }
    }
}
