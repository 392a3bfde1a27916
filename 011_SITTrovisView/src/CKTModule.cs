/*
 * Swaps architecture-specific copies of three runtime DLLs in and out of their plain names. After
 * the base install step, the _x64 or _x86 copies of msvcp110, msvcr110 and vccorlib110 are renamed
 * to the unsuffixed names. This happens both in the install folder and in its SCS2 subfolder, with
 * CNative.isWow64() choosing the suffix. Before uninstall, after the base step, the plain files
 * are renamed back to the suffix picked by the same test.
 */
using IXRIRIO.SIT;
using System.IO;
namespace SIT_TrovisView
{
    public class CKTModule : CModuleEx
    {

        /// <summary>
        /// Each of the six renames is guarded only by File.Exists on its source. A missing suffixed
        /// file is skipped silently, while an already existing plain target makes File.Move throw
        /// an IOException and stops the remaining renames.
        /// </summary>
        public override void addInstallStepsAfterInstall()
        {
            base.addInstallStepsAfterInstall();

            // True selects the _x64 copies and false the _x86 copies; copies with the other suffix
            // are left untouched under their suffixed names.
            if (CNative.isWow64())
            {
                // Example: with install path P, P\msvcp110_x64.dll is renamed to P\msvcp110.dll.
                if (File.Exists(Path.Combine(m_strInstallPath, "msvcp110_x64.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "msvcp110_x64.dll"),
                        Path.Combine(m_strInstallPath, "msvcp110.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, "msvcr110_x64.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "msvcr110_x64.dll"),
                        Path.Combine(m_strInstallPath, "msvcr110.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, "vccorlib110_x64.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "vccorlib110_x64.dll"),
                        Path.Combine(m_strInstallPath, "vccorlib110.dll"));
                }
                
                // The same three files are handled again in the SCS2 subfolder, which Path.Combine
                // places directly under the install path.
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\msvcp110_x64.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\msvcp110_x64.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\msvcp110.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\msvcr110_x64.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\msvcr110_x64.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\msvcr110.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\vccorlib110_x64.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\vccorlib110_x64.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\vccorlib110.dll"));
                }
            }
            else
            {
                // Non-isWow64 case: the _x86 copies take the plain names, in the same order and
                // folders as above.
                if (File.Exists(Path.Combine(m_strInstallPath, "msvcp110_x86.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "msvcp110_x86.dll"),
                        Path.Combine(m_strInstallPath, "msvcp110.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, "msvcr110_x86.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "msvcr110_x86.dll"),
                        Path.Combine(m_strInstallPath, "msvcr110.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, "vccorlib110_x86.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "vccorlib110_x86.dll"),
                        Path.Combine(m_strInstallPath, "vccorlib110.dll"));
                }

                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\msvcp110_x86.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\msvcp110_x86.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\msvcp110.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\msvcr110_x86.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\msvcr110_x86.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\msvcr110.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\vccorlib110_x86.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\vccorlib110_x86.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\vccorlib110.dll"));
                }
            }
        }

        /// <summary>
        /// Reverses the install renames. After the base uninstall steps run, each plain DLL in the
        /// install folder and in SCS2 is renamed back to the suffix picked by the same isWow64
        /// test. As with install, a missing source is skipped and an existing suffixed target makes
        /// File.Move throw.
        /// </summary>
        public override void addUninstallStepsBeforeUninstall()
        {
            base.addUninstallStepsBeforeUninstall();

            // If this test answers differently than at install time, the plain files receive the
            // other suffix than the one they were installed from.
            if (CNative.isWow64())
            {
                if (File.Exists(Path.Combine(m_strInstallPath, "msvcp110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "msvcp110.dll"),
                        Path.Combine(m_strInstallPath, "msvcp110_x64.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, "msvcr110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "msvcr110.dll"),
                        Path.Combine(m_strInstallPath, "msvcr110_x64.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, "vccorlib110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "vccorlib110.dll"),
                        Path.Combine(m_strInstallPath, "vccorlib110_x64.dll"));
                }

                // SCS2 subfolder: same three files, same direction as the install-folder renames
                // just above.
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\msvcp110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\msvcp110.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\msvcp110_x64.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\msvcr110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\msvcr110.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\msvcr110_x64.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\vccorlib110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\vccorlib110.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\vccorlib110_x64.dll"));
                }
            }
            else
            {
                // Non-isWow64 case: the plain names go back to the _x86 suffix.
                if (File.Exists(Path.Combine(m_strInstallPath, "msvcp110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "msvcp110.dll"),
                        Path.Combine(m_strInstallPath, "msvcp110_x86.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, "msvcr110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "msvcr110.dll"),
                        Path.Combine(m_strInstallPath, "msvcr110_x86.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, "vccorlib110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, "vccorlib110.dll"),
                        Path.Combine(m_strInstallPath, "vccorlib110_x86.dll"));
                }

                // SCS2 subfolder for the _x86 case, mirroring the last three renames of the
                // install step.
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\msvcp110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\msvcp110.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\msvcp110_x86.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\msvcr110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\msvcr110.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\msvcr110_x86.dll"));
                }
                if (File.Exists(Path.Combine(m_strInstallPath, @"SCS2\vccorlib110.dll")))
                {
                    File.Move(
                        Path.Combine(m_strInstallPath, @"SCS2\vccorlib110.dll"),
                        Path.Combine(m_strInstallPath, @"SCS2\vccorlib110_x86.dll"));
                }
            }
        }
    }
}
