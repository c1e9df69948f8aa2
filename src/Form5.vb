' Looks up a product's full name by its alcohol code in up to two local XML stock files and shows
' it on the form. Pressing Enter in TextBox1 converts its contents to a code through
' Get_AlcoCodeFromAkciz and puts that code in TextBox2. It then searches the db\ file ending in
' -ost.xml, and only if that finds nothing, the one ending in -ost_reg2.xml. The name lands in
' TextBox3. Enter in TextBox2 goes through the same handler.
Imports System.Xml

Public Class Form5
    ''' <summary>
    ''' TextBox3 is cleared on every key press, so a stale name does not remain while the user
    ''' edits. KeyCode is compared with the string "13", which VB converts to the numeric value of
    ''' Keys.Enter. Failures are shown in a message box, including a file that has no rst:Products
    ''' element.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown

        Try
            TextBox3.Text = ""
            If TextBox1.Text <> "" Then

                If e.KeyCode = "13" Then

                    Dim AlcoCode As String = Get_AlcoCodeFromAkciz(TextBox1.Text)

                    TextBox2.Text = AlcoCode
                    If FileIO.FileSystem.FileExists("db\" & RSA & "-ost.xml") = True Then
                        TextBox3.Text = SearchFromAlcocode(AlcoCode)
                    End If

                    ' A search with no match returns Nothing, and VB string equality treats that
                    ' as equal to "", so the second file is then tried.
                    If TextBox3.Text = "" Then
                    If FileIO.FileSystem.FileExists("db\" & RSA & "-ost_reg2.xml") = True Then
                        TextBox3.Text = SearchFromAlcocode2(AlcoCode)
                    End If
                    End If
                End If
            Else
                ' When TextBox1 is empty, the search runs on any key, not only Enter. It uses
                ' TextBox2 as it is before the key just pressed takes effect.
                If FileIO.FileSystem.FileExists("db\" & RSA & "-ost.xml") = True Then
                    TextBox3.Text = SearchFromAlcocode(TextBox2.Text)
                End If
                If TextBox3.Text = "" Then
                If FileIO.FileSystem.FileExists("db\" & RSA & "-ost_reg2.xml") = True Then
                    TextBox3.Text = SearchFromAlcocode2(TextBox2.Text)
                    End If
                End If


            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the first rst:Products element. Each child there is a position whose rst:Product child
    ''' holds the pref: fields. Names are compared with their prefixes, so a file that uses other
    ''' prefixes matches nothing. FullName and AlcocodeV carry over between positions. Returns
    ''' Nothing when no code matches.
    ''' </summary>
    Public Function SearchFromAlcocode(ByVal ac As String) As String
        Dim doc = New XmlDocument()
        Dim FullName As String = ""
        Dim AlcocodeV As String = ""
        doc.Load("db\" & RSA & "-ost.xml")
        Dim informClB As XmlNode = doc.GetElementsByTagName("rst:Products").Item(0)
        For i = 0 To informClB.ChildNodes.Count - 1

            Dim subElements As XmlNodeList = informClB.ChildNodes.Item(i).ChildNodes

            For Each subElm As XmlNode In subElements
                Dim qty As String = ""


                If subElm.Name = "rst:Quantity" Then
                    qty = subElm.InnerText
                End If


                If subElm.Name = "rst:Product" Then
                    For Each elmw As XmlElement In subElm

                        If elmw.Name = "pref:FullName" Then FullName = elmw.InnerText
                        If elmw.Name = "pref:AlcCode" Then AlcocodeV = elmw.InnerText
                        If elmw.Name = "pref:Capacity" Then Dim Capacity As String = elmw.InnerText
                        If elmw.Name = "pref:AlcVolume" Then Dim AlcVolume As String = elmw.InnerText
                        If elmw.Name = "pref:ProductVCode" Then Dim ProductVCode As String = elmw.InnerText
                        If elmw.Name = "pref:UnitType" Then Dim UnitType As String = elmw.InnerText

                        ' The match is checked after every child element, so pref:FullName must
                        ' come before pref:AlcCode inside rst:Product, or another product's name
                        ' comes back. An empty code matches nothing.
                        If ac <> "" AndAlso AlcocodeV = ac Then
                            SearchFromAlcocode = FullName
                            Exit Function
                        End If
                    Next

                End If
            Next
        Next

    End Function
    ''' <summary>
    ''' Does the same scan as SearchFromAlcocode, but over the -ost_reg2.xml file. It has the same
    ''' dependence on pref:FullName coming before pref:AlcCode.
    ''' </summary>
    Public Function SearchFromAlcocode2(ByVal ac As String) As String
        Dim doc = New XmlDocument()
        Dim FullName As String = ""
        Dim AlcocodeV As String = ""
        doc.Load("db\" & RSA & "-ost_reg2.xml")
        Dim informClB As XmlNode = doc.GetElementsByTagName("rst:Products").Item(0)
        For i = 0 To informClB.ChildNodes.Count - 1

            Dim subElements As XmlNodeList = informClB.ChildNodes.Item(i).ChildNodes

            For Each subElm As XmlNode In subElements
                Dim qty As String = ""


                If subElm.Name = "rst:Quantity" Then
                    qty = subElm.InnerText
                End If


                If subElm.Name = "rst:Product" Then
                    For Each elmw As XmlElement In subElm

                        If elmw.Name = "pref:FullName" Then FullName = elmw.InnerText
                        If elmw.Name = "pref:AlcCode" Then AlcocodeV = elmw.InnerText
                        If elmw.Name = "pref:Capacity" Then Dim Capacity As String = elmw.InnerText
                        If elmw.Name = "pref:AlcVolume" Then Dim AlcVolume As String = elmw.InnerText
                        If elmw.Name = "pref:ProductVCode" Then Dim ProductVCode As String = elmw.InnerText
                        If elmw.Name = "pref:UnitType" Then Dim UnitType As String = elmw.InnerText

                        If ac <> "" AndAlso AlcocodeV = ac Then
                            SearchFromAlcocode2 = FullName
                            Exit Function
                        End If
                    Next

                End If
            Next
        Next

    End Function

    Private Sub Form5_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Brings frmMenu back into view when this form closes.
        frmMenu.Show()
    End Sub

    ''' <summary>
    ''' If TextBox1 still holds text, the handler it calls derives the code again from TextBox1 and
    ''' overwrites what was typed here. That handler shows its own errors, so this catch logs only
    ''' failures outside it.
    ''' </summary>
    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        Try

            If TextBox2.Text <> "" Then
                If e.KeyCode = "13" Then
                    TextBox1_KeyDown(Me, e)
                End If
            End If

        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub Form5_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Sets the window height each time the form loads.
        Me.Height = 230
    End Sub
End Class
