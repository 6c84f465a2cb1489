namespace Lannetra.Service.Tasks
{
	/// <summary>
	/// The routing tags (oclRoutingLogic) that ask for the "unknown in domain" subject prefix.
	/// </summary>
	static class ReceipStrategy_2
	{
		public static readonly string Unroutable = "U";
		public static readonly string PassThroughUnknown = TalneFen.oclRoutingLogic.RTAG_UnroutWithValid;
	}//ReceipStrategy_2
}
