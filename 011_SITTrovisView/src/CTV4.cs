/*
 * Validates the module selection for a project before installing. afterModuleSelectionShow shows
 * an error box and returns false in two cases. The first is when a module recorded as installed
 * for this project is missing from the offered modules. The second is when an offered device
 * module is already recorded under another project whose name contains TROVIS-VIEW 4. Otherwise it
 * returns true.
 */
using System;
using System.Windows.Forms;

using IXRIRIO.SIT;

namespace SIT_TrovisView
{
    public class CTV4 : CProjectEx
    {
        public CTV4(string a_strProjectName)
            : base(a_strProjectName)
        {
        }

        public override bool afterModuleSelectionShow(CModuleDescriptionCollection a_Modules)
        {
            // Registry entries are compared with module.name by exact, case-sensitive equality; an
            // empty list skips this check entirely.
            string[] astrInstalledModules = CSITRegistry.getInstalledModules(projectName);

            //test for deinstalled files in this project and
            //show an error message
            foreach (string strInstalledModule in astrInstalledModules)
            {
                bool bInstalled = false;
                foreach (CModuleDescription module in a_Modules)
                {
                    if (module.name == strInstalledModule)
                    {
                        bInstalled = true;
                        break;
                    }
                }

                if (!bInstalled)
                {
                    showMissingModuleErrorMessage(strInstalledModule);

                    // Stops at the first missing module, so only one message is shown and the
                    // second check does not run.
                    return false;
                }
            }

            //a device module must not already be installed by another TROVIS-VIEW 4 project;
            //the main application, SCS2 and TROVIS-VIEW 4 modules are not checked
            string[] astrInstalledProjects = CSITRegistry.getInstalledProjects();

            foreach (CModuleDescription module in a_Modules)
            {
                if (module.type == "MainApp")
                {
                    continue;
                }
                // Contains matches anywhere in the name, so any module whose name merely includes
                // SCS2 or TROVIS-VIEW 4 is skipped.
                if (module.name.Contains("SCS2"))
                {
                    continue;
                }
                if (module.name.Contains("TROVIS-VIEW 4"))
                {
                    continue;
                }

                foreach (string strProject in astrInstalledProjects)
                {
                    //compare only with other projects
                    if (this.projectName == strProject)
                        continue;

                    // Only projects whose names contain TROVIS-VIEW 4 are searched; the current
                    // project is excluded by exact name match above.
                    if (strProject.Contains("TROVIS-VIEW 4") == false)
                        continue;

                    //module installed?
                    string[] astrModules = CSITRegistry.getInstalledModules(strProject);
                    foreach (string strModule in astrModules)
                    {
                        if (strModule == module.name)
                        {
                            // This message shows displayName, while the missing-module message
                            // shows the raw registry name.
                            showDoubleModuleErrorMessage(module.displayName);

                            return false;
                        }
                    }
                }

            }

            return true;
        }



        private void showMissingModuleErrorMessage(string strInstalledModule)
        {
            MessageBox.Show(
                "The Module " + strInstalledModule + " is not (or no longer) included in this installation. Please uninstall first and then try again.",
                "Error",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error);
        }

        private void showDoubleModuleErrorMessage(string a_strModule)
        {
            MessageBox.Show(
                "The Module " + a_strModule + " could not be installed.\r\n" +
                "An other version in a different device family is already installed on this computer. Please uninstall first and then try again.",
                "Error",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error);
        }

    }
}
