/*
 * Decides whether a system notification should go out, suppressing a repeat of the same recipient,
 * reason and notify-for value within one day. M_ShouldSend holds the lock while it drops entries
 * older than a day, then either finds a match and returns false or records a new entry and returns
 * true.
 */
using System;
using System.Collections.Generic;


namespace Lannetra.Service.Tasks
{
  public class oclBounceMsg
  {
    public enum Reason
    {
      UnknownInDomain,
      LeftCompany,
      TooBig
    }

    /// <summary>
    /// PLastSent is stamped here and never updated, so the one-day window counts from the first
    /// send, not from later suppressed attempts.
    /// </summary>
    public oclBounceMsg(string strNotifyTo, Reason enumReason, string strNotifyFor)
    {
      PNotifyTo = strNotifyTo;
      PBounceReason = enumReason;
      PNotifyFor = strNotifyFor;
      PLastSent = System.DateTime.Now;
    }

    public string PNotifyTo { get; private set; }
    public System.DateTime PLastSent { get; private set; }
    public Reason PBounceReason { get; private set; }
    public string PNotifyFor { get; private set; }
  }

  public class oclBounceMsgs
  {
    private List<oclBounceMsg> mList = null;

    private object lockList = new object();

    public oclBounceMsgs()
    {
      mList = new List<oclBounceMsg>();
    }
    /// <summary>
    /// Vraci true pokud systemovou zpravu je nutno odeslat.
    /// </summary>
    public bool M_ShouldSend(string strNotifyTo, oclBounceMsg.Reason enumReason, string strNotifyFor)
    {
      // Example: the first call on Monday at 10:00 returns true; the same call on Tuesday at 09:00
      // returns false; on Tuesday at 10:01 the old entry is removed first, so it returns true
      // again.
      lock (lockList)
      {
        this.RemoveOldItems();
        if (this.IsInList(strNotifyTo, enumReason, strNotifyFor))
        {
          return false;
        }
        mList.Add(new oclBounceMsg(strNotifyTo, enumReason, strNotifyFor));
        return true;
      }
    }
    private bool IsInList(string strNotifyTo, oclBounceMsg.Reason enumReason, string strNotifyFor)
    {
      foreach (oclBounceMsg q in mList)
      {
        // The recipient matches ignoring case, but the notify-for value must match exactly
        // (ordinal, case-sensitive).
        if (string.Equals(q.PNotifyTo, strNotifyTo, StringComparison.InvariantCultureIgnoreCase) && q.PBounceReason == enumReason && string.Equals(q.PNotifyFor, strNotifyFor))
        {
          return true;
        }
      }
      return false;
    }
    private void RemoveOldItems()
    {
      // Walks backwards so that RemoveAt does not shift entries that have not been checked yet.
      for (int n = mList.Count - 1; n >= 0; n--)
      {
        if (mList[n].PLastSent + new TimeSpan(1, 0, 0, 0) < DateTime.Now)
        {
          mList.RemoveAt(n);
        }
      }
    }
  }
}
