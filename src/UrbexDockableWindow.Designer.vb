<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UrbexDockableWindow
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.labelPlaceholder = New System.Windows.Forms.Label
        Me.UrbexViewer1 = New Urbex20.UrbexViewer
        Me.SuspendLayout()
        ' 
        ' labelPlaceholder
        ' 
        Me.labelPlaceholder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labelPlaceholder.Location = New System.Drawing.Point(0, 0)
        Me.labelPlaceholder.Name = "labelPlaceholder"
        Me.labelPlaceholder.Size = New System.Drawing.Size(493, 453)
        Me.labelPlaceholder.TabIndex = 1
        Me.labelPlaceholder.Text = "Place controls on the canvas for your dockable window definition"
        Me.labelPlaceholder.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        ' 
        ' UrbexViewer1
        ' 
        Me.UrbexViewer1.BackgroundColor = -2147483633
        Me.UrbexViewer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UrbexViewer1.ForegroundColor = -2147483630
        Me.UrbexViewer1.Location = New System.Drawing.Point(0, 0)
        Me.UrbexViewer1.Name = "UrbexViewer1"
        Me.UrbexViewer1.Size = New System.Drawing.Size(493, 453)
        Me.UrbexViewer1.TabIndex = 2
        ' 
        ' UrbexDockableWindow
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.UrbexViewer1)
        Me.Controls.Add(Me.labelPlaceholder)
        Me.Name = "UrbexDockableWindow"
        Me.Size = New System.Drawing.Size(493, 453)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents labelPlaceholder As System.Windows.Forms.Label
    Friend WithEvents UrbexViewer1 As Urbex20.UrbexViewer
End Class
