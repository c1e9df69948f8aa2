''' <summary>
''' Dialog that edits a quantity in TextBox1, with its unit picked in ComboBox1, and converts
''' between decalitres and litres by a factor of ten. The caller sets Measure and the text before
''' showing it. Load then picks the unit, and each later unit switch rescales the text. Enter in
''' either control, or Button1, sets AcceptValue and closes with OK; the text-box path first
''' converts a litre value back to decalitres. Closing without acceptance restores the text captured
''' at load.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Holds the text as it was at load, and is put back on close when nothing was accepted.
    ''' </summary>
    Dim DefaultValue As Object = ""
    Public Measure As String = ""
    ''' <summary>
    ''' Read by the Closing handler, so any close that skips an accepting key reverts the text.
    ''' </summary>
    Public AcceptValue As Boolean = False
    Dim StringsFortranslateTo As String = ""

    ''' <summary>
    ''' True only while Load runs, so selecting index 0 during load does not divide the caller's
    ''' value by ten.
    ''' </summary>
    Public FirstOpen As Boolean = False

    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            If ComboBox1.Text = "литры" Then
                ' Swaps "." for "," before the implicit number conversion, so this relies on a
                ' comma decimal separator. Example: "25" litres becomes "2.5". A value that is not
                ' a number is not accepted and the dialog stays open.
                If Not IsNumeric(TextBox1.Text.Replace(".", ",")) Then Exit Sub
                StringsFortranslateTo = (TextBox1.Text.Replace(".", ",")) / 10  'CDbl
                TextBox1.Text = StringsFortranslateTo.Replace(",", ".")
            End If
            ' AcceptValue must be set before DialogResult, because setting DialogResult closes the
            ' dialog and Closing reads the flag.
            AcceptValue = True
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        FirstOpen = True
        ' Captured before the unit is set, since selecting litres multiplies the text by ten.
        DefaultValue = TextBox1.Text
        ' "шт" sets the combo text without choosing an index, and an unlisted unit leaves the
        ' selection as it is. Choosing index 1 here multiplies the loaded text by ten, because
        ' FirstOpen guards only index 0.
        Select Case Measure
            Case "декалитры"
                ComboBox1.SelectedIndex = 0
            Case "литры"
                ComboBox1.SelectedIndex = 1
            Case "шт"
                ComboBox1.Text = "декалитры"
            Case ""
                ComboBox1.SelectedIndex = 0
        End Select
        ' Cleared so that acceptance from an earlier showing of this instance does not carry over.
        AcceptValue = False
        TextBox1.Focus()
        TextBox1.SelectAll()
        FirstOpen = False
    End Sub

    Private Sub Form1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not AcceptValue Then
            TextBox1.Text = DefaultValue
        End If
    End Sub

    Private Sub ComboBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles ComboBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            AcceptValue = True
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        Try
            ' For pieces the number is a count, so switching units leaves it unscaled.
            If Measure = "шт" Then Exit Sub
            If ComboBox1.SelectedIndex = 0 Then
                If FirstOpen Then Exit Sub
                ' Example: "30" litres switched to decalitres becomes "3". Text that is not a
                ' number throws, and the exception is logged with the text unchanged.
                StringsFortranslateTo = (TextBox1.Text.Replace(".", ",")) / 10  'CDbl
                TextBox1.Text = StringsFortranslateTo.Replace(",", ".")
            End If
            If ComboBox1.SelectedIndex = 1 Then
                ' Example: "3.5" decalitres becomes "3,5", times ten gives 35, shown as "35"
                ' litres.
                StringsFortranslateTo = (TextBox1.Text.Replace(".", ",")) * 10  'CDbl
                TextBox1.Text = StringsFortranslateTo.Replace(",", ".")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Passes a synthetic Enter key, so the button shares the litre conversion and acceptance
        ' of the Enter path.
        TextBox1_KeyDown(sender, New System.Windows.Forms.KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub

    Private Sub TextBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox1.KeyPress
        Try
            ' Only digits, comma and Backspace are let through; setting Handled discards every
            ' other keystroke, including a dot.
            If Char.IsNumber(e.KeyChar) Or e.KeyChar = "," Or e.KeyChar = vbBack Then
                Exit Sub
            Else
                e.Handled = True
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub Form1_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Reselects the whole value each time the dialog regains focus, so typing replaces it.
        TextBox1.Focus()
        TextBox1.SelectAll()
    End Sub
End Class
