/*
 * Holds the settings for the internal SMTP server: its type, host, port override, NetBIOS name,
 * SSL option, login, password, authentication type, and LDAP address and port. The constructor
 * that takes an oclConfig loads every value from the "Options" section of that config's INI file
 * through m_FromFile, and M_ToFile writes them back. Setting P_ServerType also replaces PLdap with
 * a directory reader that fits the type, so loading from file chooses the reader as a side effect.
 * CMailServerType turns a type into display strings. Derived properties give the effective port
 * and the default priority header name and values for the current type.
 */
using System.Collections.Generic;
using System.Net.NetworkInformation;
using RenroLin;

namespace TalneFen
{
    public class oclInternalMailServer
    {

        public const int TIMEOUT_Smtp_Secs = 60;

        //------------------------------------------------------------------------

        SmtpServerType mServerType;

        /// <summary>
        /// The numeric values are what M_ToFile stores in the INI file and what m_FromFile casts
        /// back, so changing a number would make stored settings read as a different type.
        /// </summary>
        public enum SmtpServerType
        {
            /// <summary>
            /// m_FromFile uses this value when the INI key is missing.
            /// </summary>
            Undefined = -1,             // neither for sure nor to suggest

            OTHER = 0,
            Exch55 = 1,
            DOMINOSMTPMTA = 2,

            DominoR5 = 3,

            Exch2k = 4,
            Exch2k7 = 5,
            Exch2k10 = 6,
            Exch2k13 = 7,
        }

        /// <summary>
        /// Builds the display name, receive-connector label and version text for one server type,
        /// using resource strings for the localized parts.
        /// </summary>
        public class CMailServerType
        {
            public const string PROPNAME_DisplayName = "PName";

            public CMailServerType(SmtpServerType type)
            {
                PType = type;

                switch (type)
                {
                    // Reached for integers that are not enum members, such as an unknown value
                    // cast from the INI file; PName, PReceiveConnName and PVersion then stay null.
                    default:
                        return;

                    case SmtpServerType.Undefined:
                        PName = "(undefined)";
                        PReceiveConnName = PName;
                        PVersion = string.Empty;
                        break;

                    case SmtpServerType.OTHER:
                    // Exch55 and DOMINOSMTPMTA share the OTHER labels, so the UI cannot tell these
                    // three types apart.
                    case SmtpServerType.Exch55:
                    case SmtpServerType.DOMINOSMTPMTA:
                        PName = PmgResources.Properties.Resources.SRVTYPE_Other;
                        PReceiveConnName = PmgResources.Properties.Resources.SRVTYPE_InternalSmtpServer;
                        PVersion = string.Empty;
                        break;

                    case SmtpServerType.DominoR5:
                        // Domino
                        PName = PmgResources.Properties.Resources.SRVTYPE_DominoR5;
                        PReceiveConnName = PmgResources.Properties.Resources.SRVTYPE_Domino;
                        PVersion = "R5/R6/R7/R8/R8.5";
                        break;

                    case SmtpServerType.Exch2k:
                        // Exch2k
                        PReceiveConnName = PmgResources.Properties.Resources.SRVTYPE_VirtualSmtpServer;
                        PVersion = "2003/2000";
                        // PVersion is assigned first because it fills the placeholder of the
                        // Exchange name pattern; for example, Exch2k7 puts "2007" into
                        // SRVTYPE_Exchange20xx.
                        PName = string.Format(
                            PmgResources.Properties.Resources.SRVTYPE_Exchange20xx,
                            PVersion);
                        break;

                    case SmtpServerType.Exch2k7:
                        // Exch2k7
                        PReceiveConnName = PmgResources.Properties.Resources.SRVTYPE_ReceiveConnector;
                        PVersion = "2007";
                        PName = string.Format(
                            PmgResources.Properties.Resources.SRVTYPE_Exchange20xx,
                            PVersion);
                        break;

                    case SmtpServerType.Exch2k10:
                        // Exch2k10
                        PReceiveConnName = PmgResources.Properties.Resources.SRVTYPE_ReceiveConnector;
                        PVersion = "2010";
                        PName = string.Format(
                            PmgResources.Properties.Resources.SRVTYPE_Exchange20xx,
                            PVersion);
                        break;

                    case SmtpServerType.Exch2k13:
                        // Exch2k13
                        PReceiveConnName = PmgResources.Properties.Resources.SRVTYPE_ReceiveConnector;
                        PVersion = "2013 / 2016";
                        PName = string.Format(
                            PmgResources.Properties.Resources.SRVTYPE_Exchange20xx,
                            PVersion);
                        break;
                }
            }               // ctor

