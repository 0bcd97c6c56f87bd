<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CRNFreeze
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
        Me.BtnDone = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'BtnDone
        '
        Me.BtnDone.BackColor = System.Drawing.Color.Maroon
        Me.BtnDone.Font = New System.Drawing.Font("Cambria", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnDone.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.BtnDone.Location = New System.Drawing.Point(73, 100)
        Me.BtnDone.Name = "BtnDone"
        Me.BtnDone.Size = New System.Drawing.Size(123, 38)
        Me.BtnDone.TabIndex = 0
        Me.BtnDone.Text = "Done"
        Me.BtnDone.UseVisualStyleBackColor = False
        '
        'CRNFreeze
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 262)
        Me.Controls.Add(Me.BtnDone)
        Me.Name = "CRNFreeze"
        Me.Text = "CRNFreeze"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnDone As System.Windows.Forms.Button
End Class
