/*
 * Base for the directory readers: subclasses fill PSmtpAddresses from a search and collect
 * problems in PErrMessage, which AddToErrMsg creates on first use, so it stays null when nothing
 * was reported.
 */
using System.Collections.Generic;
using System.DirectoryServices;
using System.Security.Cryptography.X509Certificates;

namespace TalneFen
{
    public class oclLdap
    {
        public const int DEFAULT_Port = 389;

        public List<string> PSmtpAddresses { get; set; }        // list of smtp address strings

        public List<string> PErrMessage { get; set; }           // list of error messages


        protected void AddToErrMsg(string strErrMsg)
        {
            if (PErrMessage == null)
                PErrMessage = new List<string>();

            PErrMessage.Add(strErrMsg);
        }            // AddToErrMsg
    }            // oclLdap
}
