using System;
using System.IO;
using System.Linq;
using BraneNo;
using CaxHosts;
using Microsoft.Win32;
using Xunit;

namespace BraneNo.Tests
{
    /// <summary>
    /// An AutoCAD 2021 is "installed" by writing its registry key (R24.0), as its setup does; the host program is
    /// the CaxHosts stand-in, reached by ProgId.
    /// </summary>
    public class CaxControllerTests : IDisposable
    {
        const string AcadKey = @"SOFTWARE\Autodesk\AutoCAD";
        readonly string dir;

        public CaxControllerTests()
        {
            Registry.LocalMachine.CreateSubKey(AcadKey + @"\R24.0").Close();
            dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            CaxControllerFactory.DisconnectAll();
            Registry.LocalMachine.DeleteSubKeyTree(AcadKey, false);
        }

        string Drawing(string name)
        {
            string path = Path.Combine(dir, name);
            File.WriteAllText(path, "drawing");
            return path;
        }

        static CaxHost Host(ICaxController ctrl)
        {
            return CaxHost.Running.Single(h => h.hwnd.ToString() == ctrl.HandleOfCaxApp);
        }

        [Fact]
        public void InstalledAutoCadIsFoundInTheRegistry()
        {
            Assert.Equal("AutoCAD 2021", CaxControllerFactory.GetCurVer(1));
            Assert.Contains("<app name=\"AutoCAD\" type=\"1\"><ver name=\"AutoCAD 2021\" />", CaxControllerFactory.GetVers());
        }

        [Fact]
        public void ControllerOpensDrawingInTheStartedAutoCad()
        {
            var ctrl = CaxControllerFactory.CreateController(false, 1, "AutoCAD 2021", "", dir);
            Assert.NotNull(ctrl);
            Assert.Equal("ES_AutoCAD_24", ctrl.EsCaxVersion);
            var host = Host(ctrl);
            Assert.True(host.Visible);
            Assert.Equal("<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<dd type=\"1\" />\n", host.AddIn.WorkMode.Replace("\r", ""));

            string dwg = Drawing("part.dwg");
            Assert.True(ctrl.OpenFile(dwg));
            Assert.Equal(dwg, host.ActiveDocument);

            Assert.False(ctrl.OpenFile(Path.Combine(dir, "missing.dwg")));
            Assert.Equal(-1, ctrl.ErrNumber);
        }

        [Fact]
        public void MenuClickInAutoCadReachesTheFactoryEvent()
        {
            var ctrl = CaxControllerFactory.CreateController(false, 1, "AutoCAD 2021", "", dir);
            string dwg = Drawing("menu.dwg");
            ctrl.OpenFile(dwg);
            ctrl.CreateMenu("<menu><item label=\"Sync\" /></menu>");
            string[] got = null;
            CaxControllerFactory.ClickMenuManipulationHandler handler = (h, f, m) => got = new[] { h, f, m };
            CaxControllerFactory.ClickMenu += handler;
            try
            {
                Host(ctrl).ClickMenu("Sync");
            }
            finally
            {
                CaxControllerFactory.ClickMenu -= handler;
            }
            Assert.Equal(new[] { ctrl.HandleOfCaxApp, dwg, "Sync" }, got);
        }

        [Fact]
        public void FailedSaveIsReportedAndQuitWithoutSubscribersIsQuiet()
        {
            var ctrl = CaxControllerFactory.CreateController(false, 1, "AutoCAD 2021", "", dir);
            Assert.False(ctrl.SaveFile(Path.Combine(dir, "copy.dwg")));
            Assert.Equal("no drawing open", ctrl.ErrDesc);

            Host(ctrl).Quit();
        }

        [Fact]
        public void LiveControllerIsReusedAndADisconnectedOneReplaced()
        {
            var first = CaxControllerFactory.CreateController(false, 1, "AutoCAD 2021", "", dir);
            Assert.Same(first, CaxControllerFactory.CreateController(false, 1, "AutoCAD 2021", "", dir));
            Assert.Same(first, CaxControllerFactory.CreateController(false, 1, "", first.HandleOfCaxApp, dir));

            first.Disconnect();
            Assert.Null(CaxControllerFactory.GetVisitor(first.HandleOfCaxApp));
            var second = CaxControllerFactory.CreateController(false, 1, "AutoCAD 2021", "", dir);
            Assert.NotSame(first, second);
        }

        [Fact]
        public void CadNotInstalledGivesNoController()
        {
            Assert.Null(CaxControllerFactory.CreateController(false, 3, "", "", dir));
            Assert.Equal(-1, CaxControllerFactory.ErrNumber);
            Assert.Contains("SolidWorks", CaxControllerFactory.ErrDesc);
        }
    }
}
