using System.Linq;
using CLDBCommon;
using ES_Tests;
using Lorsario.Zenvaro.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>Template design (TmpDesignController, api/TmpDesign/…): a template's table and fields saved and read back by a designer.</summary>
    [Collection("site")]
    public class TmpDesignTests
    {
        readonly Site m_site;

        public TmpDesignTests(Site site)
        {
            m_site = site;
        }

        [Fact]
        public void ATablesPropertiesAndItsFieldsAreSavedAndReadBack()
        {
            ESUser designer = m_site.NewUserInRole("Pw-12345", "Administrators");
            ESRtTable table = null;
            cTmp t = m_site.NewTemplate(m_site.As(designer), ref table);
            Site.Exec(m_site.Dba(), "insert into ES_DataDomain (DomainId, DomainName, BaseType, L, D) values (9101, 'Text', "
                + (int)CESEnum_BaseType.esBaseTypeString + ", 50, 0)");
            // The template's design right (its design rights page, ES_DesignAcl).
            Site.Exec(m_site.Dba(), "insert into ES_DesignAcl (UserId, ObjId, Dgn) values (" + designer.Id + ", " + t.ObjId + ", 1)");
            var web = new LoggedIn(m_site, designer);

            LoggedIn.Ok(web.Post("api/TmpDesign/SaveTable", new { RtId = t.RtId, RttId = table.Id, Name = table.Name, Alias = "Order lines", ShowType = 0, StatisticPos = 0 }));
            int rtfId = (int)LoggedIn.Ok(web.Get("api/TmpDesign/GetRTFields?RtId=" + t.RtId + "&RttId=" + table.Id)).Single()["Id"];
            string flds = JsonConvert.SerializeObject(new[] { new { Id = rtfId, DataDmId = 9101, Alias = "Article", NotNull = true } });
            LoggedIn.Ok(web.Post("api/TmpDesign/SaveRtTableFlds", new { RtId = t.RtId, RttId = table.Id, rtTableJson = flds }));

            JToken saved = LoggedIn.Ok(web.Get("api/TmpDesign/GetDataFlds?RtId=" + t.RtId)).Single();
            Assert.Equal("Order lines", (string)saved["Alias"]);
            JToken fld = LoggedIn.Ok(web.Get("api/TmpDesign/GetRTField?RtId=" + t.RtId + "&RttId=" + table.Id + "&RtfId=" + rtfId));
            Assert.Equal("Article", (string)fld["Alias"]);
            Assert.True((bool)fld["NotNull"]);
        }

        /// <summary>Editing a table's link fields (SaveAttchJoinFields) changes them and leaves its other attached fields in place.</summary>
        [Fact]
        public void EditingALinkFieldKeepsTheTablesOtherAttachedFields()
        {
            ESUser designer = m_site.NewUserInRole("Pw-12345", "Administrators");
            ESRtTable table = null;
            cTmp t = m_site.NewTemplate(m_site.As(designer), ref table);
            Site.Exec(m_site.Dba(), "insert into ES_DesignAcl (UserId, ObjId, Dgn) values (" + designer.Id + ", " + t.ObjId + ", 1)");
            var web = new LoggedIn(m_site, designer);
            LoggedIn.Ok(web.Post("api/TmpDesign/SaveAttchComputeField", new { id = 0, rttId = table.Id, name = "Total", expr = "1 + 2" }));
            LoggedIn.Ok(web.PostJson("api/TmpDesign/SaveAttchJoinFields", new { id = 0, rttId = table.Id, dt = table.Name, flds = new[] { new { Name = "Linked", Expr = "2 + 3" } } }));
            object linkId = m_site.Scalar("select Id from ES_AttchFld where RttId = " + table.Id + " and Name = 'Linked'");

            LoggedIn.Ok(web.PostJson("api/TmpDesign/SaveAttchJoinFields", new { id = linkId, rttId = table.Id, dt = table.Name, flds = new[] { new { Name = "Linked2", Expr = "2 + 3" } } }));
            Assert.Equal("Linked2,Total", m_site.Scalar("select string_agg(Name, ',' order by Name) from ES_AttchFld where RttId = " + table.Id));
        }

        /// <summary>Deleting a field (DelFlds) deletes the attached fields bound to it, not those bound to a field whose id is a
        /// part of its id's digits.</summary>
        [Fact]
        public void DeletingAFieldKeepsTheAttachedFieldsOfAFieldWhoseIdIsPartOfItsId()
        {
            ESUser designer = m_site.NewUserInRole("Pw-12345", "Administrators");
            ESRtTable table = null;
            cTmp t = m_site.NewTemplate(m_site.As(designer), ref table);
            int itemId = table.Fields[0].Id;
            Site.Exec(m_site.Dba(), "insert into ES_DesignAcl (UserId, ObjId, Dgn) values (" + designer.Id + ", " + t.ObjId + ", 1)");
            var web = new LoggedIn(m_site, designer);
            // The table goes back to design and gets a field Qty, whose id (the field counter moved on) is Item's followed by a 0.
            LoggedIn.Ok(web.Post("api/TmpDesign/CancelTable", new { RttId = table.Id }));
            Site.Exec(m_site.Dba(), "update ES_SysId set maxId = " + (itemId * 10 - 1) + " where idName = " + (int)CESEnum_SysId.SysIdRtfId);
            var rr = new ESRtTableRepo();
            rr.Connect(m_site.As(designer), "", "");
            table = rr.GetOne(table.Id);
            table.Fields.Add(new ESRtField { Name = "Qty", RealName = "Qty", BaseType = CESEnum_BaseType.esBaseTypeString, L = 10, RtId = t.RtId });
            Assert.True(rr.UpdateFlds(ref table), rr.ErrDescription);
            LoggedIn.Ok(web.Post("api/TmpDesign/CreateTable", new { RttId = table.Id }));
            LoggedIn.Ok(web.Post("api/TmpDesign/SaveAttchComputeField", new { id = 0, rttId = table.Id, name = "ItemNote", expr = "1 + 2", bindRtfId = itemId }));
            LoggedIn.Ok(web.Post("api/TmpDesign/SaveAttchComputeField", new { id = 0, rttId = table.Id, name = "QtyNote", expr = "2 + 3", bindRtfId = itemId * 10 }));

            LoggedIn.Ok(web.Post("api/TmpDesign/DelFlds", new { fldIds = (itemId * 10) + ",", RttId = table.Id, RtId = t.RtId }));
            Assert.Equal("ItemNote", m_site.Scalar("select string_agg(Name, ',' order by Name) from ES_AttchFld where RttId = " + table.Id));
        }
    }
}
