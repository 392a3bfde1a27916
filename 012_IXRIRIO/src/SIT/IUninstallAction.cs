namespace IXRIRIO.SIT
{
	// an action of the uninstall; the actions are run in the order of their sort id
	public interface IUninstallAction
	{
		int uninstallSortId
		{
			get;
		}
	}
}
