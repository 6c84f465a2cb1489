namespace Lannetra.Config.Controls
{
    partial class uctlDragButton
    {
        private System.ComponentModel.IContainer components;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlDragButton));
            this.cmdButton = new System.Windows.Forms.Button();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.SuspendLayout();
            // 
            // cmdButton
            // 
            resources.ApplyResources(this.cmdButton, "cmdButton");
            this.cmdButton.Name = "cmdButton";
            this.toolTip.SetToolTip(this.cmdButton, resources.GetString("cmdButton.ToolTip"));
            this.cmdButton.UseVisualStyleBackColor = true;
            this.cmdButton.Click += new System.EventHandler(this.cmdButton_Click);
            this.cmdButton.MouseDown += new System.Windows.Forms.MouseEventHandler(this.cmdButton_MouseDown);
            this.cmdButton.MouseMove += new System.Windows.Forms.MouseEventHandler(this.cmdButton_MouseMove);
            this.cmdButton.MouseUp += new System.Windows.Forms.MouseEventHandler(this.cmdButton_MouseUp);
            // 
            // uctlDragButton
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.cmdButton);
            this.Name = "uctlDragButton";
            this.EnabledChanged += new System.EventHandler(this.uctlDragButton_EnabledChanged);
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Button cmdButton;
        private System.Windows.Forms.ToolTip toolTip;
    }
}
