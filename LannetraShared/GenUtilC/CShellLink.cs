namespace GenUtilC
{
	/// <summary>
	/// Shell shortcuts (.lnk). The shell link format and its COM writer are Windows-only and not
	/// at hand here, so no shortcut is written.
	/// </summary>
	public static class CShellLink
	{
		/// <summary>Would create strFolder\strName.lnk for strTargetExe with strArgs; returns false, writes nothing.</summary>
		public static bool MakeShortCut(string strFolder, string strTargetExe, string strArgs, string strName)
		{
			return false;
		}
	}
}
