using System;
using System.Windows.Forms;

namespace GenUtilC
{
	/// <summary>
	/// Extra item in a window's system menu. Mono's forms have no system menu to extend, so
	/// AppendItem adds nothing and only a WM_SYSCOMMAND carrying the id counts as a click.
	/// </summary>
	public static class CSysMenu
	{
		private const int WM_SYSCOMMAND = 0x0112;

		public static void AppendItem(IntPtr hWnd, bool fSeparatorBefore, int intId, string strText)
		{
		}

		public static bool ItemClicked(Message m, int intId)
		{
			return m.Msg == WM_SYSCOMMAND && m.WParam.ToInt64() == intId;
		}
	}
}
