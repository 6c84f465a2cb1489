using System;
using System.Windows.Forms;

namespace Lannetra.Controls.Specials
{
	/// <summary>
	/// A rich text box whose content is set from a resource: zRichText takes RTF, or plain text
	/// when the value is not RTF.
	/// </summary>
	public class oclRtbWithEdit : RichTextBox
	{
		public string zRichText
		{
			get { return Rtf; }
			set
			{
				if (value != null && value.StartsWith(@"{\rtf", StringComparison.Ordinal))
					Rtf = value;
				else
					Text = value;
			}
		}
	}//oclRtbWithEdit
}//Lannetra.Controls.Specials
