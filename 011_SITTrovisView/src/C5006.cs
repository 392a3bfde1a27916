/*
 * Adjusts a module's system-path space estimate and its post-install step depending on the Windows
 * version tested by isMDACSystem. When that test is true, getModuleSystemPathSize adds a fixed
 * amount, and addInstallStepsAfterInstall runs MDAC_TYP_2_8.EXE silently from the install folder.
 * It then shows a waiting form until that process exits and flags a restart. The installer file is
 * deleted afterwards whether or not it ran.
 */
using IXRIRIO.SIT;
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
namespace SIT_TrovisView
{
    public class C5006 : CTV3Module
    {
        /// <summary>
        /// Adds 10485760 bytes (10 MiB) to the incoming total only when isMDACSystem is true;
        /// otherwise a_nSize passes through unchanged.
        /// </summary>
        public override long getModuleSystemPathSize(long a_nSize)
        {
            if (isMDACSystem())
            {
                a_nSize += 10485760L;
            }
            CInstallLog.writeLogLine("C5006::getModuleSystemPathSize <-" + a_nSize);
            return a_nSize;
        }

        private bool isMDACSystem()
        {
            // Starts true and is only ever cleared below, so non-NT platforms and NT versions not
            // matched keep true. Traced: 5.1 with service pack 1 stays true, 5.1 with service pack
            // 2 becomes false, 5.2 stays true because only minors above 2 clear it, and 6.0
            // becomes false.
            bool result = true;
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
            {
                if (Environment.OSVersion.Version.Major == 5)
                {
                    if (Environment.OSVersion.Version.Minor == 1)
                    {
                        CNative.OSVERSIONINFOEX oSVERSIONINFOEX = new CNative.OSVERSIONINFOEX();
                        CNative.GetVersionEx(oSVERSIONINFOEX);
                        if (oSVERSIONINFOEX.wServicePackMajor >= 2)
                        {
                            result = false;
                        }
                    }
                    if (Environment.OSVersion.Version.Minor > 2)
                    {
                        result = false;
                    }
                }
                if (Environment.OSVersion.Version.Major > 5)
                {
                    result = false;
                }
            }
            CInstallLog.writeLogLine("C5006::isMDACSystem <-" + result.ToString());
            return result;
        }

        public override void addInstallStepsAfterInstall()
        {
            CInstallLog.writeLogLine("C5006::addInstallStepsAfterInstall begin.");
            if (isMDACSystem())
            {
                CInstallLog.writeLogLine("C5006::addInstallStepsAfterInstall starting MDAC install");
                Process process = Process.Start(new ProcessStartInfo(m_strInstallPath + "\\MDAC_TYP_2_8.EXE", "/q:a /c:\"dasetup.exe /q /n\"")
                {
                    UseShellExecute = false,
                    WindowStyle = ProcessWindowStyle.Hidden,
                    CreateNoWindow = true
                });
                string str = "Installing database driver.\r\nPlease wait...";
                if (m_strLanguage == "deu")
                {
                    str = "Datenbanktreiber wird installiert.\r\nBitte warten...";
                }
                if (m_strLanguage == "fra")
                {
                    str = "Installation des drivers pour banque de données.\r\nVeuillez patienter...";
                }
                CWaitingForm cWaitingForm = new CWaitingForm(str);
                cWaitingForm.Show();
                // Polls every 20 ms and pumps the message queue so the waiting form keeps
                // painting; this method does not return until the setup process has exited.
                while (!process.HasExited)
                {
                    System.Threading.Thread.Sleep(20);
                    Application.DoEvents();
                }
                cWaitingForm.Close();
                CInstallLog.writeLogLine("C5006::addInstallStepsAfterInstall MDAC Install end.");
                CMoveFileEx.setRestartNeeded();
            }
            try
            {
                // Runs even when the setup was skipped; File.Delete does nothing if the file is
                // absent, and only IOException is swallowed here.
                File.Delete(m_strInstallPath + "\\MDAC_TYP_2_8.EXE");
            }
            catch (IOException)
            {
            }
            CInstallLog.writeLogLine("C5006::addInstallStepsAfterInstall end.");
        }
    }
}
