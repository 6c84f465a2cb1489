/*
 * Tests the ini reader and writer, the licence class and two string helpers. Each instance uses
 * its own temporary ini path, and Dispose deletes the file afterwards. The ini tests write the
 * file in code page 1252 and check both the values read back and the raw bytes.
 */
using System;
using System.IO;
using System.Text;
using GenUtilB;
using GenUtilC;
using Xunit;

namespace Lannetra.Tests
{
    public class GenUtilTests : IDisposable
    {
        private static readonly Encoding Ansi = Encoding.GetEncoding(1252);
        /// <summary>
        /// The GUID in "N" format makes the file name unique for each test instance.
        /// </summary>
        private readonly string mstrIni = Path.Combine(Path.GetTempPath(), "genutil" + Guid.NewGuid().ToString("N") + ".ini");

        public void Dispose()
        {
            // File.Delete does nothing when a test never created the file.
            File.Delete(mstrIni);
        }

        [Fact]
        public void IniReadsLikeWindowsAndKeepsCodePage()
        {
            // Adds spaces around the key and value, quotes the value, and writes section names in
            // a different case from the lookups.
            File.WriteAllText(mstrIni, "[Options]\r\n Temp Folder =  \"C:\\Tmp\\Müller\" \r\nPort=x25\r\n[POP Accounts]\r\n1=a\r\n", Ansi);
            var ini = new oclIniReader(mstrIni);

            Assert.Equal("C:\\Tmp\\Müller", ini.ReadString("OPTIONS", "temp folder", "def"));
            // "x25" is not an integer, so the default 7 comes back.
            Assert.Equal(7, ini.ReadInteger("Options", "Port", 7));
            Assert.True(ini.Write("options", "fDebug", true));

            byte[] arrBytes = File.ReadAllBytes(mstrIni);
            Assert.Contains((byte)0xFC, arrBytes);                  // ü stays one 1252 byte
            // The new key goes at the end of its section, before the next header, with true
            // written as 1.
            Assert.Contains("Port=x25\r\nfDebug=1\r\n[POP Accounts]", Ansi.GetString(arrBytes));
            Assert.Equal(1, ini.ReadInteger("Options", "FDEBUG", -1));
        }

        [Fact]
        public void IniCreateDeleteAndKeyOrder()
        {
            var ini = new oclIniReader(mstrIni);
            // A missing key returns the default and writes it, so the read below finds "0".
            Assert.False(ini.ReadCreateBoolean("Outgoing", "Take care", false));
            Assert.Equal("0", ini.ReadString("Outgoing", "Take care", "missing"));
            Assert.Equal("rfc822;{Addr}", ini.ReadCreateString("Masks", "X-Envelope-To", "rfc822;{Addr}"));

            foreach (string strKey in new[] { "3", "1", "2" }) ini.Write("Recipients", strKey, "r" + strKey);
            // Keys keep their insertion order, and the section name matches regardless of case.
            Assert.Equal(new[] { "3", "1", "2" }, ini.GetKeyNames("recipients"));

            // A null key clears the whole section and leaves other sections alone.
            Assert.True(ini.DeleteKey("Recipients", null));
            Assert.Empty(ini.GetKeyNames("Recipients"));
            Assert.Equal("0", ini.ReadString("Outgoing", "Take care", "missing"));
        }

        [Fact]
        public void LicenceRefusesEveryKeyAndTheTrial()
        {
            var lic = new oclLicensePmg();
            lic.M_Init(oclLicense.GetLicenseFrom.MailGateLicXML, false);
            // With no licence found, every permission is false and an error message is set.
            Assert.False(lic.P_LicenseOK || lic.PInitResult || lic.P_AllowOutgoing || lic.P_AllowRules || lic.M_LicKeyValid());
            Assert.False(string.IsNullOrEmpty(lic.P_strErrMsg));

            lic.P_strLCode = "ABCD-1234-EFGH-5678";
            lic.M_NichtMogeln(oclLicense.GetLicenseFrom.eChainCode, string.Empty, string.Empty, 900, true);
            Assert.Equal(oclLicense.EnumLicErrCode.eKeyInvalid, lic.P_enumErrCode);
            Assert.False(lic.M_UpdateLicenceReg());

            File.WriteAllText(mstrIni, "[BELBEDOR MailGate]\r\nKey=ABCD\r\n");
            lic.M_NichtMogeln(oclLicense.GetLicenseFrom.eFic, mstrIni, "EvviviaMailGate", 900, false);
            // A wrong section name gives eSecNotFnd, while the right one reaches key checking,
            // which rejects "ABCD".
            Assert.Equal(oclLicense.EnumLicErrCode.eSecNotFnd, lic.P_enumErrCode);
            lic.M_NichtMogeln(oclLicense.GetLicenseFrom.eFic, mstrIni, "BELBEDOR MailGate", 900, false);
            Assert.Equal(oclLicense.EnumLicErrCode.eKeyInvalid, lic.P_enumErrCode);

            string strWhy = string.Empty;
            Assert.False(oclLicensePmg.EinbauZumAusprob("BELBEDOR MailGate", 900, ref strWhy));
            Assert.NotEmpty(strWhy);
        }

        [Fact]
        public void TokenAndStringLikeErrorPath()
        {
            string strLine = "MAIL FROM:<a@b>";
            // Token returns the text before the first delimiter and removes it and the delimiter;
            // when no delimiter occurs, it returns the rest and leaves the string empty.
            Assert.Equal("MAIL FROM", oclUtilC.Token(ref strLine, ":"));
            Assert.Equal("<a@b>", oclUtilC.Token(ref strLine, "\r\n"));
            Assert.Equal(string.Empty, strLine);

            // Matching here ignores case, and "*" matches any run of characters.
            Assert.True(oclUtilC.StringLike("Someone@Mail.example", "*@mail.*"));
            // An unclosed "[" in the pattern throws ArgumentException.
            Assert.Throws<ArgumentException>(() => oclUtilC.StringLike("ily.vbs", "[a"));
        }
    }
}
