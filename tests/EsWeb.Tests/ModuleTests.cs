using System;
using System.Linq;
using ES_Pub_Functions;
using Lorsario.Zenvaro.Core;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>
    /// The modules' pages: an open-API key saved (ModuleController, api/Module/…) that the web API then takes, and a
    /// class of the standard lists (ComponentController, api/Component/…) saved into the tree and the components' menu, and deleted,
    /// a 2D barcode standard saved and renamed; a data table's index saved, created and listed.
    /// </summary>
    [Collection("site")]
    public class ModuleTests
    {
        readonly Site m_site;

        public ModuleTests(Site site)
        {
            m_site = site;
        }

        [Fact]
        public void AnOpenApiKeySavedOnThePageIsTakenByTheWebApi()
        {
            var web = new LoggedIn(m_site, m_site.NewUserInRole("Pw-12345", "Administrators"));
            string key = m_site.Unique("key");
            LoggedIn.Ok(web.PostJson("api/Module/SaveOpenApi", new { id = 0, name = "ERP", enable = true, key, secret = "s3cret", apis = new[] { "GetToDoList" } }));
            Assert.Contains(LoggedIn.Ok(web.Get("api/Module/GetAllOpenApi"))["list"], k => (string)k["AppKey"] == key);
            Assert.Equal(0, (int)m_site.GetToken(appKey: key, secret: "s3cret")["errcode"]);
        }

        [Fact]
        public void AStandardListsClassIsSavedIntoTheTreeAndDeleted()
        {
            var web = new LoggedIn(m_site, m_site.NewUserInRole("Pw-12345", "Administrators"));
            string name = m_site.Unique("Units");
            LoggedIn.Ok(web.Post("api/Component/SaveStdClass", new { name, parent = 0, type = 0 }));
            JToken tree = LoggedIn.Ok(web.Get("api/Component/GetStdClassTree?stdType=0"))["tree"];
            JToken node = tree.SingleOrDefault(n => (string)n["Name"] == name);
            Assert.True(node != null, tree.ToString());
            LoggedIn.Ok(web.Post("api/Component/DeleteStdClass", new { id = (int)node["Id"] }));
            Assert.DoesNotContain(LoggedIn.Ok(web.Get("api/Component/GetStdClassTree?stdType=0"))["tree"], n => (string)n["Name"] == name);
        }

        /// <summary>The standard components' menu (GetStdMenu) holds a class saved for a kind under that kind's root.</summary>
        [Fact]
        public void TheStandardComponentsMenuHoldsASavedClassUnderItsKind()
        {
            var web = new LoggedIn(m_site, m_site.NewUserInRole("Pw-12345", "Administrators"));
            string name = m_site.Unique("Lists");
            LoggedIn.Ok(web.Post("api/Component/SaveStdClass", new { name, parent = 0, type = 5 }));
            JToken root = LoggedIn.Ok(web.Get("api/Component/GetStdMenu")).Single(r => (string)r["Id"] == "StdList");
            Assert.Contains(root["Children"], c => (string)c["Name"] == name);
        }

        /// <summary>
        /// A 2D barcode standard (SaveStdBarCode) renamed to another's name is refused; saved again under its own name, it
        /// passes.
        /// </summary>
        [Fact]
        public void ABarcodeRenamedToAnothersNameIsRefused()
        {
            var web = new LoggedIn(m_site, m_site.NewUserInRole("Pw-12345", "Administrators"));
            string first = m_site.Unique("Label"), second = m_site.Unique("Label");
            Func<int, string, JObject> save = (id, name) => web.PostJson("api/Component/SaveStdBarCode", new { id, name, parent = 0,
                splitChars = "", codeType = CESEnum_CodeType.kQRCode, hasLogo = false, logoPath = "", otherCanUpd = true, splitChar = "",
                parts = new[] { new { Val = "No", Id = 0 } }, pureBarcode = true, fontName = "", fontSize = 0, errorCorrectionLevel = 1,
                protectiveStrip = false, webUrl = "" });
            LoggedIn.Ok(save(0, first));
            LoggedIn.Ok(save(0, second));
            int secondId = Convert.ToInt32(m_site.Scalar("select StdId from ES_FillStd where StdName = '" + second + "'"));
            Assert.True((int?)save(secondId, first)["ret"] != 0);
            LoggedIn.Ok(save(secondId, second));
        }

        /// <summary>A data table's index saved by the designer (SaveDtIndex) is created on the table and listed (GetDtIndex).</summary>
        [Fact]
        public void ADataTablesSavedIndexIsCreatedAndListed()
        {
            ESUser designer = m_site.NewUserInRole("Pw-12345", "Administrators");
            ESRtTable table = null;
            m_site.NewTemplate(m_site.As(designer), ref table);
            var web = new LoggedIn(m_site, designer);
            int fldId = (int)LoggedIn.Ok(web.Get("api/Component/GetDtIndex?id=" + table.DtId))["fields"].Single(f => (string)f["name"] == "Item")["id"];

            LoggedIn.Ok(web.PostJson("api/Component/SaveDtIndex", new { id = table.DtId, list = new[] { new { Id = 0, Name = table.Name + "_item", IdxFlds = new[] { new { FldId = fldId, OrderBy = 1 } } } } }));
            JToken idx = LoggedIn.Ok(web.Get("api/Component/GetDtIndex?id=" + table.DtId))["idxes"].Single(i => (string)i["name"] == table.Name + "_item");
            Assert.Equal(fldId, (int)idx["flds"].Single()["fdid"]);
            Assert.True(DBHelper.CheckIndexExists(m_site.Dba(), table.Name, table.Name + "_item"));
        }
    }
}
