Partial Class frmRetrieve
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents btnFind As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents tabLayout As System.Windows.Forms.TabControl
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFinger As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFingerSearch As System.Windows.Forms.MenuItem
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnFind = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnReset = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.tabLayout = New System.Windows.Forms.TabControl
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.mnuFinger = New System.Windows.Forms.MenuItem
        Me.mnuFingerSearch = New System.Windows.Forms.MenuItem
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        Me.SuspendLayout()
        '
        'btnFind
        '
        Me.btnFind.Location = New System.Drawing.Point(112, 240)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(56, 24)
        Me.btnFind.TabIndex = 2
        Me.btnFind.Text = "Find"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(176, 240)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(56, 24)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(48, 240)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(56, 24)
        Me.btnReset.TabIndex = 1
        Me.btnReset.Text = "Reset"
        '
        'tabLayout
        '
        Me.tabLayout.Location = New System.Drawing.Point(0, 0)
        Me.tabLayout.Name = "tabLayout"
        Me.tabLayout.SelectedIndex = 0
        Me.tabLayout.Size = New System.Drawing.Size(234, 232)
        Me.tabLayout.TabIndex = 0
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.Add(Me.mnuFinger)
        '
        'mnuFinger
        '
        Me.mnuFinger.MenuItems.Add(Me.mnuFingerSearch)
        Me.mnuFinger.Text = "Finger"
        '
        'mnuFingerSearch
        '
        Me.mnuFingerSearch.Text = "Search"
        '
        'frmRetrieve
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(234, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.tabLayout)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.btnFind)
        Me.Controls.Add(Me.btnCancel)
        Me.Menu = Me.mnuMain
        Me.Name = "frmRetrieve"
        Me.Text = "Retrieve"
        Me.ResumeLayout(False)

    End Sub
End Class
