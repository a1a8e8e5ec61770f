<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormMaterialBrowser
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.WbMaterial = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'WbMaterial
        '
        Me.WbMaterial.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WbMaterial.Location = New System.Drawing.Point(0, 0)
        Me.WbMaterial.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WbMaterial.Name = "WbMaterial"
        Me.WbMaterial.Size = New System.Drawing.Size(484, 462)
        Me.WbMaterial.TabIndex = 0
        '
        'FormMaterialBrowser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 462)
        Me.Controls.Add(Me.WbMaterial)
        Me.Name = "FormMaterialBrowser"
        Me.Text = "Material Details"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents WbMaterial As WebBrowser
End Class
