using System;
using System.Windows.Forms;
using System.Globalization;
using System.Threading;

namespace Remote_Control
{
    static class Program
    {
#if DEBUG
        const Boolean DBG = false;
#endif
        ////////////////////////////////////////////////////////////////////////////////
        // Main
        ////////////////////////////////////////////////////////////////////////////////
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Find startup target address in command line arguments
            string strPmgServiceAddress;
            Boolean fConnectAtStartup; //< connect at start. up required?
            Boolean fExitAtStartup;    //< exit at start. up required?
            Program.CommandLineArgs(args, out strPmgServiceAddress, out fConnectAtStartup, out fExitAtStartup);

            // Make sure that only ONE instance of this application runs.
            GenUtilC.CApplicationRunningHelper.DoRegisterWindowMessage();
            if (!fConnectAtStartup && GenUtilC.CApplicationRunningHelper.AlreadyRunning()) //< allow several instances for another application
            {
                return;
            }

            // Create pmgate remote control configuration
            oclRemCtlParms oRemCtlParms = new oclRemCtlParms(strPmgServiceAddress, fConnectAtStartup ,fExitAtStartup);

            // Select GUI language
            SetUiLanguage(oRemCtlParms);

            frmRemCtrl frmRemCtrl = null;
            String strFormText = "";
            do
            {
                try
                {
                    frmRemCtrl = new frmRemCtrl(oRemCtlParms);
                    strFormText = frmRemCtrl.Text;

                    // Create new remote control form
                    Application.Run(frmRemCtrl);

                    if (frmRemCtrl.DialogResult == DialogResult.Ignore)
                        SetUiLanguage(oRemCtlParms);
                }
                catch (Exception e)
                {
                    frmRemCtrl.DisconnectFromService();
                    GenUtilC.AutoClosingMessageBox.Show(
                        String.Format("Unexpected error occurred: {0}. Restarting...", e.Message), 
                        strFormText, 
                        MessageBoxIcon.Warning, 
                        10 * 1000);
                    frmRemCtrl.DialogResult = System.Windows.Forms.DialogResult.Ignore;
                }
            }
            while (frmRemCtrl.DialogResult == DialogResult.Ignore);
        }


        private static void SetUiLanguage(oclRemCtlParms oRemCtlParms)
        {
            if (oRemCtlParms == null)
                return;

            switch (oRemCtlParms.oeLanguage)
            {
                case (TalneFen.oclConfig.oeLangID.English):
                    Thread.CurrentThread.CurrentUICulture = new CultureInfo("en");
                    break;
                case (TalneFen.oclConfig.oeLangID.French):
                    Thread.CurrentThread.CurrentUICulture = new CultureInfo("fr");
                    break;
                case (TalneFen.oclConfig.oeLangID.German):
                    Thread.CurrentThread.CurrentUICulture = new CultureInfo("de");
                    break;
            }
        }


        public static void CommandLineArgs(string[] args, out string strPmgServiceAddress, out Boolean fConnect, out Boolean fExit)
        {
            if (args == null)
            {
                strPmgServiceAddress = String.Empty;
                fConnect = false;
                fExit = false;
                return;
            }

            // Find startup target first in command line arguments
            Int32 i1AddrArgumentIndex = Array.FindIndex(args, str => String.Equals(str, "/commtask", StringComparison.InvariantCultureIgnoreCase));
            if (i1AddrArgumentIndex >= 0 && i1AddrArgumentIndex < args.Length - 1)
            {
                strPmgServiceAddress = args[i1AddrArgumentIndex + 1];
            }
            else
            {
                strPmgServiceAddress = String.Empty;
            }

            Int32 i1ConnectArgumentIndex = Array.FindIndex(args, str => String.Equals(str, "/connect", StringComparison.InvariantCultureIgnoreCase));
            fConnect = i1ConnectArgumentIndex >= 0;

            Int32 i1ExitArgumentIndex = Array.FindIndex(args, str => String.Equals(str, "/exit", StringComparison.InvariantCultureIgnoreCase));
            fExit = i1ExitArgumentIndex >= 0;
        }
    }
}
