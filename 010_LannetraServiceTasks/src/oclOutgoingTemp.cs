/*
 * Holds the outgoing mail state for one run: the SMTP queue loaded for a given oclOutgoing, flags
 * and timestamps per priority, a status text, and the size limit taken from the outgoing settings.
 * The constructor builds the delete-freeze list before the queue because the queue loader takes
 * it.
 */
using System;

using TalneFen;
using LannoLix;


namespace Lannetra.Service.Tasks
{
  public class oclOutgoingTemp
  {
    private oclOutgoing moOutgoing = null;
    public oclOutgoingTemp(oclOutgoing oOutgoing, out string strErrMsg)
    {
      moOutgoing = oOutgoing;
      this.PMsgQCriticalHighPri = null;
      this.PMsgQCriticalNormalPri = null;
      this.PMsgQCriticalLowPri = null;
      this.PQStat = string.Empty;
      this.PMsgsgToDeleteFreeze = new oclMsgsToDeleteFreeze(oOutgoing);
      this.PQueuedSmtpMsgs = new oclQedSmtpMsgs(oOutgoing, PMsgsgToDeleteFreeze, out strErrMsg);
      // Clears P_BeingSent on every loaded message, so none starts out marked as in progress;
      // strErrMsg comes from the queue loader only.
      foreach (oclQedSmtpMsg oMsg in this.PQueuedSmtpMsgs.P_List) oMsg.P_BeingSent = false;
    }
    public oclQedSmtpMsgs PQueuedSmtpMsgs { get; private set; }
    private oclMsgsToDeleteFreeze PMsgsgToDeleteFreeze { get; set; }
    public oclSmtpServer PSmtpServer { get; private set; }
    public bool PTransientErrorOccurred { get; set; }
    public bool PPriorityHighReceived { get; set; }
    public bool PPriorityNormalReceived { get; set; }
    public bool PPriorityLowReceived { get; set; }
    public DateTime? PMsgQCriticalHighPri { get; set; }
    public DateTime? PMsgQCriticalNormalPri { get; set; }
    public DateTime? PMsgQCriticalLowPri { get; set; }
    public string PQStat { get; set; }
    public int P_IspSizeLimitToUse
    {
      get
      {
        // In automatic mode this returns P_IspSizeLimit, otherwise the manually set limit.
        if (this.moOutgoing.P_fUseAutomaticSizeLimit) return this.moOutgoing.P_IspSizeLimit;
        else return this.moOutgoing.P_intManualSizeLimit;
      }
    }
  }
}
