<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form9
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form9))
        Me.LV = New System.Windows.Forms.ListView()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TmrAnswer = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonRepeal = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MicrosoftOfficeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenOfficeLibreOfficeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.ButtonNoWait = New System.Windows.Forms.Button()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LV
        '
        Me.LV.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LV.HideSelection = False
        Me.LV.Location = New System.Drawing.Point(12, 55)
        Me.LV.Name = "LV"
        Me.LV.Size = New System.Drawing.Size(984, 344)
        Me.LV.TabIndex = 4
        Me.LV.UseCompatibleStateImageBehavior = False
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(122, 12)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(116, 35)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "Акт расхождений" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "по накладной..."
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.ForeColor = System.Drawing.Color.Green
        Me.Button1.Location = New System.Drawing.Point(13, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(103, 35)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "Принять" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "накладную"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'TmrAnswer
        '
        Me.TmrAnswer.Interval = 5000
        '
        'ButtonRepeal
        '
        Me.ButtonRepeal.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonRepeal.Location = New System.Drawing.Point(682, 12)
        Me.ButtonRepeal.Name = "ButtonRepeal"
        Me.ButtonRepeal.Size = New System.Drawing.Size(141, 35)
        Me.ButtonRepeal.TabIndex = 6
        Me.ButtonRepeal.Text = "Отменить проведение"
        Me.ButtonRepeal.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.ForeColor = System.Drawing.Color.Red
        Me.Button3.Location = New System.Drawing.Point(244, 12)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(112, 35)
        Me.Button3.TabIndex = 3
        Me.Button3.Text = "Отказаться" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "от накладной"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button5.Location = New System.Drawing.Point(837, 12)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(154, 35)
        Me.Button5.TabIndex = 7
        Me.Button5.Text = "Информация..."
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button6.Location = New System.Drawing.Point(562, 12)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(116, 35)
        Me.Button6.TabIndex = 5
        Me.Button6.Text = "Возврат поставщику..."
        Me.Button6.UseVisualStyleBackColor = True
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
        'Button7
        '
        Me.Button7.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button7.Location = New System.Drawing.Point(442, 12)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(114, 35)
        Me.Button7.TabIndex = 4
        Me.Button7.Text = "Выгрузить в ..."
        Me.Button7.UseVisualStyleBackColor = True
        '
        'ButtonNoWait
        '
        Me.ButtonNoWait.Enabled = False
        Me.ButtonNoWait.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.ButtonNoWait.Location = New System.Drawing.Point(383, 12)
        Me.ButtonNoWait.Name = "ButtonNoWait"
        Me.ButtonNoWait.Size = New System.Drawing.Size(103, 35)
        Me.ButtonNoWait.TabIndex = 8
        Me.ButtonNoWait.Text = "Сбросить ожидание"
        Me.ButtonNoWait.UseVisualStyleBackColor = True
        '
        'Form9
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 411)
        Me.Controls.Add(Me.ButtonNoWait)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.ButtonRepeal)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.LV)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form9"
        Me.Text = "Накладные"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LV As System.Windows.Forms.ListView
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents TmrAnswer As System.Windows.Forms.Timer
    Friend WithEvents ButtonRepeal As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MicrosoftOfficeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenOfficeLibreOfficeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents ButtonNoWait As System.Windows.Forms.Button
End Class
