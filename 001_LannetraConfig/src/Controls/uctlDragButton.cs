/*
 * A button that opens a file for editing when clicked and lets the user drag the same file out as
 * a file drop. Setting the path also enables or disables the whole control. A mouse press records
 * a small box around the press point, and a move outside that box with the left or right button
 * held starts a copy drag of the single path. Releasing the button clears the box. A click opens
 * the file with the editor associated with .txt when PfAlwaysUseTxtAssociation is set and such an
 * editor is found. Otherwise it opens the file with the shell's own handler, and falls back to the
 * in-tool editor dialog.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Drawing;
using System.IO;
using System.Diagnostics;

namespace Lannetra.Config.Controls
{
    public partial class uctlDragButton : oclUserControlBase
    {
        #region pinvoke

        [Flags]
        enum AssocF
        {
            NONE = 0,
            INIT_NOREMAPCLSID = 0x1,
            INIT_BYEXENAME = 0x2,
            OPEN_BYEXENAME = 0x2,
            INIT_DEFAULTTOSTAR = 0x4,
            INIT_DEFAULTTOFOLDER = 0x8,
            NOUSERSETTINGS = 0x10,
            NOTRUNCATE = 0x20,
            VERIFY = 0x40,
            REMAPRUNDLL = 0x80,
            NOFIXUPS = 0x100,
            IGNOREBASECLASS = 0x200,
            INIT_IGNOREUNKNOWN = 0x400,
            INIT_FIXED_PROGID = 0x800,
            IS_PROTOCOL = 0x1000,
            INIT_FOR_FILE = 0x2000,
        }

        /// <summary>
        /// Members after COMMAND = 1 number on from it, so EXECUTABLE is 2; the order must match
        /// the Shlwapi enumeration for the queries to return the intended string.
        /// </summary>
        enum AssocStr
        {
            COMMAND = 1,
            EXECUTABLE,
            FRIENDLYDOCNAME,
            FRIENDLYAPPNAME,
            NOOPEN,
            SHELLNEWVALUE,
            DDECOMMAND,
            DDEIFEXEC,
            DDEAPPLICATION,
            DDETOPIC,
            INFOTIP,
            QUICKTIP,
            TILEINFO,
            CONTENTTYPE,
            DEFAULTICON,
            SHELLEXTENSION,
            DROPTARGET,
            DELEGATEEXECUTE,
            SUPPORTED_URI_PROTOCOLS,
            MAX,
        }

        /// <summary>
        /// get the application associated with the indicated file type
        /// </summary>
        [DllImport("Shlwapi.dll", SetLastError = false, CharSet = CharSet.Unicode)]
        static extern UInt32 AssocQueryString(AssocF flags, AssocStr str, string pszAssoc, string pszExtra, [Out] StringBuilder pszOut, ref UInt32 pcchOut);

        /// <summary>
        /// get the application associated with the indicated file type
        /// </summary>
        static string AssocQueryString(AssocStr association, string extension)
        {
            UInt32 cOut = 0;
            // With a null buffer this first call only fills cOut with the needed length; the code
            // requires a return of 1 here and throws on any other value, including 0.
            if (AssocQueryString(AssocF.NONE, association, extension, null, null, ref cOut) != 1)
            {
                throw new InvalidOperationException("Could not determine associated string");
            }

            // cOut, set by the size query, becomes the buffer capacity; the second call must
            // return 0 or the method throws.
            StringBuilder  szOut = new StringBuilder((int)cOut);
            if (AssocQueryString(AssocF.NONE, association, extension, null, szOut, ref cOut) != 0)
            {
                throw new InvalidOperationException("Could not determine associated string");
            }
            return szOut.ToString(); 
        }
        /// <summary>
        /// Returns the .txt executable and sets strArgs to a format string with {0} where the path
        /// goes. Any exception, or an empty executable, yields two empty strings, so callers test
        /// the result for empty.
        /// </summary>
        private string GetDefaultTextEditor(out  string strArgs)
        {
            try
            {
                string result = AssocQueryString(AssocStr.EXECUTABLE, ".txt");
                if (!string.IsNullOrEmpty(result))
                {
                    string associatedCommand = AssocQueryString(AssocStr.COMMAND, ".txt");
                    // Only the text past the executable, or past its closing quote when the
                    // command quotes it, is kept as arguments. For
                    // example, command "C:\Windows\notepad.exe %1" with executable
                    // "C:\Windows\notepad.exe" leaves "%1", which becomes "{0}".
                    if (associatedCommand.Length <= result.Length)
                        strArgs = "{0}";
                    else
                    {
                        // With a quoted command, "\"C:\Tools\ed.exe\" \"%1\"" gives the quote
                        // after ed.exe, leaving "\"%1\"" after trimming, which becomes "\"{0}\"".
                        // If no closing quote exists, IndexOf gives -1, so argsStart is 0 and the
                        // whole command is kept.
                        int argsStart = associatedCommand.StartsWith("\"") ? associatedCommand.IndexOf('"', 1) + 1 : result.Length;
                        strArgs = associatedCommand.Substring(argsStart).Trim();
                        strArgs = strArgs.Replace("%1", "{0}");
                    }
                }
                else
                    strArgs = string.Empty;
                return result;
            }
            catch (Exception)
            {
                strArgs = string.Empty;
                return string.Empty;
            }
        }
        #endregion

        #region private Members
        private Point screenOffset;
        /// <summary>
        /// Rectangle.Empty means no press is pending; MouseDown sets it and MouseUp clears it.
        /// </summary>
        private Rectangle dragBoxFromMouseDown;
        #endregion

        private string mstrPathToFileToEdit;
        public uctlDragButton()
        {
            InitializeComponent();
        }
        /// <summary>
        /// The inner button is what the base class gets as the snap-line control.
        /// </summary>
        protected override System.Windows.Forms.Control SnapLineControl
        {
            get { return this.cmdButton; }
        }
        #region public Properties
        [System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)]
        [System.ComponentModel.Localizable(true)]
        public string PstrButtonText
        {
            get
            {
                return this.cmdButton.Text;
            }
            set
            {
                this.cmdButton.Text = value;
            }
        }
        /// <summary>
        /// The stored path drives both clicking and dragging.
        /// </summary>
        public string PstrPathToFileToEdit                  
        { 
            get                                             
            { 
                return mstrPathToFileToEdit;                
            }
            set
            {
                mstrPathToFileToEdit = value;
                // A null or empty path disables the control, so neither click nor drag acts
                // without a path.
                this.Enabled = !string.IsNullOrEmpty(this.mstrPathToFileToEdit);
            }
        }
        /// <summary>
        /// The tip is held by the ToolTip component against the inner button, not against this
        /// control.
        /// </summary>
        public string PstrToolTip
        {
            get
            {
                return toolTip.GetToolTip(this.cmdButton);
            }
            set
            {
                toolTip.SetToolTip(this.cmdButton, value);
            }
        }
        public bool PfAlwaysUseTxtAssociation { get; set; }
        #endregion
        #region event handlers
        private void cmdButton_MouseDown(object sender, MouseEventArgs e)
        {
            if (!cmdButton.Enabled)
                return;
            // With a 4 by 4 drag size and a press at (10,10), the box spans (8,8) to (12,12); the
            // drag starts only once the pointer leaves it.
            Size dragSize = SystemInformation.DragSize;
            dragBoxFromMouseDown = new Rectangle(
                new Point(e.X - (dragSize.Width / 2), e.Y - (dragSize.Height / 2)),
                dragSize);
        }
        private void cmdButton_MouseMove(object sender, MouseEventArgs e)
        {
            // Returns unless the left or the right button is held.
            if ((e.Button & MouseButtons.Left) != MouseButtons.Left && (e.Button & MouseButtons.Right) != MouseButtons.Right)
                return;
            // The box stays empty when the press came while the button was disabled, or after
            // MouseUp, so plain hovering never starts a drag.
            if (dragBoxFromMouseDown != Rectangle.Empty && !dragBoxFromMouseDown.Contains(e.X, e.Y))
            {
                screenOffset = SystemInformation.WorkingArea.Location;
                List<string> xarFilesToDrag = new List<string>(1);
                if (!string.IsNullOrEmpty(this.PstrPathToFileToEdit))
                    xarFilesToDrag.Add(this.PstrPathToFileToEdit);
                if (xarFilesToDrag.Count > 0)
                {
                    // The data is a FileDrop array holding the one path, and only a copy is
                    // offered.
                    cmdButton.DoDragDrop(new DataObject(DataFormats.FileDrop, xarFilesToDrag.ToArray()), DragDropEffects.Copy);
                }
            }
        }
        private void cmdButton_MouseUp(object sender, MouseEventArgs e)
        {
            // Clearing here stops later moves from starting a drag without a fresh press.
            dragBoxFromMouseDown = Rectangle.Empty;
        }
        private void cmdButton_Click(object sender, EventArgs e)
        {
            // A click does nothing when the button is disabled, the path is empty, or the file no
            // longer exists.
            if (!this.cmdButton.Enabled)
                return;
            if (string.IsNullOrEmpty(mstrPathToFileToEdit))
                return;
            if (!File.Exists(mstrPathToFileToEdit))
                return;
            string strArgs;
            // The editor is looked up on every click, even when the flag is off.
            string strExe = GetDefaultTextEditor(out strArgs);
            if (this.PfAlwaysUseTxtAssociation && !string.IsNullOrEmpty(strExe))
            {
                Process preProcess = new Process();
                preProcess.StartInfo.FileName = strExe;
                // string.Format puts the path in place of {0}; with the default "{0}" the path is
                // the whole argument string.
                preProcess.StartInfo.Arguments = string.Format(strArgs, mstrPathToFileToEdit);
                preProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal;
                preProcess.Start();
            }
            else
                try { Process.Start(mstrPathToFileToEdit); } catch (System.ComponentModel.Win32Exception) { EditInTool(); }     // no program opens the file here (Mono without a desktop)
        }

        /// <summary>Edits the file in the tool's own text editor and writes back what it shows, with the CRLF line ends its readers split on.</summary>
        private void EditInTool()
        {
            var frm = new Utility.frmTextEdit(null, Path.GetFileName(mstrPathToFileToEdit), null, File.ReadAllText(mstrPathToFileToEdit, Encoding.Default), 0);
            // Only a Yes result writes back. The text is first turned to LF and then to CRLF, so
            // "a\nb\r\nc" becomes "a\r\nb\r\nc" and no line end is doubled.
            if (frm.ShowDialog(FindForm()) == DialogResult.Yes)
                File.WriteAllText(mstrPathToFileToEdit, frm.PText.Replace("\r\n", "\n").Replace("\n", "\r\n"), Encoding.Default);
        }

        private void uctlDragButton_EnabledChanged(object sender, EventArgs e)
        {

        }
        #endregion

    }
}
