/*
 * In the Windows Forms designer, adds one child control's text baseline to this user control's
 * snap lines, so the whole control aligns by baseline with its neighbours. Derived classes choose
 * the child by overriding SnapLineControl; null keeps the default lines.
 */
using System.Collections;
using System.Windows.Forms;
using System.Windows.Forms.Design.Behavior;
using System.Windows.Forms.Design;
using System.ComponentModel;
using System.ComponentModel.Design;

namespace Lannetra.Config
{
	[Designer(typeof(UserControlSnapLineDesigner))]
	public class oclUserControlBase : UserControl
	{		
		protected virtual Control SnapLineControl
		{
			get {return null;}
		}

		private class UserControlSnapLineDesigner : ControlDesigner
		{
			public override IList SnapLines
			{
				get
				{
					IList baseLines = base.SnapLines;
					Control snapControl = (Control as oclUserControlBase).SnapLineControl;
					if (snapControl == null)
						return baseLines;

					using (ControlDesigner designer = TypeDescriptor.CreateDesigner(snapControl, typeof(IDesigner)) as ControlDesigner)
					{
						if (designer == null)
							return baseLines;
						designer.Initialize(snapControl);
						foreach (SnapLine line in designer.SnapLines)
						{
							if (line.SnapLineType == SnapLineType.Baseline)
							{
								// Shifting by the child's Top measures the baseline from this
								// control's top edge; only the first baseline is copied.
								baseLines.Add(new SnapLine(line.SnapLineType, line.Offset + snapControl.Top, line.Filter, line.Priority));
								break;
							}
						}
					}

					return baseLines;
				}
			}
		}		
	}
}
