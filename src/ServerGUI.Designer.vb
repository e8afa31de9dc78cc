<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServerGUI
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ServerGUI))
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.mnuOptions = New System.Windows.Forms.MenuItem()
        Me.mnuOptionsAbout = New System.Windows.Forms.MenuItem()
        Me.mnuOptionsDebug = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        Me.txtInfo = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.mnuOptions)
        Me.mainMenu1.MenuItems.Add(Me.mnuExit)
        '
        'mnuOptions
        '
        Me.mnuOptions.MenuItems.Add(Me.mnuOptionsAbout)
        Me.mnuOptions.MenuItems.Add(Me.mnuOptionsDebug)
        Me.mnuOptions.Text = "Options"
        '
        'mnuOptionsAbout
        '
        Me.mnuOptionsAbout.Text = "About..."
        '
        'mnuOptionsDebug
        '
        Me.mnuOptionsDebug.Text = "Debug Mode..."
        '
        'mnuExit
        '
        Me.mnuExit.Text = "Exit"
        '
        'txtInfo
        '
        Me.txtInfo.BackColor = System.Drawing.SystemColors.Info
        Me.txtInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtInfo.Location = New System.Drawing.Point(0, 0)
        Me.txtInfo.Multiline = True
        Me.txtInfo.Name = "txtInfo"
        Me.txtInfo.ReadOnly = True
        Me.txtInfo.Size = New System.Drawing.Size(176, 180)
        Me.txtInfo.TabIndex = 0
        '
        'ServerGUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(176, 180)
        Me.Controls.Add(Me.txtInfo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Menu = Me.mainMenu1
        Me.Name = "ServerGUI"
        Me.Text = "RFCOMM Server"
        Me.ResumeLayout(False)

    End Sub

    Private mainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents mnuOptions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOptionsAbout As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOptionsDebug As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents txtInfo As System.Windows.Forms.TextBox

End Class
