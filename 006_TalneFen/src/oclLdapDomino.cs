/*
 * Reads addresses from a Domino directory over LDAP at a given server and port, binding
 * anonymously. The search matches every entry with a cn, optionally combined with a caller query,
 * and fetches only the mail and shortname attributes. Every non-empty value of either attribute is
 * added to PSmtpAddresses, for at most 1999 entries, and failures are recorded in PErrMessage.
 */
using System;
using System.DirectoryServices;
using System.Net.Security;
using System.Net.Sockets;
using System.Collections.Generic;

namespace TalneFen
{
    public class oclLdapDomino:oclLdap
    {

        public const string DIRECTORYACCESS = "Domino Directory";

        const string LDAPATTRIB_Mail = "mail";
        const string LDAPATTRIB_ShortName = "shortname";

        static string P_GlobalAddrListLdapFilter()
        {
            return "cn=*";
        }

        static string[] P_AttributeList()
        {
            return new string[] { LDAPATTRIB_Mail, LDAPATTRIB_ShortName };
        }

        /// <summary>
        /// No SMTP check is made: any non-empty value is returned unchanged, so short names enter
        /// the list as they are.
        /// </summary>
        static string isSmtpAddr(string strProxyAddr)
        {
            if (strProxyAddr == null)
                return null;

            if (string.IsNullOrEmpty(strProxyAddr))
                return null;

            string s = strProxyAddr;

            return s;
        }               // isSmtpAddr


        public static string AddressCrit(string strSmtpAddr)
        {
            // Builds a mail-attribute criterion that callers can pass as strSupplQuery to look up
            // one address.
            return string.Format("{0}={1}", LDAPATTRIB_Mail, strSmtpAddr);
        }           // AddressCrit



        public void M_ConnectAndSearch(string strServer, int intPort, string strSupplQuery)
        {
            // PSmtpAddresses is not reset here, so an early return leaves the previous result in
            // place.
            PErrMessage = null;

            DirectoryEntry ldapConnection = new DirectoryEntry(string.Format("LDAP://{0}:{1}", strServer, intPort));
            ldapConnection.AuthenticationType = AuthenticationTypes.Anonymous;

            string strQuery;
            if (string.IsNullOrEmpty(strSupplQuery))
                strQuery = P_GlobalAddrListLdapFilter();
            else
                strQuery = string.Format("& ({0}) ({1})", strSupplQuery, P_GlobalAddrListLdapFilter());

            DirectorySearcher searcher = null;
            SearchResultCollection resultCol = null;
            try
            {
                searcher = new DirectorySearcher(ldapConnection, strQuery, P_AttributeList());
                // The server is asked to stop the search after ten seconds.
                searcher.ServerTimeLimit = new TimeSpan(0,0,10);

                resultCol = searcher.FindAll();
                int i = searcher.FindAll().Count;
            }
            catch (Exception e)
            {
                AddToErrMsg(string.Format("LDAP connect and search, LDAP query exception: {0}", e.Message));
                // resultCol is set only after the first FindAll succeeds; if that call throws, the
                // method returns, but an exception from the counting call lets the scan below go
                // ahead.
                if (resultCol == null)
                    return;
            }
            if (searcher ==null)
                return;

            PSmtpAddresses = new List<string>();
            int intIndex = 0;

            try
            {
                foreach (System.DirectoryServices.SearchResult result in searcher.FindAll())
                {

                    intIndex++;
                    // Reading stops at the 2000th result, and the addresses gathered so far are
                    // kept.
                    if (intIndex > 1999)
                    {
                        AddToErrMsg(string.Format(
                            "Too many directory entries. Only the first {0} are included in the list.", intIndex));
                        break;
                    }

                    try
                    {

                        if (result.Properties.Contains(LDAPATTRIB_Mail))
                        {
                            // Mail values are added before shortname values, so each entry's mail
                            // addresses come first in the list.
                            foreach (string entry in result.Properties[LDAPATTRIB_Mail])
                            {
                                string smtpAddr = isSmtpAddr(entry);
                                if (smtpAddr != null)
                                    PSmtpAddresses.Add(smtpAddr);
                            }
                        }

                        {
                            foreach (string entry in result.Properties[LDAPATTRIB_ShortName])
                            {
                                string smtpAddr = isSmtpAddr(entry);
                                if (smtpAddr != null)
                                    PSmtpAddresses.Add(smtpAddr);
                            }
                        }

                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception e)
            {
                // A failure during enumeration is recorded, and the addresses collected before it
                // stay in PSmtpAddresses.
                AddToErrMsg(string.Format("LDAP connect: {0}", e.Message));
            }
        }               // M_ConnectAndSearch

    }     // oclLdapDomino
}