            public SmtpServerType PType { get; set; }
            public string PName { get; private set; }
            public string PReceiveConnName { get; private set; }
            public string PVersion { get; private set; }

            /// <summary>
            /// Lists selectable types, newest Exchange first; the wizard list leaves out Exch2k,
            /// and neither list offers Undefined, Exch55 or DOMINOSMTPMTA.
            /// </summary>
            public static List<CMailServerType> PList(bool fForWizard)
            {
                List<CMailServerType> list = new List<CMailServerType>();

                list.Add(new CMailServerType(SmtpServerType.Exch2k13));
                list.Add(new CMailServerType(SmtpServerType.Exch2k10));
                list.Add(new CMailServerType(SmtpServerType.Exch2k7));
                if (!fForWizard)
                    list.Add(new CMailServerType(SmtpServerType.Exch2k));
                list.Add(new CMailServerType(SmtpServerType.DominoR5));
                list.Add(new CMailServerType(SmtpServerType.OTHER));

                return list;
            }            // PList
        }               // CMailServerType


        oclConfig moConfig;

        /// <summary>
        /// These key names are the stored INI identifiers; renaming one makes existing files read
        /// as missing and fall back to defaults.
        /// </summary>
        const string INIPARM_SMTP_SERVER_TYPE = "Local smtp server type";

        const string INIPARM_EXCHANGE_SERVER_IPNAME = "ExchangeServer IP Name";

        const string INIPARM_IP_Port_Override = "Internal mail server SMTP port override";

        const string INIPARM_EXCHANGE_SERVER_NBNAME = "ExchangeServer NetbiosName";

        const string INIPARM_LDAP_SERVER_IpAddr = "IP Address to access mail server directory";
        const string INIPARM_LDAP_SERVER_Port = "LDAP port number";

        const string INIPARM_EXCHANGE_SmtpLogin = "ExchangeServer Login";
        const string INIPARM_EXCHANGE_SmtpPassword = "ExchangeServer Password";

        const string INIPARM_EXCHANGE_SmtpAuthType = "ExchangeServer Auth type";

        const string INIPARM_YMS_SSL = "Use SSL to internal mail server";

        /// <summary>
        /// Any non-empty NetBIOS name makes P_IsLocal false, and this marker is the value the
        /// P_IsLocal setter writes.
        /// </summary>
        const string SMTP_NOT_LOCAL = "not local";


        /// <summary>
        /// Loads at once, so the object reflects the INI file as soon as it is created.
        /// </summary>
        public oclInternalMailServer(oclConfig oConfig)
        {
            moConfig = oConfig;
            MRefresh();
        }            // ctor

        /// <summary>
        /// Reads nothing: mServerType keeps its zero default (OTHER, not Undefined), and PLdap
        /// stays null because the P_ServerType setter never runs.
        /// </summary>
        public oclInternalMailServer()
        {
        }


        /// <summary>
        /// Re-reading overwrites every property, including changes not yet saved with M_ToFile.
        /// </summary>
        public void MRefresh()
        {
            m_FromFile();
        }            // MRefresh


        //---- Public properties ---------------------------------------------------

        public SmtpServerType P_ServerType {
            get
            {
                return mServerType;
            }
            // Each assignment builds a new PLdap even for the same type, which discards any
            // addresses the previous reader collected.
            set
            {
                mServerType = value;
                MAffectLdapClass();
            }
        }

        public CMailServerType PMailServerType
        {
            get
            {
                // Returns a fresh object on each call, so changes to its PType do not affect this
                // server.
                return new CMailServerType(mServerType);
            }
        }

        public string P_strSendIncomingTo { get; set; }
        /// <summary>
        /// Zero means no override; P_intSendIncomingToPort then falls back to the protocol default.
        /// </summary>
        public int P_intSendIncomingToPortForConfig { get; set; }

