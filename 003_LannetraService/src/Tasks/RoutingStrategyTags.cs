namespace Lannetra.Service.Tasks
{
	/// <summary>
	/// The routing tags (oclRoutingLogic) that ask for the "unknown in domain" subject prefix.
	/// </summary>
	static class RoutingStrategyTags
	{
		public static readonly string Unroutable = "U";
		public static readonly string PassThroughUnknown = TalneFen.oclRoutingLogic.RTAG_UnroutWithValid;
	}//RoutingStrategyTags
}
