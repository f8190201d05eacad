<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NavigationView
   Inherits System.Windows.Forms.UserControl

   'UserControl1 overrides dispose to clean up the component list.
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
      Me.extCSMenu = New TALMEBEX.Infrastructure.Control.WICExtender()
      Me.tvwCSMenu = New System.Windows.Forms.TreeView()
      Me.SuspendLayout()
      '
      'tvwCSMenu
      '
      Me.tvwCSMenu.Dock = System.Windows.Forms.DockStyle.Fill
      Me.tvwCSMenu.Location = New System.Drawing.Point(0, 0)
      Me.tvwCSMenu.Name = "tvwCSMenu"
      Me.tvwCSMenu.Size = New System.Drawing.Size(173, 275)
      Me.tvwCSMenu.TabIndex = 1
      '
      'NavigationView
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.Controls.Add(Me.tvwCSMenu)
      Me.Name = "NavigationView"
      Me.Size = New System.Drawing.Size(173, 275)
      Me.ResumeLayout(False)

   End Sub
   Friend WithEvents tvwCSMenu As System.Windows.Forms.TreeView
   Friend WithEvents extCSMenu As TALMEBEX.Infrastructure.Control.WICExtender

End Class
