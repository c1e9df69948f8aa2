<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form3_2
    Inherits System.Windows.Forms.Form

    'MDI родительская форма переопределяет этот метод, чтобы очистить расположения
    'Форма Windows Forms вызывает его для очистки списка компонентов.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form3_2))
        Me.LV = New System.Windows.Forms.ListView()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TmrAnswer = New System.Windows.Forms.Timer(Me.components)
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.DateTimePicker1 = New System.Windows.Forms.DateTimePicker()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.tmrOst = New System.Windows.Forms.Timer(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.LabelWOF = New System.Windows.Forms.Label()
        Me.TextBoxWOF = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'LV
        '
        Me.LV.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LV.HideSelection = False
        Me.LV.Location = New System.Drawing.Point(-7, 60)
        Me.LV.Name = "LV"
        Me.LV.Size = New System.Drawing.Size(1036, 315)
        Me.LV.TabIndex = 0
        Me.LV.UseCompatibleStateImageBehavior = False
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Location = New System.Drawing.Point(12, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(152, 43)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "Поставить на баланс"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'TmrAnswer
        '
        Me.TmrAnswer.Interval = 10000
        '
        'ComboBox1
        '
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(642, 11)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(214, 21)
        Me.ComboBox1.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(515, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(115, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Причина постановки:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(515, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(101, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Дата  постановки:"
        '
        'DateTimePicker1
        '
        Me.DateTimePicker1.Location = New System.Drawing.Point(642, 37)
        Me.DateTimePicker1.Name = "DateTimePicker1"
        Me.DateTimePicker1.Size = New System.Drawing.Size(129, 20)
        Me.DateTimePicker1.TabIndex = 6
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(307, 11)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(169, 43)
        Me.Button4.TabIndex = 4
        Me.Button4.Text = "Запросить информацию по неизвестным алкокодам"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(204, 11)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(97, 21)
        Me.Button3.TabIndex = 2
        Me.Button3.Text = "+ Добавить"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(204, 33)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(97, 21)
        Me.Button5.TabIndex = 3
        Me.Button5.Text = "- Удалить"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'tmrOst
        '
        Me.tmrOst.Interval = 5000
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 500
        '
        'LabelWOF
        '
        Me.LabelWOF.AutoSize = True
        Me.LabelWOF.Location = New System.Drawing.Point(877, 15)
        Me.LabelWOF.Name = "LabelWOF"
        Me.LabelWOF.Size = New System.Drawing.Size(263, 13)
        Me.LabelWOF.TabIndex = 6
        Me.LabelWOF.Text = "Рег. номер акта списания по типу ""Пересортица"":"
        '
        'TextBoxWOF
        '
        Me.TextBoxWOF.Location = New System.Drawing.Point(880, 35)
        Me.TextBoxWOF.Name = "TextBoxWOF"
        Me.TextBoxWOF.Size = New System.Drawing.Size(178, 20)
        Me.TextBoxWOF.TabIndex = 7
        '
        'Form3_2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(1060, 387)
        Me.Controls.Add(Me.TextBoxWOF)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.LabelWOF)
        Me.Controls.Add(Me.DateTimePicker1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.LV)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "Form3_2"
        Me.Text = "Поставить на баланс в Торговый зал"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents TmrAnswer As System.Windows.Forms.Timer
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents DateTimePicker1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents tmrOst As System.Windows.Forms.Timer
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Public WithEvents LV As System.Windows.Forms.ListView
    Friend WithEvents LabelWOF As System.Windows.Forms.Label
    Friend WithEvents TextBoxWOF As System.Windows.Forms.TextBox
End Class
