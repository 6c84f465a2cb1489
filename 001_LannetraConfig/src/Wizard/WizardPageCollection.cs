using System;
using System.Collections.Generic;
using System.Linq;
using TalneFen;

namespace Lannetra.Config.Wizard
{
    public delegate void WizardPageLocationChangedEventHandler(WizardPageLocationChangedEventArgs e);

    /// <summary>
    /// The page keys of the move; -1 stands for no page.
    /// </summary>
    public class WizardPageLocationChangedEventArgs : EventArgs
    {
        public WizardPageLocationChangedEventArgs(int pageIndex, int previousPageIndex)
        {
            PageIndex = pageIndex;
            PreviousPageIndex = previousPageIndex;
        }
        public int PageIndex { get; private set; }
        public int PreviousPageIndex { get; private set; }
    }

    public partial class WizardHost
    {
        public enum EPage { Welcome, Internal, Outgoing, Internal_Domino, Internal_Exchange, Internal_Bonn, Pop3Account, Reclist, Finished }
    }

    /// <summary>
    /// The wizard pages in the order they were added, each under its key. Moves skip the pages
    /// whose RelevantForServerType list does not hold the current mail-server type.
    /// </summary>
    public class WizardPageCollection
    {
        private List<KeyValuePair<int, IWizardPage>> mPages = new List<KeyValuePair<int, IWizardPage>>();
        private int mCurrent = -1;   // position in mPages
        private oclInternalMailServer.SmtpServerType mServerType = oclInternalMailServer.SmtpServerType.Undefined;

        public event WizardPageLocationChangedEventHandler WizardPageLocationChanged;

        public void Add(int pageKey, IWizardPage page, int step)
        {
            Add(pageKey, page, step, null);
        }

        public void Add(int pageKey, IWizardPage page, int step, List<oclInternalMailServer.SmtpServerType> relevantFor)
        {
            page.Step = step;
            page.RelevantForServerType = relevantFor;
            mPages.Add(new KeyValuePair<int, IWizardPage>(pageKey, page));
        }

        public IWizardPage this[int pageIndex]
        {
            get { return mPages.First(p => p.Key == pageIndex).Value; }
        }

        public IWizardPage CurrentPage { get { return mCurrent < 0 ? null : mPages[mCurrent].Value; } }
        public IWizardPage LastPage { get { return mPages.Count == 0 ? null : mPages[mPages.Count - 1].Value; } }
        public int FirstStep { get { return mPages.Count == 0 ? 0 : mPages.Min(p => p.Value.Step); } }
        public int LastStep { get { return mPages.Count == 0 ? 0 : mPages.Max(p => p.Value.Step); } }
        public bool CanMoveNext { get { return mCurrent >= 0 && Find(mCurrent, 1, mServerType) >= 0; } }
        public bool CanMovePrevious { get { return mCurrent >= 0 && Find(mCurrent, -1, mServerType) >= 0; } }

        public void MovePageFirst()
        {
            MoveTo(Find(-1, 1, mServerType));
        }

        public void MovePageNext(oclInternalMailServer.SmtpServerType current)
        {
            mServerType = current;
            MoveTo(Find(mCurrent, 1, current));
        }

        public void MovePagePrevious(oclInternalMailServer.SmtpServerType current)
        {
            mServerType = current;
            MoveTo(Find(mCurrent, -1, current));
        }

        public void Reset()
        {
            mCurrent = -1;
        }

        /// <summary>
        /// The next position from 'from' in direction 'dir' whose page applies to the server type; -1 if none.
        /// A page tied to server types is skipped while the type is not one of them.
        /// </summary>
        private int Find(int from, int dir, oclInternalMailServer.SmtpServerType current)
        {
            for (int i = from + dir; i >= 0 && i < mPages.Count; i += dir)
            {
                List<oclInternalMailServer.SmtpServerType> relevant = mPages[i].Value.RelevantForServerType;
                if (relevant == null || relevant.Contains(current)) return i;
            }
            return -1;
        }

        private void MoveTo(int i)
        {
            if (i < 0) return;
            int previous = mCurrent;
            mCurrent = i;
            if (WizardPageLocationChanged != null)
                WizardPageLocationChanged(new WizardPageLocationChangedEventArgs(mPages[i].Key, previous < 0 ? -1 : mPages[previous].Key));
        }
    }
}
