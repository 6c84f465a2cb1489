/*
 * Loads and saves the virus-check settings kept in the "Virus checking" section of the PMG
 * config.ini, and runs a file-based check on a message temp file. The constructor stores the
 * config and recipients and calls MRefresh, which reads every setting through m_FromFile; M_ToFile
 * writes the same keys back. M_DoVCheck builds a name in the check folder and hands off to
 * M_DoVcheckStatic, which copies the file there and judges the result only from the copy's length
 * and whether it can be read. M_CheckRwPermsInFolder copies a template file into a folder and
 * deletes it again to test read, write and delete rights there.
 */
using System;
using System.Runtime.CompilerServices;
using GenUtilC;
using PmgResources.Properties;              // for Resources
using SysFileInfo = System.IO.FileInfo;     // for SysFileInfo
using SysFile = System.IO.File;             // for SysFile
using SysPath = System.IO.Path;             // for SysPath

namespace TalneFen {
    // ---------- oclVirusCheck ---------- //

	public class oclVirusCheck {
		/// <summary>
		/// Order matters: m_FromFile range-checks an ini integer by comparing it against Never and
		/// Always.
		/// </summary>
		public enum DoIt { Never, WhenTagged, Always }

		#region ... Constants & data fields ...

		public const string POP3COMMENT_VCheck = "VCheck";
		/// <summary>
		/// Fallback used when the ini has no size-limit key.
		/// </summary>
		public const int DEFAULT_VCheck_SizeLimit_kB = 2000;

		// The virus check folder is indicated in the virus check section
		// of the PMG config.ini (with key INIPARM_VCheckInFolder).
		//
		// An empty string indicates that virus checks cannot be done:
		// PDoVCheck is then set to Never.

		private const string PMGVCHECK = "pmg-vcheck-";     // prefix of the file to be checked

		/// <summary>
		/// Every key read in m_FromFile and written in M_ToFile lives in this one section.
		/// </summary>
		private const string INISECTION_VCheck = "Virus checking";

		private const string INIPARM_DoVCheck = "Do virus check";
		private const string INIPARM_Extension = "File extension";
		private const string INIPARM_VCheckInFolder = "Virus check in folder";

		private const string INIPARM_SizeLimit = "Upper size limit (kB)";
		private const string INIPARM_IntendedNotify = "Notify Recipients";
		private const string INIPARM_FwdInfected = "Forward infected msg to";
		private const string INIPARM_ErrFlag = "Set error flag";   // might be useful to set anyway

		private oclConfig moConfig;
		/// <summary>
		/// Gates whether the do-check mode is read from the ini at all; without it the mode is
		/// forced to Never.
		/// </summary>
		private bool mfLicenseAllowVCheck;
		private oclRecipients moRecipients;

		#endregion
		// ------------------------------------------------------------
		#region ... Public Construction and Disposal ...

		public oclVirusCheck(oclConfig oConfig, bool fLicenceAllowVCheck, oclRecipients oRecipients) {
			moConfig = oConfig;
			moRecipients = oRecipients;
			MRefresh(fLicenceAllowVCheck);
		}

		/// <summary>
		/// The licence flag must be stored before m_FromFile runs, because m_FromFile reads it;
		/// calling this again reloads every property from the ini.
		/// </summary>
		public void MRefresh(bool fLicenceAllowVCheck) {
			mfLicenseAllowVCheck = fLicenceAllowVCheck;
			m_FromFile();
		}

		#endregion
		// ------------------------------------------------------------

		#region ... Properties ...

		public DoIt PDoVCheck {
			get;set;
		}

		public string PstrVCheckInFolder {
			get;set;
		}

		public bool PfSetErrFlag {
			get;set;
		}

		public string PstrFileExt {
			get;set;
		}

		public int PintSizeLimit_kB {
			get;set;
		}


		public bool PfIntendedNotify {
			get;set;
		}

		public oclRule.WhatToSend PIntendedNotifyWhat {
			get;set;
		}


		public oclRecipient PFwdInfectedTo {
			get;set;
		}

		public oclRule.WhatToSend PFwdInfectedWhat {
			get;set;
		}

		#endregion
		// ------------------------------------------------------------
		#region ... To/From file ...

