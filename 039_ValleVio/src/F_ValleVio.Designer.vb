<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_ValleVio
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F_ValleVio))
        Me.chkTrace = New System.Windows.Forms.CheckBox()
        Me.btnInstall = New System.Windows.Forms.Button()
        Me.txtOutputMsg = New System.Windows.Forms.TextBox()
        Me.txtCommand = New System.Windows.Forms.TextBox()
        Me.tvwServers = New System.Windows.Forms.TreeView()
        Me.ImageListIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.SourceFile = New System.Windows.Forms.OpenFileDialog()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.cmbDomain = New System.Windows.Forms.ComboBox()
        Me.txtSwitches = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label7 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'chkTrace
        '
        resources.ApplyResources(Me.chkTrace, "chkTrace")
        Me.chkTrace.Name = "chkTrace"
        Me.chkTrace.UseVisualStyleBackColor = True
        '
        'btnInstall
        '
        resources.ApplyResources(Me.btnInstall, "btnInstall")
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.UseVisualStyleBackColor = True
        '
        'txtOutputMsg
        '
        resources.ApplyResources(Me.txtOutputMsg, "txtOutputMsg")
        Me.txtOutputMsg.Name = "txtOutputMsg"
        Me.txtOutputMsg.ReadOnly = True
        '
        'txtCommand
        '
        Me.txtCommand.AcceptsReturn = True
        resources.ApplyResources(Me.txtCommand, "txtCommand")
        Me.txtCommand.Name = "txtCommand"
        '
        'tvwServers
        '
        resources.ApplyResources(Me.tvwServers, "tvwServers")
        Me.tvwServers.CheckBoxes = True
        Me.tvwServers.HideSelection = False
        Me.tvwServers.ImageList = Me.ImageListIcons
        Me.tvwServers.Name = "tvwServers"
        '
        'ImageListIcons
        '
        Me.ImageListIcons.ImageStream = CType(resources.GetObject("ImageListIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageListIcons.Images.SetKeyName(0, "computer.ico")
        '
        'SourceFile
        '
        '
        'btnBrowse
        '
        resources.ApplyResources(Me.btnBrowse, "btnBrowse")
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnRefresh
        '
        resources.ApplyResources(Me.btnRefresh, "btnRefresh")
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'cmbDomain
        '
        resources.ApplyResources(Me.cmbDomain, "cmbDomain")
        Me.cmbDomain.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDomain.FormattingEnabled = True
        Me.cmbDomain.Name = "cmbDomain"
        Me.cmbDomain.Sorted = True
        '
        'txtSwitches
        '
        resources.ApplyResources(Me.txtSwitches, "txtSwitches")
        Me.txtSwitches.Name = "txtSwitches"
        Me.ToolTip1.SetToolTip(Me.txtSwitches, resources.GetString("txtSwitches.ToolTip"))
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'F_ValleVio
        '
        Me.AcceptButton = Me.btnInstall
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtSwitches)
        Me.Controls.Add(Me.cmbDomain)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.tvwServers)
        Me.Controls.Add(Me.txtCommand)
        Me.Controls.Add(Me.txtOutputMsg)
        Me.Controls.Add(Me.btnInstall)
        Me.Controls.Add(Me.chkTrace)
        Me.Name = "F_ValleVio"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkTrace As System.Windows.Forms.CheckBox
    Friend WithEvents btnInstall As System.Windows.Forms.Button
    Friend WithEvents txtOutputMsg As System.Windows.Forms.TextBox
    Friend WithEvents txtCommand As System.Windows.Forms.TextBox
    Friend WithEvents tvwServers As System.Windows.Forms.TreeView
    Friend WithEvents SourceFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents cmbDomain As System.Windows.Forms.ComboBox
    Friend WithEvents ImageListIcons As System.Windows.Forms.ImageList
    Friend WithEvents txtSwitches As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label7 As System.Windows.Forms.Label

End Class
