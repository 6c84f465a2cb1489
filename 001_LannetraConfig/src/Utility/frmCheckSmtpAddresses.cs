using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;

using TalneFen;
using PmgResources.Properties;

namespace Lannetra.Config.Utility
{
    /// <summary>
    /// Form and algorithm for checking functionality of smtp addresses entered by user.
    /// </summary>
    public partial class frmCheckSmtpAddresses : Form
    {
        private oclInternalMailServer moInternalMailServer;
        private oclRecipients moRecipients;
        private oclOutgoing moOutgoing;
        private BackgroundWorker mbGround;
        private bool mfResizing;
        private CultureInfo mcurrCult = Thread.CurrentThread.CurrentUICulture;

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="oRecipients"></param>
        /// <param name="oInternalMailServer"></param>
        /// <param name="oOutgoing"></param>
        public frmCheckSmtpAddresses(oclRecipients oRecipients, oclInternalMailServer oInternalMailServer, oclOutgoing oOutgoing)
        {
            InitializeComponent();

            moInternalMailServer = oInternalMailServer;
            moRecipients = oRecipients;
            moOutgoing = oOutgoing;
            cmdClose.Text = Resources.GEN_Close;
        }

        /// <summary>
        /// Present the list of coded email addresses.
        /// </summary>
        /// <param name="oRecipients"></param>
        /// <param name="oOutgoing"></param>
        private void m_Display(oclRecipients oRecipients, oclOutgoing oOutgoing)
        {
            
            // Passing null for the outgoing part lists only addresses built from the recipients.
            oclSmtpAddresses oSadrs = new oclSmtpAddresses(oRecipients, (oclOutgoing)null, true);

            foreach (oclSmtpAddress sadr in oSadrs.PList)
            {
                ListViewItem LvItem = new ListViewItem(sadr.P_strSmtpAddress);
                // The empty status cell makes SubItems[1] exist, which CheckSmtpAddrInLView writes
                // into later.
                LvItem.SubItems.Add(string.Empty);
                lstvwSmtpAddresses.Items.Add(LvItem);
            } // end foreach

            // sort in alpha order
            lstvwSmtpAddresses.Sorting = SortOrder.Ascending;
            // The order must be final before the worker starts, because the worker finds items by
            // index.
            lstvwSmtpAddresses.Sort();
            // Lets the filled list paint before the checks begin.
            Application.DoEvents();

            CheckAllSmtpaddressesInBGround();
        }   // end M_Display()
            
        /// <summary>
        /// Start the LDAP queries as background task
        /// </summary>
        private void CheckAllSmtpaddressesInBGround()
        {
            mbGround = new BackgroundWorker();
            mbGround.WorkerReportsProgress = true;
            mbGround.DoWork += new DoWorkEventHandler(mbGround_DoWork);
            mbGround.RunWorkerCompleted += new RunWorkerCompletedEventHandler(mbGround_RunWorkerCompleted);
            mbGround.ProgressChanged += new ProgressChangedEventHandler(mbGround_ProgressChanged);
            mbGround.WorkerSupportsCancellation = true;
            CBgroundArgs args = new CBgroundArgs();
            args.P_Lvw = lstvwSmtpAddresses;
            // The count is read here on the UI thread. Items must not be added, removed or
            // re-sorted while the worker runs, or index i points at the wrong address.
            args.P_LvwItemCount = lstvwSmtpAddresses.Items.Count;
            mbGround.RunWorkerAsync(args);

        }

        /// <summary>
        /// The LDAP queries as background task
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mbGround_DoWork(object sender, DoWorkEventArgs e)
        {
            CBgroundArgs args = e.Argument as CBgroundArgs;

            // start a Domino connection here and keep it open for further queries
            if (moInternalMailServer.PLdap is oclLdapAdsi)
            {
                // Adsi query is encoded in each single query
            }
            else if (moInternalMailServer.PLdap is oclLdapDomino)
            {
                oclLdapDomino lDom = moInternalMailServer.PLdap as oclLdapDomino;
                // One search with empty criteria loads the directory's addresses once. Each list
                // item is then matched against PSmtpAddresses and not queried on its own.
                lDom.M_ConnectAndSearch(moInternalMailServer.P_strLdapSrvIpAddr, moInternalMailServer.P_intLdapSrvPort, string.Empty);
                if (lDom.PErrMessage != null)
                {
                    // A cancelled run makes RunWorkerCompleted show PErrMessage in lbLdapError.
                    e.Cancel = true;
                    return;                    
                }
            }

            for (int i = 0; i < args.P_LvwItemCount; i++)
            {
                // P_CancelNow is set when an ADSI query fails, which stops the remaining queries.
                if (args.P_CancelNow || mbGround.CancellationPending)
                    break;

                CheckSmtpAddrInLView(args, i);
                // The percentage is unused. The call only triggers a refresh on the UI thread.
                mbGround.ReportProgress(0);
            }

            if (args.P_CancelNow || mbGround.CancellationPending)
            {
                e.Cancel = true;
                return;
            };

            // Result is set only when every item was checked, and RunWorkerCompleted requires it
            // before showing the count.
            e.Result = args;
        }
           

