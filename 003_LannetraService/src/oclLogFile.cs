/*
 * Appends tab-separated lines to text log files, with one record kind per instance: connection
 * summaries, incoming messages or outgoing messages. The constructor fixes the kind and the
 * rotation period and makes sure the log directory exists. Each public method checks that it
 * matches the instance kind and builds one line. Under a per-instance lock it then calls
 * GetFilenameAndPrep, which derives the current file name from the kind and the date and writes a
 * header line when the file is new. Write failures surface as exceptions that name the log
 * directory.
 */
using System;
using System.IO;
using TalneFen;
using GenUtilC;
using System.Linq;

namespace Lannetra.Service
{
    /// <summary>
    /// Maintains/writes log files. As of version 10.4 (dec 2016: 2 log files types, separating connections and messages. Info actually written in the file is governed by user options.
    ///     Two possible log files: connections and messages. All info on incoming and outgoing messages and 
    /// connections is written to separate files (tab-delimited--can be imported in Access or in Excel).
    /// </summary>
    public class oclLogFile
    {
        /// <summary>
        /// Column separator. Every field in a data line and in the header is joined with a tab, so
        /// tab-delimited imports keep the columns aligned.
        /// </summary>
        private const char SEP = '\t';

        private string mstrLogDirPath;
        private oclOptions.CLogging moLogging;

        /// <summary>
        /// Serialises the existence check, the header write and the append for this instance, so
        /// two threads cannot both write a header into a new file.
        /// </summary>
        private object syncLock = new object();

        public oclLogFile(oclConfig oConfig, oclOptions.CLogging oLogging, oclOptions.CLogging.LogType enuType, oclOptions.CLogging.LogPeriod enuPeriod)
        {
            moLogging = oLogging;
            PType = enuType;
            PPeriod = enuPeriod;

            // If the directory can't be checked or created, the constructor throws and uses
            // whatever text MCheckCreateLogDir put into the out value as the message, so a
            // half-built logger is never returned.
            if (!oConfig.MCheckCreateLogDir(out mstrLogDirPath))
            {
                throw new Exception(mstrLogDirPath);
            }
        }

        public oclOptions.CLogging.LogPeriod PPeriod { get; private set; }
        public oclOptions.CLogging.LogType PType { get; private set; }