        public string P_strNetbiosName { get; set; }

        //-------------------------------------

        public int P_intSendIncomingToPort
        {
            get
            {
                // For example, 0 yields oclConfig.DefaultPort for the current SSL option and SMTP,
                // while 2525 is returned unchanged.
                return (P_intSendIncomingToPortForConfig == 0)
                    ? oclConfig.DefaultPort(P_enumUseSSL, oclConfig.oeMailProtocol.SMTP)
                    : P_intSendIncomingToPortForConfig;
            }
        }

        public oclVBSmtpClient.LannetraSmtpAuthentication P_enumSmtpAuth { get; set; }

        public oclVBSmtpClient.SSLOption P_enumUseSSL { get; set; }

        public string P_strSmtpLogin { get; set; }
        public string P_strSmtpPwd { get; set; }

        public string P_strLdapSrvIpAddr { get; set; }

        public int P_intLdapSrvPort { get; set; }

        public int PintMaxMsgSize { get; set; }

        public oclConfig PConfig { get { return moConfig; } }


        //---------------------------------------------------------------

        public bool P_IsNotConfigured {
            get
            {
                // The server counts as unconfigured whenever no host is set, whatever the other
                // settings hold.
                return string.IsNullOrEmpty(P_strSendIncomingTo);
            }
        }


        public bool P_IsLocal {
            get
            {
                // Local needs both an empty NetBIOS name and a set host, so setting P_IsLocal to
                // true while the host is empty still reads back false.
                return string.IsNullOrEmpty(P_strNetbiosName)
                    && !string.IsNullOrEmpty(P_strSendIncomingTo);
            }
            set
            {
                if (value)
                    P_strNetbiosName = string.Empty;
                else
                    P_strNetbiosName = SMTP_NOT_LOCAL;
            }
        }


        public string P_DefaultPriHeaderName {
            get
            {
                // Only Exchange 2007 and later use the Importance header; all other types,
                // including Exch2k and Domino, get X-Priority.
                switch (P_ServerType)
                {
                    case SmtpServerType.Exch2k7:
                    case SmtpServerType.Exch2k10:
                    case SmtpServerType.Exch2k13:
                        return "Importance";
                }

                return "X-Priority";
            }            // P_DefaultPriHeaderName
        }


        public string P_DefaultPriHiValue {
            get
            {
                // Pairs with P_DefaultPriHeaderName: "high" for Importance, "1" for X-Priority.
                switch (P_ServerType)
                {
                    case SmtpServerType.Exch2k7:
                    case SmtpServerType.Exch2k10:
                    case SmtpServerType.Exch2k13:
                        return "high";
                }

                return "1";
            }            // P_DefaultPriHiValue
        }


        public string P_DefaultPriLoValue {
            get
            {
                // Pairs with P_DefaultPriHeaderName: "low" for Importance, "5" for X-Priority.
                switch (P_ServerType)
                {
                    case SmtpServerType.Exch2k7:
                    case SmtpServerType.Exch2k10:
                    case SmtpServerType.Exch2k13:
                        return "low";
                }

                return "5";
            }            // P_DefaultPriLoValue
        }




