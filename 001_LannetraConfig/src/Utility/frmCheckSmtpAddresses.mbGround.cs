/*
 * Carries state between the form and its background address check: the list view, its item count
 * taken at start, the count of addresses not found, and a flag that ends the loop early.
 */
using System.Windows.Forms;

namespace Lannetra.Config.Utility
{
    public partial class frmCheckSmtpAddresses
    {

        // Background task arguments
        private class CBgroundArgs
        {
            public CBgroundArgs()
            {
                P_CountNotFound = 0;
            }
            
            public ListView P_Lvw { get; set; }
           
            public int P_LvwItemCount { get; set; }
            
            public int P_CountNotFound { get; set; }
            
            public bool  P_CancelNow { get; set; }
        }
    }
}
