using System.Collections.Generic;
using System.Windows.Forms;
using TalneFen;

namespace Lannetra.Config.Wizard
{
    /// <summary>
    /// interface that a Wizard page must implement to be fully functional in the Configuration
    /// Wizard
    /// </summary>
    public interface IWizardPage
    {
        /// <summary>
        /// get the content of the wizard page
        /// </summary>
        UserControl Content { get;}

        /// <summary>
        /// load the page content with the current configuration
        /// </summary>
        void Load(WizardHost.CWizConfig oWizConfig);

        /// <summary>
        /// after the pages have been traversed save what has been changed
        /// </summary>
        void Save();

        /// <summary>
        /// called when the user is canceling
        /// </summary>
        void Cancel();

        /// <summary>
        /// return true if page is busy and cannot be closed
        /// </summary>
        bool IsBusy { get;}

        /// <summary>
        /// the current step of the page, also used to determine where it appears
        /// in the step history
        /// </summary>
        int Step { get; set; }

        /// <summary>
        /// this is the label that identifies the page on the wizard
        /// </summary>
        string StepLabel { get;}

        /// <summary>
        /// the Pages apply to different SmtpServers
        /// this is a list of SmtpServerTypes that were connected to during loading the page
        /// </summary>
        List<oclInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }

        /// <summary>
        /// set to true if the page is valid for the current server settings
        /// </summary>
        bool PageValid { get; }
        /// <summary>
        /// a message to be displayed that tells what's missing on the page to make it valid
        /// </summary>
        string ValidationMessage { get; }

    }

    /// <summary>
    /// position of a page within the wizard, separate from the numeric Step order kept by each
    /// page.
    /// </summary>
    public enum WizardPageLocation
    {
        /// <summary>
        /// first page of the wizard; nothing precedes it in the step history.
        /// </summary>
        Start,
        Middle,
        /// <summary>
        /// last page of the wizard, reached after all other pages have been traversed.
        /// </summary>
        End
    }
}
