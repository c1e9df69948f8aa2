Option Strict On
Option Explicit On

Namespace My

    'Запуск программы: главная форма — выбор адреса УТМ (FrmIPSelect). Она открывает меню и
    'закрывается сама, поэтому программа завершается после закрытия всех форм.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterAllFormsClose
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ЕГАИС.FrmIPSelect
        End Sub
    End Class
End Namespace