        public void MLogConnect(DateTime datBegin, double dblMinutes, int intNbMsgRecv, long lngSzMsgRecv, int intNbMsgSent, long lngSzMsgSent)
        {
            // Each logging method works only on an instance of its own kind; calling it on an
            // instance of another kind throws.
            if (PType != oclOptions.CLogging.LogType.Connect)
            {
                throw new Exception("Invalid use !");
            }

            // Convert.ToInt64 rounds the duration to the nearest whole minute, with halves going
            // to the even number: 1.4 logs 1, 2.5 logs 2 and 2.6 logs 3.
            string strLine = DateToStr(datBegin) + SEP.ToString() +
                                    Convert.ToInt64(dblMinutes).ToString() +
                                    SEP.ToString() + intNbMsgRecv.ToString() +
                                    SEP.ToString() + lngSzMsgRecv.ToString() +
                                    SEP.ToString() + intNbMsgSent.ToString() +
                                    SEP.ToString() + lngSzMsgSent.ToString();

            try
            {
                lock (syncLock)
                {
                    File.AppendAllLines(GetFilenameAndPrep(), new string[] { strLine });
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Write connection log in {mstrLogDirPath}: {ex.Message}");
            }
        }

        public void MLogInbound(string strPop3AccountKey,
            string strFrom, string strToOrig, string strCcOrig, /* All recipients is separated into To and Cc here */
            string strFwdTo /* To+ClGroup-<from groupname>+RecipMap-<to name>), possibly two-row */,
            string strSubject, int intSize, string strOrigIP)
        {
            if (PType != oclOptions.CLogging.LogType.Incoming || moLogging == null)
            {
                throw new Exception("Invalid use !");
            }

            // Addresses have non-printing characters removed, while the subject gets a space in
            // their place. The account key, the forward list and the IP are written as given.
            strFrom = oclUtilC.ReplaceNonPrinting(strFrom, string.Empty);
            strToOrig = oclUtilC.ReplaceNonPrinting(strToOrig, string.Empty);
            strCcOrig = oclUtilC.ReplaceNonPrinting(strCcOrig, string.Empty);
            strSubject = oclUtilC.ReplaceNonPrinting(strSubject, " ");
            // PLogIncoming[1] to [4] switch the sender, recipient, subject and origin IP columns;
            // when a flag is off the column stays but is empty. Both branches of the recipient
            // part emit four separators: three columns plus the blank one that matches the double
            // separator in the header. Column positions therefore don't change with the options.
            // The size is always written.
            string strLine = DateToStr(DateTime.Now) + SEP.ToString() + strPop3AccountKey + SEP.ToString() +
                                    (moLogging.PLogIncoming[1] ? strFrom : string.Empty) + SEP.ToString() +
                                    (moLogging.PLogIncoming[2] ? strToOrig + SEP.ToString() + strCcOrig + SEP.ToString() + strFwdTo + SEP.ToString() : SEP.ToString() + SEP.ToString() + SEP.ToString()) + SEP.ToString() +
                                    (moLogging.PLogIncoming[3] ? strSubject : string.Empty) + SEP.ToString() +
                                    intSize.ToString() + SEP.ToString() +
                                    (moLogging.PLogIncoming[4] ? strOrigIP : string.Empty);

            try
            {
                lock (syncLock)
                {
                    File.AppendAllLines(GetFilenameAndPrep(), new string[] { strLine });
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Write incoming log in {mstrLogDirPath}: {ex.Message}");
            }
        }

        public void MLogOutbound(string strFrom, string strTo, string strSubject, long intSize)
        {
            if (PType != oclOptions.CLogging.LogType.Outgoing || moLogging == null)
            {
                throw new Exception("Invalid use !");
            }

            strSubject = oclUtilC.ReplaceNonPrinting(strSubject, " ");
            // Same scheme as incoming: PLogOutgoing[1] to [3] blank out the sender, recipient and
            // subject columns, and the size is always written.
            string strLine = DateToStr(DateTime.Now) + SEP.ToString() +
                                    (moLogging.PLogOutgoing[1] ? strFrom : string.Empty) + SEP.ToString() +
                                    (moLogging.PLogOutgoing[2] ? strTo : string.Empty) + SEP.ToString() +
                                    (moLogging.PLogOutgoing[3] ? strSubject : string.Empty) + SEP.ToString() +
                                    intSize.ToString();

            try
            {
                lock (syncLock)
                {
                    File.AppendAllLines(GetFilenameAndPrep(), new string[] { strLine });
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Write outgoing log in {mstrLogDirPath}: {ex.Message}");
            }
        }

        /// <summary>
        /// Builds the current path and, if the file isn't there yet, creates it with the header
        /// line. Because this runs inside the caller's lock, the header is written once, before the
        /// first data line.
        /// </summary>
        private string GetFilenameAndPrep()
        {
            string strFilepath = Path.Combine(mstrLogDirPath, Filename());
            if (!File.Exists(strFilepath))
            {
                WriteFirstLine(strFilepath);
            }

            return strFilepath;
        }

        /// <summary>
        /// The kind name plus a date stamp: yyyy-MM-dd for daily and yyyy-MM for monthly rotation.
        /// A new file therefore starts when the day or month of the local clock changes; for
        /// example, a monthly connection log is Connect, then the year and month, then .txt. An
        /// unset kind or period throws.
        /// </summary>
        private string Filename()
        {
            string strRetv = string.Empty;
            switch (PType)
            {
                case oclOptions.CLogging.LogType.Incoming:
                    strRetv = "Incoming";
                    break;
                case oclOptions.CLogging.LogType.Outgoing:
                    strRetv = "Outgoing";
                    break;
                case oclOptions.CLogging.LogType.Connect:
                    strRetv = "Connect";
                    break;
                default:
                    throw new Exception("CLogfile: PType not set");
            }

            switch (PPeriod)
            {
                case oclOptions.CLogging.LogPeriod.Daily:
                    strRetv += DateTime.Now.ToString("yyyy-MM-dd");
                    break;
                case oclOptions.CLogging.LogPeriod.Monthly:
                    strRetv += DateTime.Now.ToString("yyyy-MM");
                    break;
                default:
                    throw new Exception("CLogfile: PPeriod not set");
            }
            return strRetv + ".txt";
        }

        /// <summary>
        /// Writes the column header and replaces any existing content; it is only called when the
        /// file does not exist. The incoming header has an empty column after Forwarded To to match
        /// the data lines.
        /// </summary>
        private void WriteFirstLine(string strFileName)
        {
            string strLine = string.Empty;
            switch (PType)
            {
                case oclOptions.CLogging.LogType.Incoming:
                    strLine = "date - time" + SEP + "POP3 server/account" + SEP + "From" + SEP + "To (orig.)" + SEP + "Cc (orig.)" + SEP + "Forwarded To" + SEP + SEP + "Subject" + SEP + "Size (bytes)" + SEP + "Orig. IP Addr.";
                    break;
                case oclOptions.CLogging.LogType.Outgoing:
                    strLine = "date - time" + SEP + "From" + SEP + "To" + SEP + "Subject" + SEP + "Size (bytes)";
                    break;
                case oclOptions.CLogging.LogType.Connect:
                    strLine = "date - time" + SEP + "duration (min.)" + SEP + "Incoming (count)" + SEP + "Incoming (kB)" + SEP + "Outgoing (count)" + SEP + "Outgoing (kB)";
                    break;
            }
            File.WriteAllLines(strFileName, new string[] { strLine });
        }

        /// <summary>
        /// Uses the local culture's short date and long time, so the text depends on the machine's
        /// regional settings.
        /// </summary>
        private string DateToStr(DateTime dat)
        {
            return dat.ToShortDateString() + " " + dat.ToLongTimeString();
        }
    }
}
