namespace TalmeFen.Pages
{
    partial class TrayIconView
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TrayIconView));
            menu = new System.Windows.Forms.ContextMenuStrip(components);
            resumeMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            logMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            aboutMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            pauseMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            pause5MenuItem = new System.Windows.Forms.ToolStripMenuItem();
            pause20MenuItem = new System.Windows.Forms.ToolStripMenuItem();
            pause60MenuItem = new System.Windows.Forms.ToolStripMenuItem();
            toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            quitMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            notifyIcon = new System.Windows.Forms.NotifyIcon(components);
            changeOdsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            menu.SuspendLayout();
            SuspendLayout();
            // 
            // menu
            // 
            menu.ImageScalingSize = new System.Drawing.Size(20, 20);
            menu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { resumeMenuItem, logMenuItem, changeOdsToolStripMenuItem, aboutMenuItem, pauseMenuItem, toolStripSeparator1, quitMenuItem });
            menu.Name = "contextMenuStrip1";
            menu.Size = new System.Drawing.Size(241, 235);
         // 
         // resumeMenuItem
         // 
            resumeMenuItem.Name = "resumeMenuItem";
            resumeMenuItem.Size = new System.Drawing.Size(240, 32);
            resumeMenuItem.Text = "Resume";
         // 
         // logMenuItem
         // 
            logMenuItem.Name = "logMenuItem";
            logMenuItem.Size = new System.Drawing.Size(240, 32);
            logMenuItem.Text = "View Log";
         // 
         // aboutMenuItem
         // 
            aboutMenuItem.Name = "aboutMenuItem";
            aboutMenuItem.Size = new System.Drawing.Size(240, 32);
            aboutMenuItem.Text = "About";
         // 
         // pauseMenuItem
         // 
            pauseMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { pause5MenuItem, pause20MenuItem, pause60MenuItem });
            pauseMenuItem.Name = "pauseMenuItem";
            pauseMenuItem.Size = new System.Drawing.Size(240, 32);
            pauseMenuItem.Text = "Pause";
         // 
         // pause5MenuItem
         // 
            pause5MenuItem.Name = "pause5MenuItem";
            pause5MenuItem.Size = new System.Drawing.Size(177, 34);
            pause5MenuItem.Text = "5 mins";
         // 
         // pause20MenuItem
         // 
            pause20MenuItem.Name = "pause20MenuItem";
            pause20MenuItem.Size = new System.Drawing.Size(177, 34);
            pause20MenuItem.Text = "20 mins";
         // 
         // pause60MenuItem
         // 
            pause60MenuItem.Name = "pause60MenuItem";
            pause60MenuItem.Size = new System.Drawing.Size(177, 34);
            pause60MenuItem.Text = "60 mins";
         // 
         // toolStripSeparator1
         // 
            toolStripSeparator1.Name = "toolStripSeparator1";
            toolStripSeparator1.Size = new System.Drawing.Size(237, 6);
            // 
            // quitMenuItem
            // 
            quitMenuItem.Name = "quitMenuItem";
            quitMenuItem.Size = new System.Drawing.Size(240, 32);
            quitMenuItem.Text = "Quit";
         // 
         // notifyIcon
         // 
            notifyIcon.ContextMenuStrip = menu;
            notifyIcon.Icon = (System.Drawing.Icon)resources.GetObject("notifyIcon.Icon");
            notifyIcon.Text = "TalmeFen";
            notifyIcon.Visible = true;
            // 
            // changeOdsToolStripMenuItem
            // 
            changeOdsToolStripMenuItem.Name = "changeOdsToolStripMenuItem";
            changeOdsToolStripMenuItem.Size = new System.Drawing.Size(240, 32);
            changeOdsToolStripMenuItem.Text = "Change ODS Code";
            // 
            // TrayIconView
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(10F, 25F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(1000, 563);
            Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            Name = "TrayIconView";
            Text = "TrayIconView";
            menu.ResumeLayout(false);
            ResumeLayout(false);
        }

        #endregion
        private System.Windows.Forms.ContextMenuStrip menu;
        private System.Windows.Forms.ToolStripMenuItem resumeMenuItem;
        private System.Windows.Forms.ToolStripMenuItem logMenuItem;
        private System.Windows.Forms.ToolStripMenuItem aboutMenuItem;
        private System.Windows.Forms.ToolStripMenuItem quitMenuItem;
        private System.Windows.Forms.ToolStripMenuItem pause5MenuItem;
        private System.Windows.Forms.ToolStripMenuItem pause20MenuItem;
        private System.Windows.Forms.ToolStripMenuItem pause60MenuItem;
        private System.Windows.Forms.ToolStripMenuItem pauseMenuItem;
        private System.Windows.Forms.NotifyIcon notifyIcon;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem changeOdsToolStripMenuItem;
    }
}
