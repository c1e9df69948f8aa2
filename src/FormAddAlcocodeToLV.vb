' Looks up alcohol product codes typed by the user in a locally stored stock reply XML and appends
' one row per code to the list view LV on Form3_2. Button1_Click takes either the single-line text
' or, when CheckBox1 is ticked, each non-empty line of the multiline box, and passes each code to
' FillLVFromAlcocode. That method reloads and rescans the whole file for every code, so a batch of
' N codes parses the file N times. A code that matches no product gets a placeholder row and a
' Form3_2.FillAp call on an archived query file named after the code.
Imports <xmlns:pref="http://fsrar.ru/WEGAIS/ProductRef">
Imports <xmlns:rst="http://fsrar.ru/WEGAIS/ReplyAP_v3">
Imports <xmlns:oref="http://fsrar.ru/WEGAIS/ClientRef_v2">
Imports <xmlns:tt="http://fsrar.ru/WEGAIS/TransferToShop_v3">

Public Class FormAddAlcocodeToLV
    Dim EmptyRow As Boolean
    ''' <summary>
    ''' Counts the split pieces handled during the current multi-line click. It is reset at the
    ''' start of each click and used as the write index back into the split array.
    ''' </summary>
    Dim AlcoCodeAddCount As Integer = 0
    ''' <summary>
    ''' Both branches end by closing the form, so each opening of the form adds one batch of rows to
    ''' LV.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        'был установлен галок или нет
        If CheckBox1.Checked = False Then
            ' In single-line mode the text is passed as typed, with no trimming and no empty
            ' check, unlike the multi-line path.
            FillLVFromAlcocode(TextBox1.Text)
        Else
            AlcoCodeAddCount = 0
            'делаем извлечение алкокодов тут, по одному алкокоду на строку
            Dim AlcoCodeAddArray() = TextBox1.Text.Split(vbLf)
            For Each AlcoCodeAddArrayElements In AlcoCodeAddArray
                ' Split on LF, so CRLF and LF line ends both separate the codes; a piece ended by
                ' CRLF still ends with a CR. These Replace calls strip it.
                AlcoCodeAddArrayElements = AlcoCodeAddArrayElements.Replace(vbLf, "")
                AlcoCodeAddArrayElements = AlcoCodeAddArrayElements.Replace(vbCr, "")
                AlcoCodeAddArrayElements = AlcoCodeAddArrayElements.Replace(vbCrLf, "")
                ' Each piece is written back cleaned at its own index. The counter advances once
                ' per piece, so it never passes the end of the array.
                AlcoCodeAddArray(AlcoCodeAddCount) = AlcoCodeAddArrayElements
                AlcoCodeAddCount = AlcoCodeAddCount + 1
                ' Blank lines, including the one left after a trailing line break, produce no
                ' lookup and no row.
                If AlcoCodeAddArrayElements <> "" Then
                    FillLVFromAlcocode(AlcoCodeAddArrayElements)
                End If
            Next
        End If
        Close()
    End Sub
    ''' <summary>
    ''' Setting Checked to False here raises CheckedChanged only when the box was ticked. That
    ''' handler then shrinks the form back to the single-line layout.
    ''' </summary>
    Private Sub FormAddAlcocodeToLV_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextBox1.Text = ""
        CheckBox1.Checked = False
    End Sub
    ''' <summary>
    ''' Switches between a 445-high multiline layout with a vertical scrollbar and a 145-high
    ''' single-line layout. The form width of 401 and the text box width of 225 stay the same in
    ''' both.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            TextBox1.Multiline = True
            Me.Size = New Size(401, 445)
            TextBox1.ScrollBars = ScrollBars.Vertical
            TextBox1.Size = New Size(225, 320)
        End If
        If CheckBox1.Checked = False Then
            TextBox1.Multiline = False
            Me.Size = New Size(401, 145)
            TextBox1.ScrollBars = ScrollBars.None
            TextBox1.Size = New Size(225, 20)
        End If
    End Sub
    ''' <summary>
    ''' Stops at the first product whose pref:AlcCode equals AlcoCode under the = string comparison.
    ''' Otherwise it adds a not-found row once the last product has been checked.
    ''' </summary>
    Private Sub FillLVFromAlcocode(AlcoCode As String)
        Dim FileName = "db\" & RSA & "-ost_reg2.xml"

        Dim XMLD As New Xml.XmlDocument
        Dim CountPosition As Integer = 0
        ' If the reply file for RSA is absent, the method returns without adding any row, found or
        ' not-found.
        If FileIO.FileSystem.FileExists(FileName) = True Then
            XMLD.Load(FileName)
            ' GetElementsByTagName matches the prefixed name as written, so the file must use the
            ' rst prefix on Products. Only the first such element is read.
            Dim XMLProducts = XMLD.GetElementsByTagName("rst:Products").Item(0)

            'элементы LV заполняются данными из файла
            Dim XmlProductsCount As Integer = XMLProducts.ChildNodes.Count
            ' When Products has no children this loop never runs, and no row of either kind is
            ' added for the code.
            For F = 0 To XmlProductsCount - 1
                'собираем все значения по алкокоду
                Dim XMLProductsChild = XMLProducts.ChildNodes.Item(F).ChildNodes
                ' These locals are declared inside the loop, so each product starts from empty
                ' strings. A field missing from one product therefore never carries over a value
                ' from the previous product.
                Dim UnitType As String = ""
                Dim OrganizationCode As String = ""
                Dim AlcCode As String = ""
                Dim VolumeCode As String = ""
                Dim AlcVolume As String = ""
                Dim ProductVCode As String = ""
                Dim ClientRegId As String = ""
                Dim INN As String = ""
                Dim KPP As String = ""
                Dim FullName As String = ""
                Dim ShortName As String = ""
                Dim Country As String = ""
                Dim RegionCode As String = ""
                Dim description As String = ""
                Dim IMPORTERClientRegId As String = ""
                Dim IMPORTERINN As String = ""
                Dim IMPORTERShortName As String = ""
                Dim IMPORTERdescription As String = ""
                For Each ChildNode As Xml.XmlNode In XMLProductsChild
                    If ChildNode.Name = "rst:Quantity" Then
                        Dim RequestQuantity As String = ChildNode.InnerText
                    End If
                    If ChildNode.Name = "rst:Product" Then
                        For Each ChildNodeProduct As Xml.XmlNode In ChildNode
                            If ChildNodeProduct.Name = "pref:AlcCode" Then
                                AlcCode = ChildNodeProduct.InnerText
                            End If
                            If ChildNodeProduct.Name = "pref:FullName" Then
                                ' The product's full name is kept in OrganizationCode and becomes
                                ' the first sub-item of the row.
                                OrganizationCode = ChildNodeProduct.InnerText
                            End If
                            If ChildNodeProduct.Name = "pref:Capacity" Then
                                VolumeCode = ChildNodeProduct.InnerText
                            End If
                            If ChildNodeProduct.Name = "pref:AlcVolume" Then
                                AlcVolume = ChildNodeProduct.InnerText
                            End If

                            If ChildNodeProduct.Name = "pref:ProductVCode" Then
                                ProductVCode = ChildNodeProduct.InnerText
                            End If
                            If ChildNodeProduct.Name = "pref:UnitType" Then
                                UnitType = ChildNodeProduct.InnerText
                            End If
                            If ChildNodeProduct.Name = "pref:Producer" Then
                                ' The Producer's own child elements are walked one level deeper,
                                ' so its fields are read from the grandchildren of Producer.
                                ' Importer fields, by contrast, are read from its direct children.
                                For Each WantedNode As Xml.XmlElement In ChildNodeProduct
                                    For Each ChildNodeClient In WantedNode
                                        If ChildNodeClient.Name = "oref:ClientRegId" Then
                                            ClientRegId = ChildNodeClient.InnerText
                                        End If
                                        If ChildNodeClient.Name = "oref:INN" Then
                                            INN = ChildNodeClient.InnerText
                                        End If
                                        If ChildNodeClient.Name = "oref:KPP" Then
                                            KPP = ChildNodeClient.InnerText
                                        End If
                                        If ChildNodeClient.Name = "oref:FullName" Then
                                            FullName = ChildNodeClient.InnerText
                                        End If
                                        If ChildNodeClient.Name = "oref:ShortName" Then
                                            ShortName = ChildNodeClient.InnerText
                                        End If
                                        If ChildNodeClient.Name = "oref:address" Then
                                            For Each InnerChildNodeClient In ChildNodeClient
                                                If InnerChildNodeClient.Name = "oref:Country" Then
                                                    Country = InnerChildNodeClient.InnerText
                                                End If
                                                If InnerChildNodeClient.Name = "oref:RegionCode" Then
                                                    RegionCode = InnerChildNodeClient.InnerText
                                                End If
                                                If InnerChildNodeClient.Name = "oref:description" Then
                                                    description = InnerChildNodeClient.InnerText
                                                End If
                                            Next
                                        End If
                                    Next
                                Next

                            End If
                            If ChildNodeProduct.Name = "pref:Importer" Then
                                For Each WantedNode In ChildNodeProduct
                                    If WantedNode.Name = "oref:ClientRegId" Then
                                        IMPORTERClientRegId = WantedNode.InnerText
                                    End If
                                    If WantedNode.Name = "oref:INN" Then
                                        IMPORTERINN = WantedNode.InnerText
                                    End If
                                    If WantedNode.Name = "oref:ShortName" Then
                                        IMPORTERShortName = WantedNode.InnerText
                                    End If
                                    If WantedNode.Name = "oref:address" Then
                                        For Each InnerWantedNode In WantedNode
                                            If InnerWantedNode.Name = "oref:description" Then
                                                IMPORTERdescription = InnerWantedNode.InnerText
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                ' A matching product fills all 19 sub-items. The match is made only after the
                ' whole product node has been walked.
                If AlcoCode = AlcCode Then
                    ' Numbering is 1-based and follows the current row count. For example, with 4
                    ' rows already in LV, the new row's text is 5.
                    CountPosition = Form3_2.LV.Items.Count + 1
                    With Form3_2.LV.Items.Add(CountPosition)
                        .SubItems.Add(OrganizationCode)
                        .SubItems.Add(VolumeCode)
                        .SubItems.Add(AlcVolume)
                        ' This blank column keeps the alcohol code at sub-item index 5, the same
                        ' slot the not-found row uses for the searched code.
                        .SubItems.Add("")
                        .SubItems.Add(AlcCode)
                        .SubItems.Add(UnitType)
                        .SubItems.Add(ProductVCode)
                        .SubItems.Add(ShortName)
                        .SubItems.Add(FullName)
                        .SubItems.Add(INN)
                        .SubItems.Add(KPP)
                        .SubItems.Add(ClientRegId)
                        .SubItems.Add(Country)
                        .SubItems.Add(RegionCode)
                        .SubItems.Add(description)
                        .SubItems.Add(IMPORTERClientRegId)
                        .SubItems.Add(IMPORTERINN)
                        .SubItems.Add(IMPORTERShortName)
                        .SubItems.Add(IMPORTERdescription)
                    End With
                    ' Leaving at the first match means any later products with the same code are
                    ' ignored.
                    Exit Sub
                ElseIf F = XmlProductsCount - 1 Then
                    CountPosition = Form3_2.LV.Items.Count + 1
                    With Form3_2.LV.Items.Add(CountPosition)
                        ' The placeholder has the same 19 sub-items as a found row, so the columns
                        ' in LV stay aligned.
                        .SubItems.Add("<не найдено>")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add(AlcoCode)
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                        .SubItems.Add("")
                    End With
                    ' The path of the archived query file is built from the searched code and
                    ' passed to Form3_2.FillAp, which is called only for codes that were not
                    ' found.
                    Dim FileName1 = PathCon("db\Archived QueryAP\" & AlcoCode & "-QueryAPCode.xml")
                    Form3_2.FillAp(FileName1)
                End If
            Next

        End If
    End Sub
End Class
