<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BaudokMain
    Inherits TORTERIO.PlugInLib.AbstractPlugInUC

    'PlugIn overrides dispose to clean up the component list.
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
        Me.panTop = New System.Windows.Forms.Panel()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.hostMain = New System.Windows.Forms.Integration.ElementHost()
        Me.SuspendLayout()
        '
        'panTop
        '
        Me.panTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.panTop.Location = New System.Drawing.Point(0, 0)
        Me.panTop.Name = "panTop"
        Me.panTop.Size = New System.Drawing.Size(428, 100)
        Me.panTop.TabIndex = 8
        Me.panTop.Visible = False
        '
        'hostMain
        '
        Me.hostMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.hostMain.Location = New System.Drawing.Point(0, 0)
        Me.hostMain.Name = "hostMain"
        Me.hostMain.Size = New System.Drawing.Size(428, 717)
        Me.hostMain.TabIndex = 10
        Me.hostMain.Text = "ElementHost2"
        Me.hostMain.Child = Nothing
        '
        'BaudokMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.hostMain)
        Me.Controls.Add(Me.panTop)
        Me.Name = "BaudokMain"
        Me.Size = New System.Drawing.Size(428, 717)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents panTop As System.Windows.Forms.Panel
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents hostMain As System.Windows.Forms.Integration.ElementHost
End Class
