/*
 * Collects SMTP addresses from the Active Directory domain this machine belongs to.
 * M_ConnectAndSearch finds the domain with GetCurrentAdDomain, binds with secure authentication,
 * and searches with the address-list filter, optionally ANDed with a caller query, fetching only
 * proxyAddresses. When more than 1999 entries match, it retries first without public folders and
 * then without contacts, noting each step in PErrMessage. isSmtpAddr turns each proxy value into a
 * plain address or rejects it, and a failed search leaves PSmtpAddresses null.
 */
using System;
using System.DirectoryServices;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace TalneFen
{
    public class oclLdapAdsi:oclLdap
    {

        public const string DIRECTORYACCESS = "Active Directory";

        const string LDAPCONDITION_PFolder
            = @"(objectCategory=publicFolder)";

        const string LDAPCONDITION_Contacts
            = @"(&(objectCategory=person)(objectClass=contact))";

        const string LDAPATTRIB_ProxyAddresses
            = @"proxyAddresses";


        /// <summary>
        /// Matches entries that have a mail nickname and are users with or without a mailbox,
        /// contacts, groups or public folders. The contact and public-folder parts are exactly the
        /// LDAPCONDITION texts, which lets Replace remove them.
        /// </summary>
        static string P_GlobalAddrListLdapFilter()
        {
            return "(& (mailnickname=*) " +
                "(| (&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))" +
                "(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))" +
                "(&(objectCategory=person)(objectClass=contact))" +
                "(objectCategory=group)" +
                "(objectCategory=publicFolder)" +
                " )" +
                ")";
        }


        /// <summary>
        /// Returns the text after the "SMTP:" prefix or null. The case-insensitive test accepts
        /// both upper- and lower-case prefixes, and values with other prefixes return null.
        /// </summary>
        static string isSmtpAddr(string strProxyAddr)
        {
            if (strProxyAddr == null)
                return null;

            if (!strProxyAddr.StartsWith("SMTP:", System.StringComparison.InvariantCultureIgnoreCase))
                return null;

            string s = strProxyAddr.Substring(5);

            // filter out noise addresses
            if (Regex.IsMatch(s, @"^globalevents.{0,1}@", RegexOptions.IgnoreCase))
                return null;
            if (Regex.IsMatch(s, @"^oabversion.{0,2}@", RegexOptions.IgnoreCase))
                return null;
            if (Regex.IsMatch(s, @"^internal.{0,1}@", RegexOptions.IgnoreCase))
                return null;
            if (Regex.IsMatch(s, @"^schema.{0,1}@", RegexOptions.IgnoreCase))
                return null;

            //-------

            if (Regex.IsMatch(s, @"^.{1,50}@", RegexOptions.IgnoreCase))
                return s;

            return null;
        }               // isSmtpAddr


        public static string AddressCrit(string strSmtpAddr)
        {
            // Produces a proxyAddresses criterion that callers can pass as strSupplQuery to narrow
            // a search to one address.
            return string.Format("{0}=smtp:{1}", LDAPATTRIB_ProxyAddresses, strSmtpAddr);
        }           // AddressCrit



        public void M_ConnectAndSearch(string strSupplQuery)
        {
            // Only the errors are reset here; if the domain check below fails, PSmtpAddresses
            // keeps the result of the previous call.
            PErrMessage = null;

            string strCurDomain = GetCurrentAdDomain();
            if (string.IsNullOrEmpty(strCurDomain))
            {
                AddToErrMsg("This machine is not member of an Active Directory domain.");
                return;
            }

            DirectoryEntry ldapConnection = new DirectoryEntry(string.Format("LDAP://{0}",
                                                                strCurDomain));
            ldapConnection.AuthenticationType = AuthenticationTypes.Secure;

            string strQuery;
            if (string.IsNullOrEmpty(strSupplQuery))
                strQuery = P_GlobalAddrListLdapFilter();
            else
                strQuery = string.Format("(& ({0})", strSupplQuery)
                        + string.Format(" ({0}) )", P_GlobalAddrListLdapFilter());

            bool fTakePFolder_First = true;
            bool fTakeContact_First = true;

            DirectorySearcher searcher = null;
            while (true)
            {
                try
                {
                    searcher = new DirectorySearcher(ldapConnection, strQuery, new string[] {LDAPATTRIB_ProxyAddresses});
                    // Setting a page size makes the search page through results, so counts above a
                    // single server reply can come back.
                    searcher.PageSize = 2000;

                    // The full search runs here only to count the matches and runs again below to
                    // read them.
                    int intTotalEntries2 = searcher.FindAll().Count;

                    // For example, 2500 matches drop the public folders and retry; if 2100 still
                    // match, contacts are dropped and the search retries; if it is still over,
                    // both flags are spent and the loop ends, leaving the cap below to cut the
                    // list.
                    if (intTotalEntries2 > 1999)
                    {
                        if (fTakePFolder_First)
                        {
                            // Removing the text leaves an empty slot inside the OR, and the other
                            // alternatives still apply.
                            strQuery = strQuery.Replace(LDAPCONDITION_PFolder, string.Empty);
                            fTakePFolder_First = false;
                            AddToErrMsg(string.Format(
                                "Too many directory entries ({0}). SMTP addresses of Public Folders have been excluded.", intTotalEntries2));
                            continue;
                        }

                        if (fTakeContact_First)
                        {
                            strQuery = strQuery.Replace(LDAPCONDITION_Contacts, string.Empty);
                            fTakeContact_First = false;
                            AddToErrMsg(string.Format(
                                "Too many directory entries ({0}). SMTP addresses of Contacts have been excluded.", intTotalEntries2));
                            continue;
                        }
                    }
                    break;
                }
                catch (Exception e)
                {
                    AddToErrMsg(string.Format("LDAP connect and search, LDAP query exception: {0}", e.Message));
                    // A null searcher is the failure signal checked right after the loop.
                    searcher = null;
                    break;
                }
            }
            if (searcher == null)
            {
                PSmtpAddresses = null;
                return;
            }

            PSmtpAddresses = new List<string>();
            int intIndex = 0;
            foreach (System.DirectoryServices.SearchResult result in searcher.FindAll())
            {

                intIndex++;
                // Reading stops at the 2000th result, and the addresses gathered so far are kept.
                if (intIndex > 1999)
                {
                    AddToErrMsg(string.Format(
                        "Too many directory entries. Only the first {0} are included in the list.", intIndex));
                    return;
                }

                // Errors on one entry are ignored, so one bad entry does not end the scan.
                try
                {

                    if (result.Properties.Contains(LDAPATTRIB_ProxyAddresses))
                    {
                        foreach (string entry in result.Properties[LDAPATTRIB_ProxyAddresses])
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

        }               // M_ConnectAndSearch



        public static string GetCurrentAdDomain()
        {
            // The domain comes from the machine's IP configuration, not from a directory query;
            // "(none)" and an empty name both give an empty result.
            System.Net.NetworkInformation.IPGlobalProperties properties
                = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties();

            return properties.DomainName == "(none)" ? string.Empty : properties.DomainName;   // Mono on Linux: the NIS marker for no domain
        }        // GetCurrentAdDomain
        

    }     // oclLdapAdsi
}
