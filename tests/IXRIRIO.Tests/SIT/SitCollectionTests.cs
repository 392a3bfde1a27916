/*
 * Checks the SIT collection types: name lookup in module description collections after each kind
 * of edit, sorting of install and uninstall action collections by their own sort IDs, and the
 * static install log.
 */
using IXRIRIO.SIT;
using Xunit;

namespace IXRIRIO.Tests.SIT
{
    /// <summary>
    /// The shared collection name makes xUnit run these tests one after another with the module and
    /// project tests, because CInstallLog is static.
    /// </summary>
    [Collection("SIT")]
    public class SitCollectionTests
    {
        private class Action : IInstallAction, IUninstallAction
        {
            public int installSortId { get; set; }
            public int uninstallSortId { get; set; }
        }

        [Fact]
        public void ModuleDescriptionsAreFoundByName()
        {
            CModuleDescriptionCollection modules = new CModuleDescriptionCollection();
            CModuleDescription a = new CModuleDescription { name = "A" };
            CModuleDescription b = new CModuleDescription { name = "B" };
            modules.Add(a);
            modules.Insert(0, b);
            Assert.Same(a, modules.getModuleDesc("A"));
            Assert.Same(b, modules.getModuleDesc("B"));

            modules.Remove(a);
            Assert.Null(modules.getModuleDesc("A"));
            // After Insert, Add and Remove the list holds only B at index 0. Setting through the
            // indexer replaces it, and lookup finds A again.
            modules[0] = a;
            Assert.Same(a, modules.getModuleDesc("A"));
        }

        [Fact]
        public void ActionCollectionsSortByTheirIds()
        {
            Action first = new Action { installSortId = 1, uninstallSortId = 2 };
            Action second = new Action { installSortId = 2, uninstallSortId = 1 };
            CIInstallActionCollection install = new CIInstallActionCollection();
            CIUninstallActionCollection uninstall = new CIUninstallActionCollection();
            install.Add(second);
            install.Add(first);
            uninstall.Add(first);
            uninstall.Add(second);

            // Each collection sorts ascending by its own ID, so the same two actions end up in
            // opposite orders.
            install.sort();
            uninstall.sort();
            Assert.Same(first, install[0]);
            Assert.Same(second, uninstall[0]);
        }

        [Fact]
        public void InstallLogKeepsTheLinesWritten()
        {
            CInstallLog.clearLog();
            CInstallLog.writeLogLine("one");
            CInstallLog.writeLogLine("two");
            // Every written line ends in CRLF. After clearLog the log string is null, not empty.
            Assert.Equal("one\r\ntwo\r\n", CInstallLog.getLogString());
            CInstallLog.clearLog();
            Assert.Null(CInstallLog.getLogString());
        }
    }
}
