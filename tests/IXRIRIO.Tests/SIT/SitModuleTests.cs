/*
 * Runs the install and uninstall hooks of single SIT modules against a fresh temporary folder and
 * checks their side effects. These are registry entries for the DTM catalog, renaming of runtime
 * DLLs, restart requests written to the install log, running and deleting a setup program, and a
 * rename that depends on the recorded version. Each test builds its module through Module, which
 * sets the name and install path before any hook is called.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using IXRIRIO.SIT;
using Microsoft.Win32;
using SIT_DTM;
using SIT_TrovisView;
using Xunit;

namespace IXRIRIO.Tests.SIT
{
    // the modules share the static install log and restart flag: run them one after another
    [Collection("SIT")]
    public class SitModuleTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so every test gets its own GUID-named
        /// folder, which Dispose removes again.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "sit" + Guid.NewGuid().ToString("N"));

        public SitModuleTests()
        {
            // The KT and TROVIS-VIEW 3 tests place their files in these subfolders.
            Directory.CreateDirectory(Path.Combine(dir, "SCS2"));
            Directory.CreateDirectory(Path.Combine(dir, "View3"));
            // Clearing the static log keeps messages from earlier tests out of the Contains
            // checks.
            CInstallLog.clearLog();
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        private static T Module<T>(string path, string name) where T : CModuleEx, new()
        {
            T module = new T();
            module.setName(name);
            module.setInstallPath(path);
            return module;
        }

        [Fact]
        public void DtmWritesCatalogUpdateOnInstallAndUninstall()
        {
            const string keyPath = "SOFTWARE\\FDT\\DTMCatalogUpdates";
            // The whole SOFTWARE\FDT tree is deleted afterwards only when it did not exist
            // beforehand, so catalog data already present is kept.
            bool existed = Registry.LocalMachine.OpenSubKey("SOFTWARE\\FDT") != null;
            string name = "DTM " + Guid.NewGuid().ToString("N");
            CDTM dtm = Module<CDTM>(dir, name);
            try
            {
                dtm.addInstallStepsAfterInstall();
                RegistryKey key = Registry.LocalMachine.OpenSubKey(keyPath);
                Assert.Equal("Install:" + name, key.GetValue("ModificationComment"));
                string flag = (string)key.GetValue("ModificationFlag");
                // ParseExact with format B throws unless the flag is a GUID in braces, which fails
                // the test.
                Guid.ParseExact(flag, "B");

                dtm.addUninstallStepsAfterUninstall();
                key = Registry.LocalMachine.OpenSubKey(keyPath);
                Assert.Equal("Uninstall:" + name, key.GetValue("ModificationComment"));
                // Uninstall must write a new flag, not keep the one written at install.
                Assert.NotEqual(flag, key.GetValue("ModificationFlag"));
            }
            finally
            {
                if (!existed)
                    Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\\FDT", false);
            }
        }

        [Fact]
        public void KtModuleRenamesRuntimeFilesOfTheProcessBitness()
        {
            // A 32-bit process on a 64-bit OS gives _x64; any other combination gives _x86. Both
            // variants are written, each holding its own suffix as text, so the content read back
            // shows which one the module picked.
            string mine = Environment.Is64BitOperatingSystem && !Environment.Is64BitProcess ? "_x64" : "_x86";
            string other = mine == "_x64" ? "_x86" : "_x64";
            foreach (string file in new[] { "msvcp110", "SCS2/vccorlib110" })
            {
                File.WriteAllText(Path.Combine(dir, file + mine + ".dll"), mine);
                File.WriteAllText(Path.Combine(dir, file + other + ".dll"), other);
            }
            CKTModule module = Module<CKTModule>(dir, "KT");

            module.addInstallStepsAfterInstall();
            Assert.Equal(mine, File.ReadAllText(Path.Combine(dir, "msvcp110.dll")));
            Assert.Equal(mine, File.ReadAllText(Path.Combine(dir, "SCS2/vccorlib110.dll")));

            // Before uninstall, the plain msvcp110.dll is removed. The suffixed vccorlib110 file
            // in SCS2 is still present with the chosen content.
            module.addUninstallStepsBeforeUninstall();
            Assert.False(File.Exists(Path.Combine(dir, "msvcp110.dll")));
            Assert.Equal(mine, File.ReadAllText(Path.Combine(dir, "SCS2/vccorlib110" + mine + ".dll")));
        }

        [Fact]
        public void ShellExAsksForRestartAndMarksUninstall()
        {
            CShellEx module = Module<CShellEx>(dir, "Shell");
            module.addInstallStepsAfterInstall();
            Assert.Contains("CMoveFileEx::setRestartNeeded called.", CInstallLog.getLogString());

            CInstallLog.clearLog();
            module.addUninstallStepsAfterUninstall();
            Assert.Contains("CMoveFileEx::setRestartNeeded called.", CInstallLog.getLogString());
            Assert.True(CShellEx.uninstalled);
            Assert.True(CMoveFileEx.isRestartPending());
        }

        [Fact]
        public void C5006RunsTheMdacSetupAndDeletesIt()
        {
            // a small script stands in for the Windows MDAC setup; it notes its arguments
            string setup = Path.Combine(dir, "MDAC_TYP_2_8.EXE");
            // The script writes its arguments to a file named ran beside itself. The test reads
            // that file as soon as the hook returns, so despite the one-second sleep the hook has
            // finished running it by then.
            File.WriteAllText(setup, "#!/bin/sh\nsleep 1\necho \"$@\" > \"$(dirname \"$0\")/ran\"\n");
            Process.Start("chmod", "+x " + setup).WaitForExit();
            C5006 module = Module<C5006>(dir, "5006");

            // The reported size is the passed size plus a fixed 10485760, so 5 gives 10485765.
            Assert.Equal(10485760L + 5, module.getModuleSystemPathSize(5));
            module.addInstallStepsAfterInstall();
            Assert.Equal("/q:a /c:dasetup.exe /q /n", File.ReadAllText(Path.Combine(dir, "ran")).Trim());
            Assert.False(File.Exists(setup));
            // The restart request is logged directly after the setup's end message.
            Assert.Contains("MDAC Install end.\r\nCMoveFileEx::setRestartNeeded called.", CInstallLog.getLogString());
        }

        [Theory]
        [InlineData(320158, true)]
        [InlineData(340011, true)]
        [InlineData(320157, false)]
        [InlineData(340012, false)]
        public void Tv3RenamesViewBackOnlyForRecordedVersionsInRange(int version, bool renamed)
        {
            File.WriteAllText(Path.Combine(dir, "View3/VIEW3.exe"), "");
            // The recorded version decides the rename. 320158 and 340011 rename VIEW3.exe to
            // VIEW_9x.exe, while their neighbours 320157 and 340012 do not, so both bounds are
            // inclusive.
            SitRecords.Record("TROVIS-VIEW 3", "TROVIS-VIEW 3", version);
            try
            {
                Module<CTV3>(dir, "TROVIS-VIEW 3").addUninstallStepsBeforeUninstall();
            }
            finally
            {
                // Removing the record in finally keeps a failing hook from leaving it in the
                // registry for the next case.
                SitRecords.Remove("TROVIS-VIEW 3");
            }
            Assert.Equal(renamed, File.Exists(Path.Combine(dir, "View3/VIEW_9x.exe")));
            Assert.Equal(!renamed, File.Exists(Path.Combine(dir, "View3/VIEW3.exe")));
        }
    }
}
