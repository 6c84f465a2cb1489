using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.Concurrent;

namespace Lannetra.Service.Tasks {
	/// <summary>
	/// Class that saves references from previous received POP3 messages
	/// The purpose is to avoid sending messages with the same ID twice
	/// </summary>
	public class oclDejaVu {
		public oclDejaVu(int intPop3TaskNumber, int intMsgSize) {
			PInTransaction = true;
			PMsgSize = intMsgSize;
			PPop3TaskNumber = intPop3TaskNumber;
		}
		public int PMsgSize { get; private set; }
		public bool PInTransaction { get; set; }
		public int PPop3TaskNumber { get; set; }
	}

	/// <summary>
	/// Thread-safe store of message IDs seen per address. Entries stay pending per POP3 task until
	/// they are committed or rolled back.
	/// </summary>
	public class oclDejaVus {
		/// <summary>
		/// Adds the messagID to the list of passed ID from POP3, indexed by SMTP address
		/// </summary>
		public void MAdd(int intPop3TaskNumber, string strSmtpAddress, string strMsgID, int intMsgSize) {
			oclDejaVu objMsgDejaVu = new oclDejaVu(intPop3TaskNumber, intMsgSize);
			string strKey = MakeKey(strSmtpAddress, strMsgID);
			// The check and the add are not atomic, but TryAdd leaves an existing entry unchanged,
			// so the first size recorded wins.
			if (!mDejaVus.ContainsKey(strKey)) {
				mDejaVus.TryAdd(MakeKey(strSmtpAddress, strMsgID), objMsgDejaVu);
			}
		}


		/// <summary>
		/// Returns true if messageID was found for strSmtpAddress with a size differing by less than 600 bytes
		/// </summary>
		public bool MGet(string strSmtpAddress, string strMsgID, int intMsgSize) {
			if (!string.IsNullOrEmpty(strMsgID)) {
				string strKey = MakeKey(strSmtpAddress, strMsgID);
				oclDejaVu objDejaVu;
				if (mDejaVus.TryGetValue(strKey, out objDejaVu)) {
					// The sizes must differ by less than 600 bytes; for example, 10000 stored and
					// 10599 received still count as a duplicate.
					return Math.Abs(objDejaVu.PMsgSize - intMsgSize) < 600;
				} else {
					return false;
				}
			} else {
				return false;
			}
		}


		/// <summary>
		/// Mark the messages as validated and therefore keep them for future reference
		/// </summary>
		public void MCommit(int intPop3TaskNumber) {
			foreach (KeyValuePair<string, oclDejaVu> kvpMsgDejaVu in mDejaVus) {
				if (kvpMsgDejaVu.Value.PInTransaction && kvpMsgDejaVu.Value.PPop3TaskNumber == intPop3TaskNumber) {
					kvpMsgDejaVu.Value.PInTransaction = false;
				}
			}
		}


		/// <summary>
		/// deletes the messages of the POP3 task that are not yet validated
		/// </summary>
		public void MRollback(int intPop3TaskNumber) {
			// Removing entries while enumerating is allowed on a ConcurrentDictionary.
			foreach (string strKey in mDejaVus.Keys) {
				oclDejaVu objDejaVu;
				if (mDejaVus.TryGetValue(strKey, out objDejaVu) && objDejaVu.PInTransaction && objDejaVu.PPop3TaskNumber == intPop3TaskNumber) {
					oclDejaVu outValue;
					mDejaVus.TryRemove(strKey, out outValue);
				}
			}
		}


		private string MakeKey(string strSmtpAddr, string strMsgID) {
			// The address is lowercased, but the message ID keeps its case and must match exactly.
			return strSmtpAddr.ToLower() + "|||" + strMsgID;
		}


		private ConcurrentDictionary<string, oclDejaVu> mDejaVus = new ConcurrentDictionary<string, oclDejaVu>();
	}
}