        /// <summary>
        /// Mostly cosmetic GUI caller
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mbGround_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // This handler runs on the UI thread because the worker was started from it.
            lstvwSmtpAddresses.Refresh();
            Application.DoEvents();
        }

        /// <summary>
        /// To write error information and wind up background thread.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mbGround_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
            {
                // do nothing
            }
            else if (!e.Cancelled && e.Result != null)
            {
                CBgroundArgs args = e.Result as CBgroundArgs;
                // With an empty list the not-found label stays hidden.
                if (lstvwSmtpAddresses.Items.Count > 0)
                    if (args.P_CountNotFound == 0)
                        SetText(lbAddressesNotFound, Resources.CHECKSMTPADDR_FoundAll);
                    else
                        SetText(lbAddressesNotFound, args.P_CountNotFound);

                // This clears the selection that the last checked item left behind.
                if (lstvwSmtpAddresses.SelectedItems != null && lstvwSmtpAddresses.SelectedItems.Count > 0)
                    lstvwSmtpAddresses.SelectedItems[0].Selected = false;
            }

            else if (moInternalMailServer.PLdap.PErrMessage != null) // cancelled
            {
                // lbLdapError's designer text serves as the format string, and the messages fill
                // its placeholder. For example, messages "A" and "B" give a newline, then "A", a
                // newline, then "B". Both a failed Domino connect and a failed ADSI query end up
                // here.
                lbLdapError.Text = string.Format(lbLdapError.Text, System.Environment.NewLine + string.Join(System.Environment.NewLine, moInternalMailServer.PLdap.PErrMessage.ToArray()));
                lbLdapError.Visible = true;
            }

        }

        /// <summary>
        /// Helper delegate for entry of smtp addresses found in list view
        /// </summary>
        /// <param name="i"></param>
        private delegate void CheckSmtpAddrInLViewCallBack(CBgroundArgs args, int i);

        /// <summary>
        /// Query LDAP and write query results to ListView
        /// </summary>
        /// <param name="i"> Index of ListViewItem</param>
        private void CheckSmtpAddrInLView(CBgroundArgs args, int i)
        {
            if (InvokeRequired)
            {
                // Invoke waits for completion, so the query and the updates to args run on the UI
                // thread before the worker loop goes on. P_CountNotFound and P_CancelNow are
                // therefore only written on the UI thread.
                if (mbGround.CancellationPending || IsDisposed)
                    return;
                this.Invoke(new CheckSmtpAddrInLViewCallBack(CheckSmtpAddrInLView), args, i);
                return;
            }

            ListViewItem Item = args.P_Lvw.Items[i];
            Item.Selected = true; // causes scrolling of list view control
            Item.EnsureVisible();

            if (moInternalMailServer.PLdap is oclLdapAdsi)
            {
                oclLdapAdsi aLdap = moInternalMailServer.PLdap as oclLdapAdsi;
                // ADSI runs one search per address.
                aLdap.M_ConnectAndSearch(oclLdapAdsi.AddressCrit(Item.Text));
                if (aLdap.PErrMessage != null)
                {
                    // The item keeps an empty status, and the loop stops before the next item.
                    args.P_CancelNow = true;
                    return;
                }

                ListViewItem.ListViewSubItem SubAnswer = Item.SubItems[1];
                if (aLdap.PSmtpAddresses.Count > 0)
                    SetSubItemText(SubAnswer, "ok");
                else
                {
                    SetSubItemText(SubAnswer, Resources.CHKSMTPADDR_NotFound);
                    args.P_CountNotFound += 1;
                }
            }
            else if (moInternalMailServer.PLdap is oclLdapDomino)
            {
                oclLdapDomino aLdap = moInternalMailServer.PLdap as oclLdapDomino;
                // Domino LDAP search takes longer time, we don't enter one address at a time, but all
                // in one step. This allows v.3 ldap query and checking against our list.
                ListViewItem.ListViewSubItem SubAnswer = Item.SubItems[1];
                if (aLdap.PSmtpAddresses.Exists(delegate(string adr)
                {
                    return string.Equals(adr, Item.Text, StringComparison.InvariantCultureIgnoreCase);
                }))
                    SetSubItemText(SubAnswer, "ok");
                else
                {
                    SetSubItemText(SubAnswer, Resources.CHKSMTPADDR_NotFound);
                    args.P_CountNotFound += 1;
                }
            }
        }


        /// <summary>
        /// Create sub item text in a newly filled ListView item. To avoid cross-threading violations
        /// </summary>
        /// <param name="contr"></param>
        /// <param name="str"></param>
        private delegate void SetSubItemCallBack(ListViewItem.ListViewSubItem contr, string str);

        /// <summary>
        /// To avoid cross-threading violations
        /// </summary>
        /// <param name="contr"></param>
        /// <param name="str"></param>
        private void SetSubItemText(ListViewItem.ListViewSubItem contr, string str)
        {
            // Callers already running on the UI thread skip the Invoke.
            if (InvokeRequired)
            {
                this.Invoke(new SetSubItemCallBack(SetSubItemText), contr, str);
                return;
            }

            contr.Text = str;
        }

        /// <summary>
        /// Helper delegate for text assignments to controls of this form
        /// </summary>
        /// <param name="contr"></param>
        /// <param name="CountNotFound"></param>
        private delegate void SetTextCallBackInt(Control contr, int CountNotFound);

        /// <summary>
        /// To set the number of email addresses not found
        /// </summary>
        /// <param name="contr"></param>
        /// <param name="CountNotFound"></param>
        private void SetText(Control contr, int CountNotFound)
        {
            if (InvokeRequired)
            {
                this.Invoke(new SetTextCallBackInt(SetText), contr, CountNotFound);
                return;
            }

            // Label text "{0} not found" with a count of 2 becomes "2 not found".
            contr.Text = string.Format(contr.Text, CountNotFound);
            contr.Visible = true;
        }

        /// <summary>
        /// Helper delegate for text assignments to controls of this form
        /// </summary>
        /// <param name="contr"></param>
        /// <param name="strNewText"></param>
        private delegate void SetTextCallBack(Control contr, string strNewText);

        /// <summary>
        /// To avoid cross-threading violations
        /// </summary>
        /// <param name="contr"></param>
        /// <param name="strNewText"></param>
        private void SetText(Control contr, string strNewText)
        {
            if (InvokeRequired)
            {
                this.Invoke(new SetTextCallBack(SetText), contr, strNewText);
                return;
            }

            contr.Text = strNewText;
            contr.Visible = true;
        }       

        /// <summary>
        /// Handle width of last column
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void lstvwSmtpAddresses_SizeChanged(object sender, EventArgs e)
        {
            // While minimized the client width is not usable, so resizing is suppressed until the
            // window is Normal again.
            if (this.WindowState == FormWindowState.Minimized)
                mfResizing = true;  // sometimes this event is called since no width (Client Width) available
            else if (this.WindowState == FormWindowState.Normal)
                mfResizing = false;

            if (!mfResizing)
            {
                // The flag blocks nested calls while the column width is being set.
                mfResizing = true;

                ListView LvwAdrs = sender as ListView;
                if (LvwAdrs != null)
                {
                    // The address column takes the rest of the width. For example, a client width
                    // of 400 and a status column of 100 give 300.
                    COL_SmtpAddr.Width = LvwAdrs.ClientRectangle.Width - COL_Status.Width;
                }

                mfResizing = false;

            } // end if (!mfResizing)

        } // end sizeChanged


        /// <summary>
        /// Close this form
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void cmdClose_Click(object sender, EventArgs e)
        {
            mbGround.CancelAsync();
            mbGround.Dispose();
            this.Close();
        }


        private void frmCheckSmtpAddresses_Shown(object sender, EventArgs e)
        {
            // The form needs an Owner here, because a null Owner throws.
            Icon = this.Owner.Icon;
            // Filling and checking start only once the dialog is visible.
            m_Display(moRecipients, moOutgoing);                            
        }

        private void frmCheckSmtpAddresses_FormClosed(object sender, FormClosedEventArgs e)
        {            
        }

    }  // end class
} // end Namespace
