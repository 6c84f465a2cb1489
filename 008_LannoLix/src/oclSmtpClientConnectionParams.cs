using System;
using System.Linq;

namespace LannoLix
{
    /// <summary>
    /// Container of parameters that can be piped from the Server-object to an SmtpClinet-object
    /// when this last is created to serve an incoming connection.
    /// </summary>
    public class oclSmtpClientConnectionParams
    {
        private const string HEADER_PRIORITY_Default    = "X-Priority:";
        public const string OUTQFILE_Prefix             = "Lannetra";
        private const string OUTQFILE_Ext               = "tmp";

        public bool P_fRaiseDebugEvent      { get; set; } // produce debugging events
        public bool PDebug                  { get; set; } // produce real debugging log: ususaly this is false
        public bool P_fSaveToDisk           { get; set; }
        public bool P_fSupportEsmtp         { get; set; }
        public bool P_fSupportDSN           { get; set; }
        public int  P_intMaxSize            { get; set; }
        public bool P_fAvailable            { get; set; }
        public bool P_fLogSmtpDialog        { get; set; }
        public string P_strTraceFile        { get; set; }       // file for the SMTP-Dialog log
        public bool P_fSpecialTrace         { get; set; }
        public TalneFen.oclOutgoing POutgoing { get; private set; }
        public string P_strLicKeyID         { get; set; }
        public bool P_fSpecialBadResponse   { get; set; }

        /// <summary>
        /// The Priority-Header that this SMTP-Server looks in the DATA segment of the RFC822
        /// </summary>
        public string P_HeaderPriority
        {
            get { return mstrHeaderPriority; }
            set
            {
                // A null or empty value is ignored, so the previous header, "X-Priority:" by
                // default, stays in force.
                if (!string.IsNullOrEmpty(value))
                {
                    mstrHeaderPriority = value;
                    // The trailing colon is added here so the stored header always ends with ':'.
                    if (!mstrHeaderPriority.EndsWith(':'.ToString())) // must have suffix!!
                    {
                        mstrHeaderPriority += ":";
                    }
                }
            }
        }
        private string mstrHeaderPriority = HEADER_PRIORITY_Default; // mstrHeaderPriority



        public oclSmtpClientConnectionParams(TalneFen.oclOutgoing oOutgoing)
        {
            this.P_fAvailable = true;
            this.P_fSupportEsmtp = true;
            this.P_fSpecialBadResponse = false;
            this.POutgoing = oOutgoing;
        }

        /// <summary>
        /// Answer the Multiline-answer to EHLO
        /// </summary>
        public string EHLO_Reply()
        {
            int sIx;
            // Three slots hold the greeting, the optional DSN line and the SIZE line. sIx ends at
            // 1 or 2 and is the index of the last filled slot.
            string[] aParm = new string[3];
            aParm[0] = "PYTHEAS.MailGate\r\n";
            sIx = 0;
            if (this.P_fSupportDSN)
            {
                sIx += 1;
                aParm[sIx] = "DSN\r\n";
            }
            sIx += 1;
            // A max size of 0 advertises SIZE without a number, meaning no fixed limit is
            // announced.
            aParm[sIx] = this.P_intMaxSize == 0 ? "SIZE\r\n" : string.Format("SIZE {0}\r\n", this.P_intMaxSize);

            string rtn = string.Empty;
            // Each line but the last gets the "250-" continuation prefix and the last gets "250 ",
            // so the client knows the reply has ended. With DSN off, index 0 reads "250-" and
            // index 1 reads "250 SIZE".
            for (int i = 0; i <= sIx; i++)
            {
                if (i == sIx)
                { rtn += "250 "; }
                else
                { rtn += "250-"; }
                rtn += aParm[i];
            }
            return rtn;
        }


        /// <summary>
        /// Finden den Namen fuer eine neue QED-Message mit Hilfe einas Zufalls-generatfors.
        /// Die File wird dann im spaeteren Verlauf der Verarbeitung angelegt.
        /// </summary>
        public static string MFileNameForNewQedMsg(string strOutQFolder)
        {
            string rtn = string.Empty;
            // At most three random names are tried. If all three exist, the last one is still
            // returned, so the caller may get a name that is already taken.
            for (int i = 0; i < 3; i++)
            {
                // The random name's own extension is dropped and the rest is upper-cased, giving
                // "Lannetra" + name + ".tmp".
                rtn = System.IO.Path.Combine(strOutQFolder, OUTQFILE_Prefix + System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetRandomFileName()).ToUpper() + "." + OUTQFILE_Ext);
                if (!System.IO.File.Exists(rtn)) break;
            }
            return rtn;
        }
    }
}
