<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form4
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form4))
        Me.LV = New System.Windows.Forms.ListView()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.TmrAnswer = New System.Windows.Forms.Timer(Me.components)
        Me.Button3 = New System.Windows.Forms.Button()
        Me.TmrCPP = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MicrosoftOfficeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenOfficeLibreOfficeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LV
        '
        Me.LV.Location = New System.Drawing.Point(12, 55)
        Me.LV.Name = "LV"
        Me.LV.Size = New System.Drawing.Size(890, 343)
        Me.LV.TabIndex = 0
        Me.LV.UseCompatibleStateImageBehavior = False
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(12, 12)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(166, 37)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "Запросить список КПП"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'TmrAnswer
        '
        Me.TmrAnswer.Interval = 1000
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(198, 12)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(133, 37)
        Me.Button3.TabIndex = 3
        Me.Button3.Text = "Выгрузить в ..."
        Me.Button3.UseVisualStyleBackColor = True
        '
        'TmrCPP
        '
        Me.TmrCPP.Interval = 5000
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MicrosoftOfficeToolStripMenuItem, Me.OpenOfficeLibreOfficeToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(199, 48)
        '
        'MicrosoftOfficeToolStripMenuItem
        '
        Me.MicrosoftOfficeToolStripMenuItem.Name = "MicrosoftOfficeToolStripMenuItem"
        Me.MicrosoftOfficeToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.MicrosoftOfficeToolStripMenuItem.Text = "Microsoft Office"
        '
        'OpenOfficeLibreOfficeToolStripMenuItem
        '
        Me.OpenOfficeLibreOfficeToolStripMenuItem.Name = "OpenOfficeLibreOfficeToolStripMenuItem"
        Me.OpenOfficeLibreOfficeToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.OpenOfficeLibreOfficeToolStripMenuItem.Text = "OpenOffice/LibreOffice"
        '
        'Form4
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(914, 410)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.LV)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form4"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Form4"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LV As System.Windows.Forms.ListView
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents TmrAnswer As System.Windows.Forms.Timer
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents TmrCPP As System.Windows.Forms.Timer
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MicrosoftOfficeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenOfficeLibreOfficeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
