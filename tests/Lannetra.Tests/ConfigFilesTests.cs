/*
 * Tests that POP3 accounts, recipients and rules are saved and read back unchanged, whether they
 * are kept in PMailGat.ini or in CSV files named in its [Options] section, and that a locked or
 * malformed file is reported instead of read. oclConfigFolder gives each test a fresh temp folder
 * holding the ini. It builds either the service configuration (oclConfig) or the tool
 * configuration (oclPmgConfig) over that ini, and deletes the folder on Dispose. Accounts are read
 * before recipients, and both before rules, because recipients point at account objects and rules
 * point at both.
 */
using System;
using System.IO;
using System.Linq;
using GenUtilC;
using TalneFen;
using Xunit;
using SSL = RenroLin.oclVBSmtpClient.SSLOption;

namespace Lannetra.Tests
{
    /// <summary>A configuration folder of the test's own, holding PMailGat.ini; deleted at the end.</summary>
    public class oclConfigFolder : IDisposable
    {
        /// <summary>
        /// The "N" format gives 32 hex digits with no hyphens, so tests running in parallel each
        /// get their own folder.
        /// </summary>
        public readonly string PDir = Path.Combine(Path.GetTempPath(), "lannetra" + Guid.NewGuid().ToString("N"));
        public string PIni { get { return Path.Combine(PDir, "PMailGat.ini"); } }

        public oclConfigFolder(string strIni)
        {
            Directory.CreateDirectory(PDir);
            // The ini is written before any configuration is built, since MConfig and MToolConfig
            // both read PIni.
            File.WriteAllText(PIni, strIni);
        }

        public string MPath(string strName) { return Path.Combine(PDir, strName); }

        /// <summary>The ini file's full path chooses the folder, as on the command line; as a service, so no message box.</summary>
        public oclConfig MConfig() { return new oclConfig(PIni, PDir, @"SOFTWARE\Belbedor\BELBEDOR MailGate", true); }

        /// <summary>PMailGat.ini read as the configuration tool reads it.</summary>
        public Lannetra.Config.oclPmgConfig MToolConfig()
        {
            bool fOk; string strSrc; System.Collections.Generic.List<string> aErr;
            var cfg = new Lannetra.Config.oclPmgConfig(PIni, null, true, out fOk, out strSrc, out aErr, false);
            // A failed read fails the test with the reader's errors, one per line; the message is
            // null when no error list came back.
            Assert.True(fOk, aErr == null ? null : string.Join("\n", aErr));
            return cfg;
        }

        /// <summary>The tool's configuration with an Exchange server, a schedule, the account anna and its recipient; not saved yet.</summary>
        public Lannetra.Config.oclPmgConfig MToolExample()
        {
            Lannetra.Config.oclPmgConfig cfg = MToolConfig();
            cfg.PInternalMailServer.P_ServerType = oclInternalMailServer.SmtpServerType.Exch2k13;
            cfg.PInternalMailServer.P_strSendIncomingTo = "mail.example.test";
            cfg.PPop3Accounts.PstrBounceMsgSender = "postmaster@example.test";
            cfg.POptions.PSchedule.P_enumSequence = oclOptions.CSchedule.SessionSequence.OutQIndependent;
            cfg.POptions.PSchedule.M_SendOutSetDefaults();
            var acct = new oclPop3Account { PPop3Server = "pop.example.test", PPop3UserName = "anna", PPop3Password = "pw" };
            cfg.PPop3Accounts.PList.Add(acct);
            // The recipient holds the same acct object that was added to the account list, and
            // routing "*" sends it everything for that account.
            cfg.PRecipients.PList.Add(new oclRecipient(cfg.PConfig) { PSmtpAddress = "anna@example.test", PPop3Account = acct, PRoutingInfo = "*" });
            return cfg;
        }

        /// <summary>
        /// The recursive delete also removes any CSV or XML files the tests wrote next to the ini.
        /// </summary>
        public void Dispose() { Directory.Delete(PDir, true); }
    }

