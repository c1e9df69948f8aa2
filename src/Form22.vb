''' <summary>
''' Смена ИНН организации: проверенный ИНН сохраняется в GlobalRSAFolder\INN.txt, после чего меню
''' перечитывает данные.
''' </summary>
Public Class Form22
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If SaveINN(TextBox1.Text.Trim) Then
            Close()
        Else
            MsgBox("Неверный ИНН: проверьте количество цифр и контрольную сумму", MsgBoxStyle.Critical, "Внимание!")
        End If
    End Sub

    ''' <summary>
    ''' Сохраняет ИНН, если он проходит CheckINN, и обновляет меню. Возвращает False для неверного ИНН.
    ''' </summary>
    Public Function SaveINN(ByVal NewINN As String) As Boolean
        Try
            If Not CheckINN(NewINN) Then Return False
        Catch ex As InvalidCastException
            Return False
        End Try
        Try
            If Not FileIO.FileSystem.DirectoryExists(PathCon(GlobalRSAFolder)) Then FileIO.FileSystem.CreateDirectory(PathCon(GlobalRSAFolder))
            FileIO.FileSystem.WriteAllText(PathCon(GlobalRSAFolder & "\INN.txt"), NewINN, False)
            frmMenu.isINNChange = True
            frmMenu.Menu_Load(Me, EventArgs.Empty)
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
        Return True
    End Function
End Class
