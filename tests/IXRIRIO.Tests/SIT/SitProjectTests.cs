/*
 * Tests the TROVIS-VIEW 4 module-selection check against project records written to the registry.
 * A selection that matches the recorded modules passes; the refused cases must show an error
 * window. SitRecords writes and deletes those records, Selection builds the module list, and
 * Select runs the check while closing any window it opens.
 */
using System;
using System.Windows.Forms;
using IXRIRIO.SIT;
using Microsoft.Win32;
using SIT_TrovisView;
using Xunit;

namespace IXRIRIO.Tests.SIT
{
    // writes the records of installed projects and modules as the installation engine does
    internal static class SitRecords
    {
        private const string keyPath = "SOFTWARE\\IXRIRIO AG\\SIT\\";

        public static void Record(string project, string module, int version)
        {
            // CreateSubKey also opens an existing project key, so several modules can be recorded
            // under one project.
            RegistryKey projectKey = Registry.LocalMachine.CreateSubKey(keyPath + project);
            projectKey.SetValue("Name", project);
            RegistryKey key = projectKey.CreateSubKey(module);
            key.SetValue("Name", module);
            key.SetValue("Version", version, RegistryValueKind.DWord);
            key.Close();
            projectKey.Close();
        }

        public static void Remove(string project)
        {
            // Passing false makes removing an absent project a no-op, which Dispose relies on for
            // projects a test never recorded.
            Registry.LocalMachine.DeleteSubKeyTree(keyPath + project, false);
        }
    }

    [Collection("SIT")]
    public class SitProjectTests : IDisposable
    {
        /// <summary>
        /// A GUID suffix per instance keeps each test's project and module names apart from other
        /// records.
        /// </summary>
        private readonly string id = Guid.NewGuid().ToString("N");

        public void Dispose()
        {
            SitRecords.Remove("TROVIS-VIEW 4 A" + id);
            SitRecords.Remove("TROVIS-VIEW 4 B" + id);
        }

        private static CModuleDescriptionCollection Selection(params string[] names)
        {
            CModuleDescriptionCollection modules = new CModuleDescriptionCollection();
            foreach (string name in names)
                modules.Add(new CModuleDescription(name, name, 1, true, true, new CModulInfo[0],
                    name.StartsWith("Main") ? "MainApp" : "", null, true));
            return modules;
        }

        // calls the project's check and closes the error message it shows, if any
        private bool Select(string project, params string[] modules)
        {
            bool shown = false;
            // A Windows Forms timer ticks only while a message loop runs, such as the loop of a
            // modal window opened by the check. Each tick closes the first open form and notes
            // that one was shown.
            Timer timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                foreach (Form form in Application.OpenForms)
                {
                    shown = true;
                    form.Close();
                    break;
                }
            };
            timer.Start();
            bool result = new CTV4(project).afterModuleSelectionShow(Selection(modules));
            timer.Dispose();
            // An error window must appear exactly when the check returns false.
            Assert.Equal(!result, shown);
            return result;
        }

        [Fact]
        public void Tv4AcceptsASelectionHoldingItsRecordedModules()
        {
            SitRecords.Record("TROVIS-VIEW 4 A" + id, "Main" + id, 1);
            SitRecords.Record("TROVIS-VIEW 4 A" + id, "Device A" + id, 1);
            Assert.True(Select("TROVIS-VIEW 4 A" + id, "Main" + id, "Device A" + id));
            // the main application may be recorded under another project of the family
            Assert.True(Select("TROVIS-VIEW 4 B" + id, "Main" + id, "Device B" + id));
        }

        [Fact]
        public void Tv4RefusesMissingOrDoubleModules()
        {
            SitRecords.Record("TROVIS-VIEW 4 A" + id, "Device A" + id, 1);
            Assert.False(Select("TROVIS-VIEW 4 A" + id, "Main" + id));
            Assert.False(Select("TROVIS-VIEW 4 B" + id, "Main" + id, "Device A" + id));
        }
    }
}
