<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class KesiPrint
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(KesiPrint))
        Me.PageSetupDlg = New System.Windows.Forms.PageSetupDialog
        Me.PrintDoc = New System.Drawing.Printing.PrintDocument
        Me.PrintPreviewDlg = New System.Windows.Forms.PrintPreviewDialog
        Me.ButtonPrint = New System.Windows.Forms.Button
        Me.OpenFileDlg = New System.Windows.Forms.OpenFileDialog
        Me.PrintDlg = New System.Windows.Forms.PrintDialog
        Me.ButtonPrevious = New System.Windows.Forms.Button
        Me.ButtonNext = New System.Windows.Forms.Button
        Me.LblCurrPage = New System.Windows.Forms.Label
        Me.TextBoxPageNum = New System.Windows.Forms.TextBox
        Me.Tim = New System.Windows.Forms.Timer(Me.components)
        Me.PageManager = New AxFILESYSTEMLib.AxPageManager
        CType(Me.PageManager, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PageSetupDlg
        '
        '
        'PrintDoc
        '
        '
        'PrintPreviewDlg
        '
        Me.PrintPreviewDlg.AutoScrollMargin = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDlg.AutoScrollMinSize = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDlg.ClientSize = New System.Drawing.Size(400, 300)
        Me.PrintPreviewDlg.Enabled = True
        Me.PrintPreviewDlg.Icon = CType(resources.GetObject("PrintPreviewDlg.Icon"), System.Drawing.Icon)
        Me.PrintPreviewDlg.Name = "PrintPreviewDlg"
        Me.PrintPreviewDlg.Visible = False
        '
        'ButtonPrint
        '
        Me.ButtonPrint.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ButtonPrint.Location = New System.Drawing.Point(0, 1)
        Me.ButtonPrint.Name = "ButtonPrint"
        Me.ButtonPrint.Size = New System.Drawing.Size(55, 41)
        Me.ButtonPrint.TabIndex = 5
        Me.ButtonPrint.Text = "&Print..."
        Me.ButtonPrint.UseVisualStyleBackColor = False
        '
        'OpenFileDlg
        '
        Me.OpenFileDlg.FileName = "OpenFileDlg"
        '
        'PrintDlg
        '
        Me.PrintDlg.UseEXDialog = True
        '
        'ButtonPrevious
        '
        Me.ButtonPrevious.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ButtonPrevious.Location = New System.Drawing.Point(219, 532)
        Me.ButtonPrevious.Name = "ButtonPrevious"
        Me.ButtonPrevious.Size = New System.Drawing.Size(55, 39)
        Me.ButtonPrevious.TabIndex = 6
        Me.ButtonPrevious.Text = "<<"
        Me.ButtonPrevious.UseVisualStyleBackColor = False
        '
        'ButtonNext
        '
        Me.ButtonNext.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ButtonNext.Location = New System.Drawing.Point(348, 532)
        Me.ButtonNext.Name = "ButtonNext"
        Me.ButtonNext.Size = New System.Drawing.Size(55, 39)
        Me.ButtonNext.TabIndex = 7
        Me.ButtonNext.Text = ">>"
        Me.ButtonNext.UseVisualStyleBackColor = False
        '
        'LblCurrPage
        '
        Me.LblCurrPage.AutoSize = True
        Me.LblCurrPage.BackColor = System.Drawing.Color.Gainsboro
        Me.LblCurrPage.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblCurrPage.Location = New System.Drawing.Point(313, 553)
        Me.LblCurrPage.Name = "LblCurrPage"
        Me.LblCurrPage.Size = New System.Drawing.Size(17, 18)
        Me.LblCurrPage.TabIndex = 8
        Me.LblCurrPage.Text = "0"
        '
        'TextBoxPageNum
        '
        Me.TextBoxPageNum.BackColor = System.Drawing.Color.Gainsboro
        Me.TextBoxPageNum.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxPageNum.Location = New System.Drawing.Point(280, 551)
        Me.TextBoxPageNum.Name = "TextBoxPageNum"
        Me.TextBoxPageNum.Size = New System.Drawing.Size(28, 20)
        Me.TextBoxPageNum.TabIndex = 9
        '
        'Tim
        '
        '
        'PageManager
        '
        Me.PageManager.Enabled = True
        Me.PageManager.Location = New System.Drawing.Point(0, 0)
        Me.PageManager.Name = "PageManager"
        Me.PageManager.OcxState = CType(resources.GetObject("PageManager.OcxState"), System.Windows.Forms.AxHost.State)
        Me.PageManager.Size = New System.Drawing.Size(100, 50)
        Me.PageManager.TabIndex = 0
        '
        'KesiPrint
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(623, 571)
        Me.Controls.Add(Me.PageManager)
        Me.Controls.Add(Me.TextBoxPageNum)
        Me.Controls.Add(Me.LblCurrPage)
        Me.Controls.Add(Me.ButtonNext)
        Me.Controls.Add(Me.ButtonPrevious)
        Me.Controls.Add(Me.ButtonPrint)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = My.Resources.Resources.AppIcon
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(4, 23)
        Me.MinimumSize = New System.Drawing.Size(300, 120)
        Me.Name = "KesiPrint"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Afdrukken KES bestanden"
        CType(Me.PageManager, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PageSetupDlg As System.Windows.Forms.PageSetupDialog
    Friend WithEvents PrintDoc As System.Drawing.Printing.PrintDocument
    Friend WithEvents PrintPreviewDlg As System.Windows.Forms.PrintPreviewDialog
    Friend WithEvents ButtonPrint As System.Windows.Forms.Button
    Friend WithEvents OpenFileDlg As System.Windows.Forms.OpenFileDialog
    Friend WithEvents PrintDlg As System.Windows.Forms.PrintDialog
    Friend WithEvents ButtonPrevious As System.Windows.Forms.Button
    Friend WithEvents ButtonNext As System.Windows.Forms.Button
    Friend WithEvents LblCurrPage As System.Windows.Forms.Label
    Friend WithEvents TextBoxPageNum As System.Windows.Forms.TextBox
    Friend WithEvents Tim As System.Windows.Forms.Timer
    Public WithEvents PageManager As AxFILESYSTEMLib.AxPageManager

End Class