		private void m_FromFile() {
			oclIniReader oReader = new oclIniReader(moConfig.ConfigIniFile);

			if (mfLicenseAllowVCheck) {
				// Casting does not validate, so an ini value such as 3 or -1 yields an undefined
				// enum value, which the next test turns into Never.
				PDoVCheck = (DoIt)(oReader.ReadInteger(INISECTION_VCheck, INIPARM_DoVCheck, (int)DoIt.Never));
				if (PDoVCheck < DoIt.Never || PDoVCheck > DoIt.Always)
					PDoVCheck = DoIt.Never;
			} else {
				PDoVCheck = DoIt.Never;
			}

			// An empty folder forces Never even when the ini says Always and the licence allows
			// it.
			PstrVCheckInFolder = oReader.ReadString(INISECTION_VCheck, INIPARM_VCheckInFolder, String.Empty);
			if (String.IsNullOrEmpty(PstrVCheckInFolder))
				PDoVCheck = DoIt.Never;

			PstrFileExt = oReader.ReadString(INISECTION_VCheck, INIPARM_Extension, "tmp");
			PfSetErrFlag = oReader.ReadBoolean(INISECTION_VCheck, INIPARM_ErrFlag, true);
			
			PintSizeLimit_kB = oReader.ReadInteger(INISECTION_VCheck, INIPARM_SizeLimit, DEFAULT_VCheck_SizeLimit_kB);

			Char[] aSep = new Char[] { ',' };
			// M_ToFile stores this key as "flag,what" (e.g. "1,2"), but only the first field is
			// used here. A missing key defaults to "1", so notification is on; only an exact "1"
			// enables it, and a value such as ",," gives no entries and turns it off.
			string[] aAdr = oReader.ReadString(INISECTION_VCheck, INIPARM_IntendedNotify, 1.ToString()).Split(aSep, StringSplitOptions.RemoveEmptyEntries);
			if (aAdr.Length > 0)
				PfIntendedNotify = String.Equals(aAdr[0].Trim(), 1.ToString());
			else
				PfIntendedNotify = false;
			// The "what" part written by M_ToFile is never read back; this value is always set
			// here.
			PIntendedNotifyWhat = oclRule.WhatToSend.NotifyAndHdrs;		// Not implemented via GUI


			// Construct the reference to the oclRecipient

			oclRule.WhatToSend what;
			// M_ToFile writes this key as "smtpaddress,what", or as an empty string when there is
			// no forward recipient.
			PFwdInfectedTo = oclRules.GetRecipFromSmtp(oReader.ReadString(INISECTION_VCheck, INIPARM_FwdInfected, String.Empty),
														out what, moRecipients);
			PFwdInfectedWhat = what;
		}

		public bool M_ToFile() {
			bool fOk = true;
			oclIniReader oWriter = new oclIniReader(moConfig.ConfigIniFile);

			// With &=, every key is still written after a failed write, and the result is false if
			// any single write failed.
			fOk &= oWriter.Write(INISECTION_VCheck, INIPARM_DoVCheck, (int)PDoVCheck);
			fOk &= oWriter.Write(INISECTION_VCheck, INIPARM_VCheckInFolder, PstrVCheckInFolder);

			fOk &= oWriter.Write(INISECTION_VCheck, INIPARM_Extension, PstrFileExt);
			fOk &= oWriter.Write(INISECTION_VCheck, INIPARM_ErrFlag, PfSetErrFlag);

			fOk &= oWriter.Write(INISECTION_VCheck, INIPARM_SizeLimit, PintSizeLimit_kB);

			fOk &= oWriter.Write(INISECTION_VCheck, INIPARM_IntendedNotify,
										(PfIntendedNotify ? 1.ToString() : 0.ToString()) + ','
										+ (int)PIntendedNotifyWhat);

			// "FwdInf to" may be an empty string ==>> no forwarding except via regex rule
			fOk &= oWriter.Write(INISECTION_VCheck, INIPARM_FwdInfected,
							(PFwdInfectedTo == null) ? String.Empty : PFwdInfectedTo.PSmtpAddress + ',' + (int)PFwdInfectedWhat);

			return fOk;
		}

		#endregion
		// ------------------------------------------------------------

		public bool M_DoVCheck(ref string strTmpFile, out bool fCheckDeletedFile, out bool fAccessDenied,
								out string strVcheckedFile, out string strErrMsg) {

			fCheckDeletedFile = false;
			fAccessDenied = false;
			// Example: temp file "C:\tmp\msg42.eml", folder "D:\vc" and extension "tmp" give
			// "D:\vc\pmg-vcheck-msg42.tmp".
			strVcheckedFile = SysPath.Combine(PstrVCheckInFolder, PMGVCHECK + SysPath.GetFileNameWithoutExtension(strTmpFile) + '.' + PstrFileExt);

			bool fCleaned;
			bool fRetval = M_DoVcheckStatic(strTmpFile, strVcheckedFile, out strErrMsg, out fCheckDeletedFile, out fAccessDenied, out fCleaned);
			// When the copy changed size, the caller's path is switched to the checked copy, so
			// later steps use that content; the return value is still false.
			if (fCleaned)
				strTmpFile = strVcheckedFile;

			return fRetval;
		}


