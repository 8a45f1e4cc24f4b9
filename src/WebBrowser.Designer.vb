<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WebBrowser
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
        wb = New Microsoft.Web.WebView2.WinForms.WebView2()
        CType(wb, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' wb
        ' 
        wb.Anchor = AnchorStyles.None
        wb.CreationProperties = Nothing
        wb.DefaultBackgroundColor = Color.White
        wb.Location = New Point(12, 13)
        wb.MinimumSize = New Size(20, 20)
        wb.Name = "wb"
        wb.Size = New Size(822, 523)
        wb.TabIndex = 2
        wb.ZoomFactor = 1R
        ' 
        ' WebBrowser
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(939, 608)
        Controls.Add(wb)
        FormBorderStyle = FormBorderStyle.None
        Name = "WebBrowser"
        Opacity = 0R
        ShowIcon = False
        ShowInTaskbar = False
        Text = "Form1"
        CType(wb, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents wb As Microsoft.Web.WebView2.WinForms.WebView2

End Class
