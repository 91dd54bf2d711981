<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EditPaletteForm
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
        Me.tipColorValue = New System.Windows.Forms.ToolTip(Me.components)
        Me.cdColorPicker = New System.Windows.Forms.ColorDialog()
        Me.SuspendLayout()
        'tipColorValue
        Me.tipColorValue.AutoPopDelay = 10000
        Me.tipColorValue.InitialDelay = 10
        Me.tipColorValue.ReshowDelay = 100
        Me.tipColorValue.ShowAlways = True
        'cdColorPicker
        Me.cdColorPicker.AnyColor = True
        Me.cdColorPicker.FullOpen = True
        'EditPaletteForm
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(396, 396)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "EditPaletteForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Palette"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tipColorValue As System.Windows.Forms.ToolTip
    Friend WithEvents cdColorPicker As System.Windows.Forms.ColorDialog
End Class
