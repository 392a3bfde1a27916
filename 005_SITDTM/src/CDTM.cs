/*
 * After the base class steps, each install or uninstall writes to
 * HKLM\SOFTWARE\FDT\DTMCatalogUpdates a comment naming the action and m_strName, plus a fresh
 * GUID. The key path is walked one segment at a time, opening each subkey writable or creating it.
 */
using IXRIRIO.SIT;

using Microsoft.Win32;

namespace SIT_DTM
{
	public class CDTM : CModuleEx
	{
		public override void	addInstallStepsAfterInstall(
			)
		{
			base.addInstallStepsAfterInstall();
			
			RegistryKey key = null;
			try
			{
				key = openOrCreateKeyPath(Registry.LocalMachine, @"SOFTWARE\FDT\DTMCatalogUpdates");
				key.SetValue("ModificationComment", "Install:" + m_strName);
				// A new braced GUID on each run makes this value change even when the comment text
				// repeats.
				key.SetValue("ModificationFlag", System.Guid.NewGuid().ToString("B"));
			}
			finally
			{
				if (key != null)
				{
					key.Close();
					key = null;
				}
			}
		}

		public override void	addUninstallStepsAfterUninstall(
			)
		{
			base.addUninstallStepsAfterUninstall();
			
			RegistryKey key = null;
			try
			{
				key = openOrCreateKeyPath(Registry.LocalMachine, @"SOFTWARE\FDT\DTMCatalogUpdates");
				key.SetValue("ModificationComment", "Uninstall:" + m_strName);
				key.SetValue("ModificationFlag", System.Guid.NewGuid().ToString("B"));
			}
			finally
			{
				if (key != null)
				{
					key.Close();
					key = null;
				}
			}
		}

		private RegistryKey	openOrCreateKeyPath(
			RegistryKey	a_key,
			string		a_strSubkeyPath
			)
		{
			// openOrCreateKey closes each parent, so only the final key stays open for the caller
			// to close.
			foreach (string strSubkey in a_strSubkeyPath.Split('\\'))
			{
				string strName = a_key.Name;
				a_key = openOrCreateKey(a_key, strSubkey);
			}
			return a_key;
		}

		private RegistryKey	openOrCreateKey(
			RegistryKey a_key,
			string		a_strSubkey
			)
		{
			if (a_strSubkey.IndexOf("\\") >= 0)
			{
				throw new System.ArgumentException("Keypathes not allowed.");
			}

			RegistryKey key = a_key.OpenSubKey(a_strSubkey, true);
			if (key == null)
			{
				key = a_key.CreateSubKey(a_strSubkey);
			}
			// On the first segment this also closes the root key that was passed in.
			a_key.Close();
			return key;
		}
	}
}
