<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormRegister3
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormRegister3))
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
        Me.tmrMark = New System.Windows.Forms.Timer(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.tmrAutoRequestMark = New System.Windows.Forms.Timer(Me.components)
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Timer10MinCalc = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ContextMenuStrip2.SuspendLayout()
        Me.SuspendLayout()
        '
        'LV
        '
        Me.LV.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LV.HideSelection = False
        Me.LV.Location = New System.Drawing.Point(12, 65)
        Me.LV.Name = "LV"
        Me.LV.Size = New System.Drawing.Size(1051, 350)
        Me.LV.TabIndex = 0
        Me.LV.UseCompatibleStateImageBehavior = False
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(12, 11)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(177, 38)
        Me.Button2.TabIndex = 1
        Me.Button2.Text = "Запросить остатки на Складе"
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
        Me.Button3.Location = New System.Drawing.Point(430, 11)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(146, 38)
        Me.Button3.TabIndex = 3
        Me.Button3.Text = "Выгрузить в ..."
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(623, 11)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(162, 38)
        Me.Button4.TabIndex = 4
        Me.Button4.Text = "Списать..."
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(206, 11)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(173, 38)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "Запросить марки"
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
        'tmrMark
        '
        Me.tmrMark.Interval = 1000
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(805, 11)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(162, 38)
        Me.Button5.TabIndex = 5
        Me.Button5.Text = "Показать марки"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(983, 12)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(162, 38)
        Me.Button6.TabIndex = 6
        Me.Button6.Text = "Фиксация марок"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'tmrAutoRequestMark
        '
        Me.tmrAutoRequestMark.Interval = 2000
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(983, 12)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(162, 38)
        Me.Button7.TabIndex = 7
        Me.Button7.Text = "Автозапрос марок"
        Me.Button7.UseVisualStyleBackColor = True
        '
        'Timer10MinCalc
        '
        Me.Timer10MinCalc.Interval = 1000
        '
        'FormRegister3
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1075, 427)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.LV)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "FormRegister3"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "FormRegister3"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ContextMenuStrip2.ResumeLayout(False)
        Me.ResumeLayout(False)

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
    Friend WithEvents tmrMark As System.Windows.Forms.Timer
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents tmrAutoRequestMark As System.Windows.Forms.Timer
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Timer10MinCalc As System.Windows.Forms.Timer
End Class