        /// <summary>
        /// Reads every setting from the "Options" section. Missing keys give these defaults: type
        /// Undefined (so no PLdap), empty host, port override 0, NoSSL, authentication -1 and LDAP
        /// port 389.
        /// </summary>
        void m_FromFile()
        {
            GenUtilC.oclIniReader ini = new GenUtilC.oclIniReader(moConfig.ConfigIniFile);

            // The integer is cast without a range check, so an unknown number is kept as the type;
            // CMailServerType then gives null labels and MAffectLdapClass sets no reader.
            P_ServerType = (SmtpServerType)ini.ReadInteger(
                "Options", INIPARM_SMTP_SERVER_TYPE, (int)SmtpServerType.Undefined);               // default

            P_strSendIncomingTo = ini.ReadString(
                "Options", INIPARM_EXCHANGE_SERVER_IPNAME, string.Empty);
            P_intSendIncomingToPortForConfig = ini.ReadInteger(
                "Options", INIPARM_IP_Port_Override, 0);

            P_strNetbiosName = ini.ReadString(
                "Options", INIPARM_EXCHANGE_SERVER_NBNAME, string.Empty);

            P_enumUseSSL = oclConfig.StringToSslOption(ini.ReadString(
                "Options", INIPARM_YMS_SSL, oclConfig.SslOptionToString(oclVBSmtpClient.SSLOption.NoSSL, false)), false);                // default

            P_strSmtpLogin = ini.ReadString(
                "Options", INIPARM_EXCHANGE_SmtpLogin, string.Empty);
            // The stored password passes through oclConfig.Schluessel with false when read and
            // with true in M_ToFile.
            P_strSmtpPwd = oclConfig.Schluessel(
                ini.ReadString(
                "Options", INIPARM_EXCHANGE_SmtpPassword, string.Empty), false);

            // The -1 default is cast into the authentication enum as it is.
            P_enumSmtpAuth = (oclVBSmtpClient.LannetraSmtpAuthentication
                )ini.ReadInteger("Options",
                INIPARM_EXCHANGE_SmtpAuthType,
                -1);                // default

            P_strLdapSrvIpAddr = ini.ReadString(
                "Options", INIPARM_LDAP_SERVER_IpAddr, string.Empty);

            P_intLdapSrvPort = ini.ReadInteger(
                "Options", INIPARM_LDAP_SERVER_Port, 389);
        }            // m_FromFile


        public bool M_ToFile()
        {
            bool fSuccess = true;

            GenUtilC.oclIniReader ini = new GenUtilC.oclIniReader(moConfig.ConfigIniFile);

            // The non-short-circuit & makes every Write run even after one fails; the result is
            // true only if all ten writes succeed.
            return fSuccess
                & ini.Write("Options",
                INIPARM_SMTP_SERVER_TYPE, (int)P_ServerType)

                & ini.Write("Options",
                INIPARM_EXCHANGE_SERVER_NBNAME, P_strNetbiosName)

                & ini.Write("Options",
                INIPARM_EXCHANGE_SERVER_IPNAME, P_strSendIncomingTo)

                & ini.Write("Options",
                INIPARM_IP_Port_Override, P_intSendIncomingToPortForConfig)

                & ini.Write("Options",
                INIPARM_YMS_SSL, oclConfig.SslOptionToString(P_enumUseSSL, false))

                & ini.Write("Options",
                INIPARM_EXCHANGE_SmtpLogin, P_strSmtpLogin)

                & ini.Write("Options",
                INIPARM_EXCHANGE_SmtpPassword, oclConfig.Schluessel(P_strSmtpPwd, true))

                & ini.Write("Options",
                INIPARM_EXCHANGE_SmtpAuthType, (int)P_enumSmtpAuth)

                & ini.Write("Options",
                INIPARM_LDAP_SERVER_IpAddr, P_strLdapSrvIpAddr)

                & ini.Write("Options",
                INIPARM_LDAP_SERVER_Port, P_intLdapSrvPort);
        }            // M_ToFile


        void MAffectLdapClass()
        {
            // Domino R5 gets the Domino directory reader, and every Exchange 2000 or later type
            // gets the Active Directory reader; all other types, including Exch55, get none.
            switch (P_ServerType)
            {
                case SmtpServerType.Undefined:
                case SmtpServerType.OTHER:
                case SmtpServerType.Exch55:
                case SmtpServerType.DOMINOSMTPMTA:
                    PLdap = null;
                    break;

                case SmtpServerType.DominoR5:
                    PLdap = new oclLdapDomino();
                    break;

                case SmtpServerType.Exch2k:
                case SmtpServerType.Exch2k7:
                case SmtpServerType.Exch2k10:
                case SmtpServerType.Exch2k13:
                    PLdap = new oclLdapAdsi();
                    break;

                default:
                    PLdap = null;
                    break;
            }                // switch ServerType
        }            // MAffectLdapClass


        /// <summary>
        /// This field is null for types that have no directory lookup, so callers need to check it
        /// before use.
        /// </summary>
        public oclLdap PLdap = null;

    }            // oclInternalMailServer
}
