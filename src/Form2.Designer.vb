<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
	Inherits System.Windows.Forms.Form

	'Форма  переопределяет dispose для очистки списка компонентов.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso (components IsNot Nothing) Then
				components.Dispose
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form2))
        Me.LV = New System.Windows.Forms.ListView()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.TmrAnswer = New System.Windows.Forms.Timer(Me.components)
        Me.tmrOst = New System.Windows.Forms.Timer(Me.components)
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MicrosoftOfficeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenOfficeLibreOfficeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.КопироватьТекстЯчейкиToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.КопироватьТекстСтрокиToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ContextMenuStrip2.SuspendLayout()
        Me.SuspendLayout()
        '
        'LV
        '
        Me.LV.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LV.Location = New System.Drawing.Point(12, 73)
        Me.LV.Name = "LV"
        Me.LV.Size = New System.Drawing.Size(974, 325)
        Me.LV.TabIndex = 0
        Me.LV.UseCompatibleStateImageBehavior = False
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(12, 11)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(166, 40)
        Me.Button2.TabIndex = 1
        Me.Button2.Text = "Запросить текущие остатки"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'TmrAnswer
        '
        Me.TmrAnswer.Interval = 10000
        '
        'tmrOst
        '
        Me.tmrOst.Interval = 60000
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(202, 11)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(133, 40)
        Me.Button3.TabIndex = 2
        Me.Button3.Text = "Выгрузить в ..."
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(371, 11)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(162, 40)
        Me.Button4.TabIndex = 3
        Me.Button4.Text = "Переместить В Регистр 2..."
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(572, 11)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(193, 40)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "Отметить всё"
        Me.Button1.UseVisualStyleBackColor = True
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
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.КопироватьТекстЯчейкиToolStripMenuItem, Me.КопироватьТекстСтрокиToolStripMenuItem})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip2"
        Me.ContextMenuStrip2.Size = New System.Drawing.Size(286, 48)
        '
        'КопироватьТекстЯчейкиToolStripMenuItem
        '
        Me.КопироватьТекстЯчейкиToolStripMenuItem.Name = "КопироватьТекстЯчейкиToolStripMenuItem"
        Me.КопироватьТекстЯчейкиToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.КопироватьТекстЯчейкиToolStripMenuItem.Size = New System.Drawing.Size(285, 22)
        Me.КопироватьТекстЯчейкиToolStripMenuItem.Text = "Копировать текст ячейки"
        '
        'КопироватьТекстСтрокиToolStripMenuItem
        '
        Me.КопироватьТекстСтрокиToolStripMenuItem.Name = "КопироватьТекстСтрокиToolStripMenuItem"
        Me.КопироватьТекстСтрокиToolStripMenuItem.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
                    Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.КопироватьТекстСтрокиToolStripMenuItem.Size = New System.Drawing.Size(285, 22)
        Me.КопироватьТекстСтрокиToolStripMenuItem.Text = "Копировать текст строки"
        '
        'Form2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(998, 410)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.LV)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form2"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Form2"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ContextMenuStrip1.ResumeLayout(false)
        Me.ContextMenuStrip2.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents LV As System.Windows.Forms.ListView
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents TmrAnswer As System.Windows.Forms.Timer
    Friend WithEvents tmrOst As System.Windows.Forms.Timer
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MicrosoftOfficeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenOfficeLibreOfficeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents КопироватьТекстЯчейкиToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents КопироватьТекстСтрокиToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
