Imports System.Reflection

Public Class StartTests
    <Fact>
    Public Sub TheStartFormIsTheAddressPickerAndItOpens()
        Dim app As New ЕГАИС.My.MyApplication()
        ' OnCreateMainForm is protected, so reflection calls it to set MainForm without starting
        ' the application loop.
        app.GetType().GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim main As Form = app.GetType().GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app)
        Assert.IsType(Of FrmIPSelect)(main)
        main.Show()
        Assert.True(main.Visible)
        Assert.Equal("Адрес подключения к УТМ", main.Controls.OfType(Of Label).First().Text)
        main.Close()
    End Sub

    <Fact>
    Public Sub TheMenuShowsTheModulesVersionIdAndCompany()
        Using utm As New TestUtm()
            Dim menu As New frmMenu()
            ' Menu_Load is called directly against the TestUtm server, and the labels are filled
            ' from its answers.
            menu.Menu_Load(menu, EventArgs.Empty)
            Assert.Equal("4.2.0", menu.Label4.Text)
            Assert.Equal("030000111222", menu.Label5.Text)
            Assert.Equal("7707083893", menu.Label6.Text)
            Assert.Equal("ООО Ромашка", menu.Label8.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AModuleGoneAtMenuLoadOffersTheAddressPicker()
        Using utm As New TestUtm()
            ' With no module at the address, Menu_Load shows two messages and then leaves the
            ' address picker visible.
            Module1.LocalHost = TestUtm.DeadHost()
            Dim menu As New frmMenu()
            Using answers As New Dialogs()
                menu.Menu_Load(menu, EventArgs.Empty)
                Assert.Equal(2, answers.Messages.Count)
            End Using
            Assert.True(ЕГАИС.My.MyProject.Forms.FrmIPSelect.Visible)
            ЕГАИС.My.MyProject.Forms.FrmIPSelect.Hide()
        End Using
    End Sub
End Class
