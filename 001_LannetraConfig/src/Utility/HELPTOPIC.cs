using Lannetra.Config.Utility;

namespace Lannetra.Config
{
    /// <summary>
    /// Help topics of the main window's panes, taken from the help IDs.
    /// </summary>
    public enum HELPTOPIC
    {
        CONFIG_Start = oclHelpIDs.Hlp_SUMMARY,
        CONFIG_POP3 = oclHelpIDs.Hlp_POP_accounts,
        INTSERV_PEOPLE_LIST = oclHelpIDs.Add_Recipient_Entries,
        INTSERV_RULE_LIST = oclHelpIDs.HLP_Content_Checking,
        CONFIG_SERVICE_OUTGOING = oclHelpIDs.Hlp_OUTGOING,
        SERVICE_GENERAL = oclHelpIDs.Hlp_Scheduling
    }
}