		/// <summary>
		/// Returns true only when the copy has the original length and can be read in full. The
		/// failure letter in the message shows which step failed: "C" means the source length could
		/// not be read or the copy failed (File.Copy also fails if the destination already exists);
		/// "L" means the copy's length could not be read, and the copy is treated as deleted; "R"
		/// means the copy could not be read.
		/// </summary>
		public static bool M_DoVcheckStatic(string strTempFile, string strVCheckedFile, out string strComment, out bool fFileDeleted, 
																out bool fAccessDenied, out bool fCleanedByAntiVirus) {
			fFileDeleted = false;
			fAccessDenied = false;
			fCleanedByAntiVirus = false;
			try {
				long lLengthBeforeVcheck = new SysFileInfo(strTempFile).Length;

				// V2.04 May 2007 catch the case that LocalLog folder is corrupt/inaccessible
				SysFile.Copy(strTempFile, strVCheckedFile);
				
				try {
					long lLengthAfterVcheck = new SysFileInfo(strVCheckedFile).Length;
					// An unchanged length counts as clean only after the whole copy has been read,
					// so a locked copy still fails.
					if (lLengthBeforeVcheck == lLengthAfterVcheck) {
						try {
							oclUtilC.FileToString(strVCheckedFile);
							strComment = Resources.VCHECK_CheckedAndClean;
							return true;
						} catch (Exception) {
							strComment = String.Format(Resources.VCHECK_AccessDenied, "R");
							fAccessDenied = true;
							return false;
						}
					} else if (lLengthAfterVcheck < 100) {
						strComment = String.Format(Resources.VCHECK_FileSwallowed, lLengthAfterVcheck, 100);
						return false;
					} else {
						strComment = String.Format(Resources.VCHECK_FileCleaned, lLengthBeforeVcheck, lLengthAfterVcheck);
						fCleanedByAntiVirus = true;
						return false;
					}
				} catch (Exception) {
					strComment = String.Format(Resources.VCHECK_AccessDenied, "L");
					fFileDeleted = true;
					return false;
				}
			} catch (Exception) {
				strComment = String.Format(Resources.VCHECK_AccessDenied, "C");
				fAccessDenied = true;
				return false;
			}
		}

		public bool MChekRwPermsInFolder(oclConfig oConfig, out string strReason) {
			return M_CheckRwPermsInFolder(oConfig, PstrVCheckInFolder, out strReason);
		}


		public static bool M_CheckRwPermsInFolder(oclConfig oConfig, string strFolder, out string strReason) {

			// Default test file name: "pmg-vcheck-cleantest0.tmp" in the given folder.
			return M_CheckRwPermsInFolder(oConfig, strFolder, PMGVCHECK + "cleantest0.tmp", out strReason);
		}

		public static bool M_CheckRwPermsInFolder(oclConfig oConfig, string strFolder, string strTestDestName, out string strReason) {
			// The NotReceivedTooBig template serves only as a source file of known length to copy.
			oclTemplate oTemplate = new oclTemplate(oConfig, oclTemplate.TemplateType.NotReceivedTooBig);
			string strTestFileSrc = oTemplate.PFileName(oclConfig.oeLangID.UseTemplate);
			string strTestFileDest = SysPath.Combine(strFolder, strTestDestName);
			string strCannotDelete = String.Empty;

			try {
				// Removes a test file left from an earlier run; a failure is kept so that it can
				// explain the next check.
				if (SysFile.Exists(strTestFileDest))
					SysFile.Delete(strTestFileDest);
			} catch (Exception oEx) {
				// Although we cannot (pre) delete, a test file could exist when we get AccessDenied
				strCannotDelete = oEx.Message;
			}

			try {
				// If the file is still present, the test cannot be run cleanly; strCannotDelete is
				// empty when the delete did not throw.
				if (SysFile.Exists(strTestFileDest)) {
					strReason = String.Format(Resources.VCHECK_TestFileAlreadyExisted, strCannotDelete);
					return false;
				}
			} catch (Exception oEx) {
				strReason = String.Format(Resources.VCHECK_TestFileAlreadyExisted, oEx.Message);
				return false;
			}

			try {
				// V2.04 May 2007 catch the case that LocalLog folder is corrupt/inaccessible
				long lLengthBeforeVcheck = new SysFileInfo(strTestFileSrc).Length;
				SysFile.Copy(strTestFileSrc, strTestFileDest);
				try {
					lLengthBeforeVcheck = new SysFileInfo(strTestFileSrc).Length;
					long lLengthAfterVcheck = new SysFileInfo(strTestFileDest).Length;

					// Equal sizes followed by a successful delete show that the folder can be
					// written to and deleted from.
					if (lLengthBeforeVcheck == lLengthAfterVcheck) {
						try {
							SysFile.Delete(strTestFileDest);
							strReason = String.Empty;
							return true;
						} catch (Exception oEx) {
							strReason = String.Format(Resources.VCHECK_CopiedButNotDeleted, oEx.Message);
							return false;
						}
					} else {
						strReason = String.Format(Resources.VCHECK_CopyNOK, "bad size");
						return false;
					}
				} catch (Exception oEx) {
					strReason = String.Format(Resources.VCHECK_CopyNOK, "error reading file attributes: " + oEx.Message);
					return false;
				} finally {
					// if DEST exists, but a previous SysFile.Delete did not work, try once more 
					try {
						// A finally block runs on every path after the copy, including the
						// successful return, so a test file is removed whenever possible.
						if (SysFile.Exists(strTestFileDest)) {
							SysFile.Delete(strTestFileDest);
						}
					} catch (Exception) {
						// if this fails, do not worry any further because
						// at next start-up, the pre-delete will be done again
					}
				}
			} catch (Exception oEx) {
				// Reached when the source length cannot be read or the copy itself fails.
				strReason = String.Format(Resources.VCHECK_CopyNOK, oEx.Message);
				return false;
			}
		}

	}
}
