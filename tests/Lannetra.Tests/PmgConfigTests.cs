/*
 * Tests loading and saving the gateway configuration through oclPmgConfig. An ini text with two
 * POP3 accounts, three recipients and outgoing settings is placed in a folder, with a rules XML
 * file beside it. Folder and Load are internal helpers, and every test disposes its folder through
 * a using block. The tests check four things: cross-references between accounts, recipients and
 * rules resolve to the same objects; service mode adds routing data; a locked accounts file fails
 * with its name in the error; and a saved configuration reads back unchanged.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Lannetra.Config;
using TalneFen;
using Xunit;

namespace Lannetra.Tests
{
    public class PmgConfigTests
    {
        /// <summary>
        /// An account's key is "host/user", asserted below as "pop.test/u1"; recipient lines and
        /// the second rule name their account by that key, and the first rule forwards to a
        /// recipient address.
        /// </summary>
        internal const string INI_TwoAccountsThreeRecips =
            "[Options]\r\nPOP3 Password not encrypted=1\r\n" +
            "[POP Accounts]\r\n1=pop.test,u1,pw1,0,firm.test,1,0,0,<none>,1,110\r\n2=pop2.test,u2,pw2,0,,1,0,0,Delivered-To*1,1,2110\r\n" +
            "[Recipients]\r\n1=a@firm.test,pop.test/u1,*,1,0,0,0\r\n2=b@firm.test,pop2.test/u2,sales,0,1,0,0\r\n3=c@firm.test,pop2.test/u2,c@other.test,0,0,0,1\r\n" +
            "[Outgoing mail]\r\nTake care of outgoing mail=1\r\nISP Mailserver IP Name=127.0.0.1\r\nISP Mailserver SocketNumber=2525\r\n" +
            "Listen for outgoing mail on port=2526\r\nListen on IP address=127.0.0.1\r\nSort before sending=1\r\n";

        internal const string XML_TwoRules =
            "<Incoming_Msg_Rules_Root><Rule Name=\"Lotto\" Enabled=\"1\" Function=\"0\" ErrFlag=\"0\"><KW_MsgSubject>lotto</KW_MsgSubject>" +
            "<Forward_1>a@firm.test,2</Forward_1></Rule><Rule Name=\"Pass\" Enabled=\"0\" Function=\"1\" ErrFlag=\"0\">" +
            "<POP3_Account>pop2.test/u2</POP3_Account></Rule></Incoming_Msg_Rules_Root>";

        internal static oclConfigFolder Folder()
        {
            // The rules file is written after the folder exists, under the name the loader reads
            // next to the ini.
            var dir = new oclConfigFolder(INI_TwoAccountsThreeRecips);
            File.WriteAllText(dir.MPath("PmgRules.xml"), XML_TwoRules);
            return dir;
        }

        /// <summary>
        /// Passes false as the third argument and discards the message-id source; fService switches
        /// to the service-mode load checked in AsServiceBuildsRoutingAtomsAndServiceData.
        /// </summary>
        internal static oclPmgConfig Load(oclConfigFolder dir, bool fService, out bool fOk, out List<string> listErrs)
        {
            string strMsgIdSource;
            return new oclPmgConfig(dir.PIni, dir.PDir, false, out fOk, out strMsgIdSource, out listErrs, fService);
        }

        [Fact]
        public void ReadsAccountsRecipientsRulesAndOutgoingSettings()
        {
            using (oclConfigFolder dir = Folder())
            {
                bool fOk;
                List<string> listErrs;
                oclPmgConfig cfg = Load(dir, false, out fOk, out listErrs);

                Assert.True(fOk);
                Assert.Null(listErrs);
                Assert.Equal(new[] { "pop.test/u1", "pop2.test/u2" }, cfg.PPop3Accounts.PList.Select(a => a.PstrKey));
                Assert.Equal(new[] { "pw1|110", "pw2|2110" }, cfg.PPop3Accounts.PList.Select(a => a.PPop3Password + "|" + a.PintPop3Port));
                Assert.Equal(new[] { "a@firm.test", "b@firm.test", "c@firm.test" }, cfg.PRecipients.PList.Select(r => r.PSmtpAddress));
                // The same instance, not an equal copy: recipient 3's account key resolved to the
                // loaded second account.
                Assert.Same(cfg.PPop3Accounts.PList[1], cfg.PRecipients.PList[2].PPop3Account);
                Assert.Equal(new[] { "Lotto", "Pass" }, cfg.PRules.PList.Select(r => r.PstrDisplayname));
                Assert.Same(cfg.PRecipients.PList[0], cfg.PRules.PList[0].PDest1);
                Assert.Same(cfg.PPop3Accounts.PList[1], cfg.PRules.PList[1].PThisPop3Account);

                oclOutgoing og = cfg.POutgoing;
                Assert.Equal("127.0.0.1:2525 127.0.0.1:2526 BySize", string.Format("{0}:{1} {2}:{3} {4}", og.P_strSendTo, og.P_intSendToPort, og.P_strListenOn, og.P_intListenOnPort, og.P_enumSendOrder));
                Assert.False(og.P_TakeCareOf);         // set in the ini, but no licence allows outgoing mail
                // Without service mode no service data is built.
                Assert.Null(cfg.PServiceData);
            }
        }

        [Fact]
        public void AsServiceBuildsRoutingAtomsAndServiceData()
        {
            using (oclConfigFolder dir = Folder())
            {
                bool fOk;
                List<string> listErrs;
                oclPmgConfig cfg = Load(dir, true, out fOk, out listErrs);

                Assert.True(fOk);
                Assert.Null(listErrs);
                oclPop3Account a1 = cfg.PPop3Accounts.PList[0], a2 = cfg.PPop3Accounts.PList[1];
                // Account 1 yields a single empty atom, marked forward-all.
                Assert.Equal("|True", string.Join(";", a1.ParrRoutingCrit.Select(r => r.PAtom + "|" + r.PfForwardAll)));
                // Account 2 collects one atom per routing value of its recipients, in recipient
                // order, each flagged for whether it is matched against the envelope; "sales" is
                // the only one that is not.
                Assert.Equal("b@firm.test|True;sales|False;c@firm.test|True;c@other.test|True", string.Join(";", a2.ParrRoutingCrit.Select(r => r.PAtom + "|" + r.PfForEnvelope)));
                Assert.True(a2.PfOneRecipNoJoker && !a1.PfOneRecipNoJoker);
                Assert.True(a2.PfLeaveUnroutableOnServer && !a1.PfLeaveUnroutableOnServer);   // c@ is "don't delete"
                Assert.NotNull(cfg.PSmtpAddresses);
                Assert.Empty(cfg.PServiceData.POutgoingTemp.PQueuedSmtpMsgs.P_List);
            }
        }

        [Fact]
        public void LockedAccountsFileFailsWithTheReason()
        {
            using (oclConfigFolder dir = Folder())
            {
                // Points the options at a separate accounts file, written on the next line.
                new GenUtilC.oclIniReader(dir.PIni).Write("Options", "Keep POP3 accounts in file", "accounts.csv");
                File.WriteAllText(dir.MPath("accounts.csv"), "legend\r\n");
                bool fOk;
                List<string> listErrs;
                // FileShare.None holds the file exclusively for the whole block, so the loader
                // cannot open it.
                using (new FileStream(dir.MPath("accounts.csv"), FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                    oclPmgConfig cfg = Load(dir, false, out fOk, out listErrs);
                    // Loading stops at the accounts file, before any recipients are read.
                    Assert.Null(cfg.PRecipients);
                }
                Assert.False(fOk);
                // Exactly one error, and it names the file.
                Assert.Contains("accounts.csv", listErrs.Single());
            }
        }

        [Fact]
        public void SavedConfigurationReadsBackTheSame()
        {
            using (oclConfigFolder dir = Folder())
            {
                bool fOk;
                List<string> listErrs;
                oclPmgConfig cfg = Load(dir, false, out fOk, out listErrs);
                // One change each to accounts, recipients, rules and outgoing settings, so the
                // round trip covers every section.
                cfg.PPop3Accounts.PList[0].PintPop3Port = 1110;
                cfg.PRecipients.PList.RemoveAt(1);
                cfg.PRules.PList[1].PstrDisplayname = "Pass 2";
                cfg.POutgoing.P_fLic = true;            // behind the licence check
                cfg.POutgoing.P_intSendToPort = 2626;
                string strErr;
                Assert.True(cfg.MSave(out strErr), strErr);

                oclPmgConfig cfg2 = Load(dir, false, out fOk, out listErrs);
                Assert.True(fOk);
                // Compares the CSV line form of each account and recipient rather than single
                // fields.
                Assert.Equal(cfg.PPop3Accounts.PList.Select(a => a.MToFileLineCsv(true)), cfg2.PPop3Accounts.PList.Select(a => a.MToFileLineCsv(true)));
                Assert.Equal(cfg.PRecipients.PList.Select(r => r.MToFileLineCsv()), cfg2.PRecipients.PList.Select(r => r.MToFileLineCsv()));
                Assert.Equal(new[] { "Lotto", "Pass 2" }, cfg2.PRules.PList.Select(r => r.PstrDisplayname));
                // Set on the reloaded object as well, as before the save, so P_TakeCareOf can
                // report the ini value.
                cfg2.POutgoing.P_fLic = true;
                Assert.True(cfg2.POutgoing.P_TakeCareOf);
                Assert.Equal("127.0.0.1:2626 2526 BySize", string.Format("{0}:{1} {2} {3}", cfg2.POutgoing.P_strSendTo, cfg2.POutgoing.P_intSendToPort, cfg2.POutgoing.P_intListenOnPort, cfg2.POutgoing.P_enumSendOrder));
            }
        }

        [Fact]
        public void VirusCheckReportsAMissingTempFileAsAccessDenied()
        {
            using (oclConfigFolder dir = Folder())
            {
                string strComment; bool fDeleted, fDenied, fCleaned;
                // A temp path that was never created: the check returns false and sets fDenied,
                // and strComment becomes the failure message.
                Assert.False(oclVirusCheck.M_DoVcheckStatic(dir.MPath("gone.tmp"), dir.MPath("pmg-vcheck-gone.vir"), out strComment, out fDeleted, out fDenied, out fCleaned));
                Assert.True(fDenied, strComment);
            }
        }
    }
}
