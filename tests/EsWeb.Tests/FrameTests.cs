using System.Linq;
using CLDBCommon;
using ES_Tests;
using Lorsario.Zenvaro.Core;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>
    /// The frame's menu (FrameController, api/Frame/…): a subject of the menu with a template in it, saved and listed. Its
    /// grants and designers are not saved (cBORepo keeps ES_Acl and ES_DesignAcl as sub tables without a save action),
    /// so the subject opens in its rights view.
    /// </summary>
    [Collection("site")]
    public class FrameTests
    {
        readonly Site m_site;

        public FrameTests(Site site)
        {
            m_site = site;
        }

        [Fact]
        public void ASavedSubjectIsListedInTheMenuWithItsTemplate()
        {
            ESUser admin = m_site.NewUserInRole("Pw-12345", "Administrators");
            ESRtTable table = null;
            cTmp t = m_site.NewTemplate(m_site.As(admin), ref table);
            var web = new LoggedIn(m_site, admin);
            string name = m_site.Unique("Purchasing");
            LoggedIn.Ok(web.PostJson("api/Frame/SaveSubject", new { id = 0, name, showLeftTree = true, logoPath = "",
                auths = new[] { new { AuthBy = 1, Id = admin.Id, Name = admin.Name } },
                designers = new[] { new { Id = admin.Id, Name = admin.Name, Dgn = true } }, items = new[] { new { Id = t.ObjId, Name = t.Name, IsStart = true } } }));

            JToken subject = LoggedIn.Ok(web.Get("api/Frame/GetSubjects")).Single(s => (string)s["name"] == name);
            JToken menu = LoggedIn.Ok(web.Get("api/Frame/GetSubject?id=" + (int)subject["id"]));
            Assert.Equal(name, (string)menu["name"]);
            Assert.Equal(t.ObjId, System.Convert.ToInt32(m_site.Scalar("select ObjId from ES_BannerItem where BannerId = " + (int)subject["id"])));
        }
    }
}