    public class ConfigFilesTests
    {
        /// <summary>
        /// The password and the comment contain commas, so the CSV round trip must quote them; the
        /// test expects the display name "Sales" back from the "!Sales" comment.
        /// </summary>
        private static oclPop3Account Account(string strServer, string strUser)
        {
            return new oclPop3Account
            {
                PPop3Server = strServer, PPop3UserName = strUser, PPop3Password = "pa,ss", PintPop3Port = 995, PSslOption = SSL.USE_SSL,
                PstrComment = "!Sales spam-a, x", PstrEnvelopeInfoHeader = "Delivered-To", PintEnvelopeInfoHeaderOccurr = 2,
                PfUnknownInDomainSendBounceMsg = true, PintIncomingSizeLimit_kB = 5000, PstrAddress = "firm.test"
            };
        }

        private static oclRecipient Recip(oclConfig cfg, string strAddr, oclPop3Account oAcct, string strRouting)
        {
            return new oclRecipient(cfg) { PSmtpAddress = strAddr, PPop3Account = oAcct, PRoutingInfo = strRouting, PDontDelete = true, PMaxMessageSize = 70 };
        }

        /// <summary>
        /// With no file keys, accounts and recipients go into ini sections; with the two keys, they
        /// go into accounts.csv and recips.csv instead.
        /// </summary>
        [Theory]
        [InlineData("")]
        [InlineData("Keep POP3 accounts in file=accounts.csv\r\nKeep recipients in file=recips.csv\r\n")]
        public void AccountsRecipientsAndRulesReadBackAsWritten(string strFiles)
        {
            using (var dir = new oclConfigFolder("[Options]\r\n" + strFiles))
            {
                oclConfig cfg = dir.MConfig();
                var accts = new oclPop3Accounts(cfg);
                accts.PList.Add(Account("pop.test", "u1"));
                accts.PList.Add(Account("pop2.test", "u2"));
                var recips = new oclRecipients(cfg, accts);
                recips.PList.Add(Recip(cfg, "a@firm.test", accts.PList[0], "*"));
                recips.PList.Add(Recip(cfg, "b@firm.test", accts.PList[1], "sales;b@other.test"));
                var rules = new oclRules(cfg, true, accts, recips);
                string strMsg;
                // While PmgRules.xml does not exist yet, reading succeeds and yields no rules.
                Assert.True(rules.M_FromXML(out strMsg, true) && rules.PList.Count == 0);   // no file yet: empty list
                rules.PList.Add(new oclRule(cfg)
                {
                    PstrDisplayname = "Lotto", PfEnabled = true, PFunction = oclRule.RuleFunction.Intercept, ParrKWforSubject = new[] { "win,ner", "lotto" },
                    PThisPop3Account = accts.PList[1], PDest1 = recips.PList[0], PWhatToSendDest1 = oclRule.WhatToSend.PlainMsg,
                    PfForwardToRecips = true, PWhatToSendRecips = oclRule.WhatToSend.NotifyAndMsg, PstrBounceMsg = "Line 1\r\nLine 2",
                    PstrHeaderName = "X-Spam", PHeaderType = oclRule.HeaderType.vbstring, PstrHeaderValue1 = "yes*", PHeaderSearch = oclRule.HeaderSearch.Wildcard
                });
                // PfEnabled is left unset here, which is why this rule reads back disabled further
                // down.
                rules.PList.Add(new oclRule(cfg) { PstrDisplayname = "Exe", PFunction = oclRule.RuleFunction.PassThrough, ParrMaskAttach = new[] { "*.exe" } });
                // Accounts are saved with the recipient list passed in; all three saves must
                // succeed.
                Assert.True(accts.M_Pop3AccountsToFile(recips) && recips.MToFile() && rules.MToXml());
                // Kept in files: the ini sections are removed; otherwise the ini holds them.
                var ini = new oclIniReader(dir.PIni);
                // Worked example: with no file keys, 2 account keys plus 2 recipient keys give 4;
                // with file keys, both sections are emptied and the count is 0.
                Assert.Equal(strFiles == "" ? 4 : 0, ini.GetKeyNames("POP Accounts").Count + ini.GetKeyNames("Recipients").Count);
                Assert.Equal(strFiles != "", File.Exists(dir.MPath("accounts.csv")) && File.Exists(dir.MPath("recips.csv")));

                var accts2 = new oclPop3Accounts(cfg);
                // A second set of lists is read from disk in the same order, so the links between
                // them must resolve to the newly read objects.
                Assert.Equal(oclConfig.FILEACCESSRESULT.OK, accts2.MFromFile(true, out strMsg));
                var recips2 = new oclRecipients(cfg, accts2);
                Assert.Equal(oclConfig.FILEACCESSRESULT.OK, recips2.MFromFile(true, out strMsg));
                var rules2 = new oclRules(cfg, true, accts2, recips2);
                Assert.True(rules2.M_FromXML(out strMsg, true), strMsg);

                // Comparing the full CSV line of each account checks every field at once,
                // including the quoted commas.
                Assert.Equal(accts.PList.Select(a => a.MToFileLineCsv(true)), accts2.PList.Select(a => a.MToFileLineCsv(true)));
                Assert.Equal("Sales", accts2.PList[0].PDisplayName);
                Assert.Equal(recips.PList.Select(r => r.MToFileLineCsv()), recips2.PList.Select(r => r.MToFileLineCsv()));
                // Assert.Same shows that the recipient's account was resolved to the newly read
                // object by its key.
                Assert.Same(accts2.PList[1], recips2.PList[1].PPop3Account);

                oclRule r1 = rules2.PList[0], r2 = rules2.PList[1];
                Assert.Equal(new[] { "Lotto", "Exe" }, rules2.PList.Select(r => r.PstrDisplayname));
                Assert.True(r1.PfEnabled && !r2.PfEnabled && r2.PFunction == oclRule.RuleFunction.PassThrough);
                Assert.Equal(new[] { "win,ner", "lotto" }, r1.ParrKWforSubject);
                Assert.Same(accts2.PList[1], r1.PThisPop3Account);
                Assert.Same(recips2.PList[0], r1.PDest1);
                Assert.Equal(oclRule.WhatToSend.PlainMsg, r1.PWhatToSendDest1);
                Assert.True(r1.PfForwardToRecips && r1.PWhatToSendRecips == oclRule.WhatToSend.NotifyAndMsg);
                Assert.Equal("Line 1\r\nLine 2", r1.PstrBounceMsg);
                // The enums are joined by their names, so a value that read back as a different
                // member changes the string.
                Assert.Equal("X-Spam|vbstring|yes*|Wildcard", string.Join("|", r1.PstrHeaderName, r1.PHeaderType, r1.PstrHeaderValue1, r1.PHeaderSearch));
                Assert.Equal(new[] { "*.exe" }, r2.ParrMaskAttach);
                // The second rule's attachment mask "*.exe" is what turns the attachment check on.
                Assert.True(rules2.PWeHaveAttCheck);
            }
        }

