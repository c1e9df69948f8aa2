''' <summary>
''' Answers the modal dialogs that a handler opens on the test's thread (a WinForms timer ticks inside
''' their modal loop): the answer gets each modal form; a message box not otherwise answered is
''' closed with Yes (or OK), and its text is kept.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Private ReadOnly timer As New Timer With {.Interval = 200}
    Public ReadOnly Messages As New List(Of String)

    Public Sub New()
        Me.New(Function(f) False)
    End Sub

    Public Sub New(answer As Func(Of Form, Boolean))
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList()
                                       Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                       If text IsNot Nothing Then Messages.Add(CStr(text.GetValue(f)))
                                       If Not answer(f) Then
                                           Dim buttons = f.Controls.OfType(Of Button).ToList()
                                           Dim yes = buttons.FirstOrDefault(Function(b) b.DialogResult = DialogResult.Yes OrElse b.DialogResult = DialogResult.OK)
                                           If yes Is Nothing Then yes = buttons.First()
                                           yes.PerformClick()
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
