''' <summary>
''' Dialog that takes a waybill identifier through a masked box and, after a Yes confirmation, sends
''' it with RequestRepealWB. An answer that is non-empty and does not start with "error" is saved to
''' a new file in a folder under "db\Archived TTN" named from RSA, and the form closes. An error
''' answer is shown in a message box and the form stays open. The caption serves as the status line,
''' and Timer1 restores the default caption after a mask warning.
''' </summary>
Public Class Form10
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' An incomplete mask skips the request and shows a warning in the caption until Timer1
        ' fires.
        If MaskedTextBox1.MaskFull = True Then
            If MaskedTextBox1.MaskCompleted Then
                Dim Answer As String = ""
                Dim StrFolder As String = "db\Archived TTN\" & RSA & "\"
                ' Each request gets a new GUID, so every saved answer lands in its own file.
                Dim StrID As String = StrFolder & "WaitAnswerRequestRepealWB_" & Guid.NewGuid().ToString 'Имя файла должно быть таким, так как только так можно сопоставить сохраненный ответ организации при следующем запуске программы
                Const MsgBoxStyle As MsgBoxStyle = Microsoft.VisualBasic.MsgBoxStyle.YesNo + Microsoft.VisualBasic.MsgBoxStyle.Critical + Microsoft.VisualBasic.MsgBoxStyle.DefaultButton2
                If MsgBox("Вы действительно хотите ОТМЕНИТЬ ПРОВЕДЕНИЕ накладной?", MsgBoxStyle, "Внимание!") = vbYes Then
                    SetStatus("Обработка запроса...")

                    Answer = RequestRepealWB(LocalHost, MaskedTextBox1.Text)
                    ' Mid takes the first five characters, so any answer beginning with "error"
                    ' counts as a failure and the user can try again.
                    If Answer = "" Or Mid(Answer, 1, 5) = "error" Then
                        MsgBox(Answer)
                        SetStatus("")
                        Exit Sub
                    Else
                        'Сохраняем ответ сервера повторения по данном запросу в локальный файл на случай потери связи
                        If FileIO.FileSystem.DirectoryExists(StrFolder) = False Then
                            FileIO.FileSystem.CreateDirectory(StrFolder)
                        End If
                        FileIO.FileSystem.WriteAllText(StrID, Answer, False)
                        SetStatus("Ожидание отмены проведения накладной...")

                    End If
                End If
                ' Reached after a saved answer or after the user answers No, so declining also
                ' closes the dialog.
                Close()
            End If
        Else
            SetStatus("Не соответсвует идентификатору накладной")
            ' The timer's first tick restores the default caption and disables itself.
            Timer1.Enabled = True
        End If
    End Sub
    Public Sub SetStatus(Optional ByVal MSG As String = "")
        Text = MSG
    End Sub

    Private Sub Form10_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MaskedTextBox1.Text = ""
        MaskedTextBox1.Focus()
        MaskedTextBox1.Focus()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        SetStatus("Отменить проведение ТТН")
        Timer1.Enabled = False
        Timer1.Stop()
    End Sub
End Class