        [Fact]
        public void MissingFileFallsBackToIniLockedOrBrokenFileIsReported()
        {
            // The ini names accounts.csv, which does not exist yet, and also carries one account
            // in its own section.
            using (var dir = new oclConfigFolder("[Options]\r\nKeep POP3 accounts in file=accounts.csv\r\n[POP Accounts]\r\n1=pop.test,u1,,0,,1\r\n"))
            {
                oclConfig cfg = dir.MConfig();
                var accts = new oclPop3Accounts(cfg);
                string strMsg;
                // With the CSV file missing, reading falls back to the ini section; the key is
                // server/user.
                Assert.Equal(oclConfig.FILEACCESSRESULT.OK, accts.MFromFile(true, out strMsg));
                Assert.Equal("pop.test/u1", accts.PList.Single().PstrKey);

                File.WriteAllText(dir.MPath("accounts.csv"), "legend\r\n");
                // FileShare.None holds an exclusive lock, so both reading and writing the CSV file
                // fail until the stream is closed.
                using (new FileStream(dir.MPath("accounts.csv"), FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                    Assert.Equal(oclConfig.FILEACCESSRESULT.ERR_LOCKED, accts.MFromFile(true, out strMsg));
                    Assert.Contains("accounts.csv", strMsg);
                    // A failed save returns false and leaves its message, naming the file, in
                    // PSaveCSVErrMsg.
                    Assert.False(accts.M_Pop3AccountsToFile(null));
                    Assert.Contains("accounts.csv", accts.PSaveCSVErrMsg);
                }

                // The XML is cut off mid-element, so parsing it fails.
                File.WriteAllText(dir.MPath("PmgRules.xml"), "<Incoming_Msg_Rules_Root><Rule");
                var rules = new oclRules(cfg, true, accts, new oclRecipients(cfg, accts));
                // The failure is returned as false with a message naming the rules file.
                Assert.False(rules.M_FromXML(out strMsg, false));
                Assert.Contains("PmgRules.xml", strMsg);
            }
        }
    }
}
