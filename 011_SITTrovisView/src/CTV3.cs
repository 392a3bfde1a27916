/*
 * Handles a module that may need gdiplus.dll supplied and whose program file is chosen per
 * platform. The constructor decides once whether a system copy of gdiplus.dll can be assumed. When
 * it cannot, the size estimate includes the runtime directory's copy, and the install step copies
 * that file into the system folder. Installation renames VIEW_2K.exe on NT, or VIEW_9x.exe
 * elsewhere, to VIEW3.exe, and uninstall renames it back for a range of installed versions.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using IXRIRIO.SIT;

namespace SIT_TrovisView
{
    public class CTV3 : CModuleEx
    {
        private bool m_bExists = false;

        /// <summary>
        /// m_bExists becomes true when the DLL is already in the system folder or the OS is NT 5.1
        /// or later; for example, NT 5.0 without the file leaves it false.
        /// </summary>
        public CTV3()
        {
            if (File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.System) + "\\gdiplus.dll"))
            {

                m_bExists = true;
            }
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                if (Environment.OSVersion.Version.Major > 5)
                {
                    m_bExists = true;
                }
                else if (Environment.OSVersion.Version.Major == 5 && Environment.OSVersion.Version.Minor >= 1)
                {
                    m_bExists = true;
                }
            }
        }

        public override long getModuleSystemPathSize(long a_nSize)
        {
            if (!m_bExists)
            {
                FileStream f = File.OpenRead(
                    RuntimeEnvironment.GetRuntimeDirectory() + "\\gdiplus.dll");

                // Rounds up to whole 4096-byte blocks and always adds one block: 10000 bytes gives
                // (2 + 1) * 4096 = 12288, and an exact 8192 also gives 12288.
                a_nSize += ((f.Length / 4096) + 1) * 4096;

                f.Close();
            }

            return a_nSize;
        }

        public override void addInstallStepsAfterInstall()
        {
            CInstallLog.writeLogLine("CTV3::addInstallStepsAfterInstall begin.");

            if (!m_bExists)
            {
                CInstallLog.writeLogLine("CTV3::copy GDI plus DLL");

                // Overwrite is false, so this throws if the system folder already holds the file.
                File.Copy(
                    RuntimeEnvironment.GetRuntimeDirectory() + "\\gdiplus.dll",
                    Environment.GetFolderPath(Environment.SpecialFolder.System) + "\\gdiplus.dll",
                    false);
            }

            string strExeFile = "VIEW_9x.exe";
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                strExeFile = "VIEW_2K.exe";
            }

            // The rename happens only when VIEW3.exe is absent; the platform-specific source must
            // then exist, or File.Move throws.
            if (!File.Exists(this.m_strInstallPath + "\\View3\\VIEW3.exe"))
            {
                CInstallLog.writeLogLine(
                    "renaming " + m_strInstallPath + "\\View3\\" + strExeFile + " to " + m_strInstallPath + "\\View3\\VIEW3.exe");

                File.Move(m_strInstallPath + "\\View3\\" + strExeFile, m_strInstallPath + "\\View3\\VIEW3.exe");
            }


            CInstallLog.writeLogLine("CTV3::addInstallStepsAfterInstall end.");
        }

        public override void addUninstallStepsBeforeUninstall()
        {
            CInstallLog.writeLogLine("CTV3::addUninstallStepsBeforeUninstall begin.");

            int nInstalledVersion = CSITRegistry.getInstalledVersion("TROVIS-VIEW 3", "TROVIS-VIEW 3");

            // Only installed version values from 320158 through 340011 inclusive get the rename
            // back; any other value leaves VIEW3.exe as it is.
            if (nInstalledVersion >= 320158 && nInstalledVersion <= 340011)
            {
                string strExeFile = "VIEW_9x.exe";
                if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                {
                    strExeFile = "VIEW_2K.exe";
                }

                if (File.Exists(this.m_strInstallPath + "\\View3\\VIEW3.exe"))
                {
                    CInstallLog.writeLogLine(
                        "renaming " + m_strInstallPath + "\\View3\\VIEW3.exe to " + m_strInstallPath + "\\View3\\" + strExeFile);

                    File.Move(m_strInstallPath + "\\View3\\VIEW3.exe", m_strInstallPath + "\\View3\\" + strExeFile);
                }
            }

            CInstallLog.writeLogLine("CTV3::addUninstallStepsBeforeUninstall end.");
        }
    }
}
