namespace IXRIRIO.SIT
{
	// an action of the install; the actions are run in the order of their sort id
	public interface IInstallAction
	{
		int installSortId
		{
			get;
		}
	}
}
