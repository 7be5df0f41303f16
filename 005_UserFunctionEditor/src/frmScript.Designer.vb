Namespace Global.AmosExtensions

    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class frmScript
        Inherits System.Windows.Forms.Form

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        Private components As System.ComponentModel.IContainer

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.txtCode = New System.Windows.Forms.TextBox()
            Me.txtOutput = New System.Windows.Forms.TextBox()
            Me.btnCompile = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'txtCode
            '
            Me.txtCode.AcceptsReturn = True
            Me.txtCode.AcceptsTab = True
            Me.txtCode.Dock = System.Windows.Forms.DockStyle.Fill
            Me.txtCode.Font = New System.Drawing.Font("Courier New", 10.0!)
            Me.txtCode.Multiline = True
            Me.txtCode.Name = "txtCode"
            Me.txtCode.ScrollBars = System.Windows.Forms.ScrollBars.Both
            Me.txtCode.WordWrap = False
            '
            'txtOutput
            '
            Me.txtOutput.Dock = System.Windows.Forms.DockStyle.Bottom
            Me.txtOutput.Multiline = True
            Me.txtOutput.Name = "txtOutput"
            Me.txtOutput.ReadOnly = True
            Me.txtOutput.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtOutput.Size = New System.Drawing.Size(600, 120)
            '
            'btnCompile
            '
            Me.btnCompile.Dock = System.Windows.Forms.DockStyle.Top
            Me.btnCompile.Name = "btnCompile"
            Me.btnCompile.Size = New System.Drawing.Size(600, 28)
            Me.btnCompile.Text = "Compile"
            '
            'frmScript
            '
            Me.ClientSize = New System.Drawing.Size(600, 420)
            Me.Controls.Add(Me.txtCode)
            Me.Controls.Add(Me.txtOutput)
            Me.Controls.Add(Me.btnCompile)
            Me.Name = "frmScript"
            Me.Text = "User function"
            Me.ResumeLayout(False)
            Me.PerformLayout()
        End Sub

        Friend WithEvents txtCode As System.Windows.Forms.TextBox
        Friend WithEvents txtOutput As System.Windows.Forms.TextBox
        Friend WithEvents btnCompile As System.Windows.Forms.Button
    End Class

End Namespace
