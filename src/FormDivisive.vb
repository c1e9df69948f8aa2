' Shows the positions of the waybill file named by LoadedTTNForAdvancedView, lets the user edit
' the real received quantity of each row, and sends a discrepancy act built from an XML template
' to an endpoint under LocalHost. Load builds the title and the wait-file paths, then LoadWayBill
' fills LV and reCheckSumm computes the row sums and the total. Button1 picks the v2, v3 or v4
' builder from the waybill version. The builder writes the request file, posts it with RequestUTM
' and returns the reply's url text or an "error: " string. A successful GUID is kept in
' WaitAnswer_GUID and in a wait file, which TmrAnswer_Tick compares against replyId attributes in
' the /opt/out listing until NoWaitAnswer clears the wait. The module-level values
' LoadedTTNForAdvancedView, RSA, LocalHost and GlobalRSAFolder are read throughout and must be set
' before the form loads.
Imports System.IO
Imports System.Globalization
Imports System.Xml
Imports System.Text

''' <summary>
''' Окно расхождений по накладной
''' </summary>
''' <remarks></remarks>
Public Class FormDivisive
	''' <summary>
	''' фраза ожидания накладной по-умолчанию, чтобы восстановить прозрачность текста заголовка
	''' </summary>
	''' <remarks></remarks>
	Public DefStatus As String = ""

	''' <summary>
	''' Если пустой, то значит нет ожидаемоего ответа, в других случаях сюда пишется GUID
	''' </summary>
	''' <remarks></remarks>
	Public WaitAnswer_GUID As String = ""

	''' <summary>
	''' Путь к ожидаемому GUID 
	''' </summary>
	''' <remarks></remarks>
	Public WaitAnswerWayBillAct_GUID_txt = ""

	''' <summary>
	''' Путь к Операции GUID 
	''' </summary>
	''' <remarks></remarks>
	Public WaitAnswer_Operation_file As String = ""

	''' <summary>
	''' Set on Load to the relative folder "db\Archived TTN\&lt;RSA&gt;\", resolved against the
	''' current directory. Both wait files live here, and Button1 creates the folder before writing
	''' them.
	''' </summary>
	Private TTN_FolderRSA As String = ""

	Private Sub FormDivisive_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
		Try
			' DateTime.Parse uses the current culture. If the waybill date does not parse, the
			' exception skips the rest of Load, so the wait paths stay empty and LV is never
			' filled.
			DefStatus = "АКТ РАСХОЖДЕНИЙ по накладной " & GetWayBill_Name(LoadedTTNForAdvancedView) & " от " & GetWayBill_Provider(LoadedTTNForAdvancedView) & " (" & DateTime.Parse(GetWayBill_Date(LoadedTTNForAdvancedView)).ToLongDateString & ")"

			Me.Text = DefStatus

			' RSA is the same value the builders write into ns:FSRAR_ID, so each RSA keeps its own
			' archive folder and wait files.
			TTN_FolderRSA = "db\Archived TTN\" & RSA & "\"
			' Microsoft.VisualBasic.Left(..., Length - 4) drops a four-character extension and GetName keeps only the
			' file name. For "...\TTN_15.xml" the wait file is TTN_FolderRSA &
			' "WaitAnswer_TTN_15.txt".
			WaitAnswerWayBillAct_GUID_txt = TTN_FolderRSA & "WaitAnswer_" & FileIO.FileSystem.GetName(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4)) & ".txt"
			' Button1 writes the operation name "Расхождения" into this file next to the GUID
			' file. Nothing in this form reads it back.
			WaitAnswer_Operation_file = TTN_FolderRSA & "WaitAnswer_" & FileIO.FileSystem.GetName(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4)) & "_Operation.txt"

			' LoadWayBill clears LV before it builds it, so each call rebuilds the columns and
			' rows from the file. Edits made before a call are dropped.
			LoadWayBill()

			' The wait file exists only between a successful send and NoWaitAnswer, which deletes
			' it. Reading it back restores the GUID that TmrAnswer_Tick matches against replyId
			' after the form is reopened.
			If FileIO.FileSystem.FileExists(WaitAnswerWayBillAct_GUID_txt) Then
				WaitAnswer_GUID = FileIO.FileSystem.ReadAllText(WaitAnswerWayBillAct_GUID_txt)
				' Блокируем кнопки действий
				SetStateOperationsButtons(False)

				' While waiting, ButtonNoWait is the only way on this form to abandon the wait and
				' enable Button1 and Button2 again.
				ButtonNoWait.Enabled = True
			End If

			' reCheckSumm then writes column 5 of each row and the total label from columns 3 and
			' 4.
			LoadWayBill()
			reCheckSumm()
		Catch ex As Exception
			' Failures are only logged, and the form stays open in whatever state it had reached.
			ErrorLogWrite(ex)
		End Try
	End Sub

	Private Sub FormDivisive_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
		' Button1 tells the user to close this window to wait for the answer, and closing brings
		' Form9 back.
		Form9.Show()
	End Sub

	''' <summary>
	''' Builds 28 columns and one row per child of the first Content element. If the file is
	''' missing, only the headers remain. Later code depends on these column indexes: 1 name, 3 real
	''' quantity, 4 price with currency suffix, 5 sum, 6 volume.
	''' </summary>
	Private Sub LoadWayBill()
		Try
			' Clear removes the columns as well as the items, which is why every call adds all
			' columns again.
			LV.Clear()

			With LV
				.View = View.Details
				.CheckBoxes = False
				.GridLines = True
				.Columns.Add("№", 30)
				.Columns.Add("Наименование", 400)
				.Columns.Add("Количество", 75)
				.Columns.Add("Реальное количество", 125)
				.Columns.Add("Цена", 75)
				.Columns.Add("Сумма", 75)
				.Columns.Add("Объём", 70)
				.Columns.Add("Крепость", 70)
				.Columns.Add("Алкокод", 150)
				.Columns.Add("Справка А", 150)
				.Columns.Add("Справка Б", 150)
				' Columns added without a width get the control's default width.
				.Columns.Add("Код продукта")
				.Columns.Add("Производитель", 120)
				.Columns.Add("Производитель (полностью)", 200)
				.Columns.Add("ИНН", 80)
				.Columns.Add("КПП", 80)
				.Columns.Add("FSRAR_ID", 100)
				.Columns.Add("Код страны")
				.Columns.Add("Код региона")
				.Columns.Add("Адрес")
				.Columns.Add("Импортёр", 120)
				.Columns.Add("Импортёр (полностью)", 200)
				.Columns.Add("ИНН импортёра", 80)
				.Columns.Add("КПП импортёра", 80)
				.Columns.Add("FSRAR_ID импортёра", 100)
				.Columns.Add("Код страны импортёра")
				.Columns.Add("Код региона импортёра")
				.Columns.Add("Адрес импортёра")
				.FullRowSelect = True
			End With

			Dim WayBillToShow As String = LoadedTTNForAdvancedView

			If FileIO.FileSystem.FileExists(WayBillToShow) Then

				Dim xml As New XmlDocument
				' With no resolver, loading does not fetch external DTDs or entities that the
				' waybill might reference.
				xml.XmlResolver = Nothing
				xml.Load(WayBillToShow)

				' The namespaces are tried in the order v2, v3, v4, and the first that yields any
				' Content wins. If none match, Item(0) returns Nothing and the loop below throws.
				' The catch then leaves LV with headers only.
				Dim ns_WayBill_v2_List As XmlNodeList = xml.GetElementsByTagName("Content", "http://fsrar.ru/WEGAIS/TTNSingle_v2")
				If ns_WayBill_v2_List.Count = 0 Then
					ns_WayBill_v2_List = xml.GetElementsByTagName("Content", "http://fsrar.ru/WEGAIS/TTNSingle_v3")
					If ns_WayBill_v2_List.Count = 0 Then
						ns_WayBill_v2_List = xml.GetElementsByTagName("Content", "http://fsrar.ru/WEGAIS/TTNSingle_v4")
					End If
				End If

				Dim ns_Header As XmlNode = ns_WayBill_v2_List.Item(0)
				' Each child of Content is one position. Its index plus one becomes the "№" text
				' that the act builders later use as Identity and as the FormBRegInfo index.
				For i As Integer = 0 To ns_Header.ChildNodes.Count - 1
					Dim position As XmlNodeList = ns_Header.ChildNodes.Item(i).ChildNodes
					' All fields start empty for each position, so a missing element shows an
					' empty cell instead of the previous row's value.
					Dim Quantity As String = "" ' количество
					Dim FormA_RegID As String = "" 'справка А
					Dim FormB_RegID As String = "" 'справка Б
					Dim ProductName As String = "" 'имя продукта
					Dim AlcCode As String = "" 'алкокод
					Dim Price As String = "" 'цена
					Dim Capacity As String = "" 'объём продукта
					Dim AlcVolume As String = "" 'крепость продукта
					Dim ProductVocCode As String = "" 'код продукта
					Dim ClientRegID As String = "" ' ФСРАР производителя
					Dim INN As String = "" 'ИНН производителя
					Dim KPP As String = "" 'КПП производителя
					Dim Country As String = "" 'код страны производителя
					Dim Region As String = "" 'код региона производителя
					Dim ShortName As String = "" 'Краткое имя производителя
					Dim FullName As String = "" 'Полное имя производителя
					Dim addressDescription As String = "" 'Адрес описание
					Dim INNimporter As String = "" 'ИНН импортёра
					Dim KPPimporter As String = "" 'КПП импортёра
					Dim ClientRegIDimporter As String = "" ' FSR ID импортёра
					Dim Countryimporter As String = "" 'код страны импортёра
					Dim Regionimporter As String = "" 'код региона импортёра
					Dim ShortNameimporter As String = "" 'короткое имя импортёра
					Dim FullNameimporter As String = "" 'полное имя импортёра
					Dim addressDescriptionimporter As String = "" 'адрес описание импортёра

					' Matching uses LocalName, so namespace prefixes do not matter. If an element
					' occurs twice, the last occurrence wins.
					For Each xe As XmlNode In position
						If xe.LocalName = "Quantity" Then
							Quantity = xe.InnerText
						End If
						If xe.LocalName = "Price" Then
							Price = xe.InnerText
						End If
						' The A-certificate id can come from a RegId or InformF1 child of InformA,
						' InformF1 or FARegId. Later matches overwrite earlier ones.
						If xe.LocalName = "InformA" Or xe.LocalName = "InformF1" Or xe.LocalName = "FARegId" Then
							For Each xee As XmlNode In xe
								If xee.LocalName = "RegId" Or xee.LocalName = "InformF1" Then
									FormA_RegID = xee.InnerText
								End If

								Try
									' For element children Value is Nothing, which VB compares
									' equal to "". Only a text node directly inside InformA,
									' InformF1 or FARegId sets FormA_RegID here.
									If xee.Value <> "" Then
										FormA_RegID = xee.InnerText
									End If
								Catch ex As Exception
									ErrorLogWrite(ex)
								End Try


							Next
						End If
						' Same rule for the B-certificate: BRegId or F2RegId grandchildren, or
						' bare text, give FormB_RegID, and the last match wins.
						If xe.LocalName = "InformB" Or xe.LocalName = "InformF2" Then
							For Each xee As XmlNode In xe
								If xee.LocalName = "InformBItem" Or xee.LocalName = "InformF2Item" Or xee.LocalName = "F2RegId" Then
									For Each xeee As XmlNode In xee
										If xeee.LocalName = "BRegId" Or xeee.LocalName = "F2RegId" Then
											FormB_RegID = xeee.InnerText
										End If

										Try
											If xeee.Value <> "" Then
												FormB_RegID = xeee.InnerText
											End If
										Catch ex As Exception
											ErrorLogWrite(ex)
										End Try
									Next
								End If
							Next
						End If

						' Product holds the product data, with the producer and importer nested
						' one level deeper.
						If xe.LocalName = "Product" Then
							For Each fcb As XmlNode In xe
								If fcb.LocalName = "AlcCode" Then
									AlcCode = fcb.InnerText
								End If

								If fcb.LocalName = "FullName" Then
									ProductName = fcb.InnerText
								End If

								If fcb.LocalName = "Capacity" Then
									Capacity = fcb.InnerText
								End If

								If fcb.LocalName = "AlcVolume" Then
									AlcVolume = fcb.InnerText
								End If

								If fcb.LocalName = "ProductVCode" Then
									ProductVocCode = fcb.InnerText
								End If

								' Производитель
								If fcb.LocalName = "Producer" Then
									' The first pass reads producer fields inside a UL or FO
									' wrapper. The second pass below reads the same fields placed
									' directly under Producer. Both write the same variables, so
									' direct children are read last and win.
									For Each fcb1 As XmlElement In fcb
										If fcb1.LocalName = "UL" Or fcb1.LocalName = "UL" Or fcb1.LocalName = "FO" Then
											For Each fcb2 As XmlElement In fcb1
												If fcb2.LocalName = "ClientRegId" Then
													ClientRegID = fcb2.InnerText
												End If

												If fcb2.LocalName = "INN" Then
													INN = fcb2.InnerText
												End If

												If fcb2.LocalName = "KPP" Then
													KPP = fcb2.InnerText
												End If

												If fcb2.LocalName = "FullName" Then
													FullName = fcb2.InnerText
												End If

												If fcb2.LocalName = "ShortName" Then
													ShortName = fcb2.InnerText
												End If

												If fcb2.LocalName = "address" Then
													For Each fcb3 As XmlElement In fcb2
														If fcb3.LocalName = "Country" Then
															Country = fcb3.InnerText
														End If

														If fcb3.LocalName = "RegionCode" Then
															Region = fcb3.InnerText
														End If

														If fcb3.LocalName = "description" Then
															addressDescription = fcb3.InnerText
														End If
													Next
												End If
											Next
										End If
									Next

									' This covers producer layouts with no UL or FO wrapper level.
									For Each fcb2 As XmlElement In fcb
										If fcb2.LocalName = "ClientRegId" Then
											ClientRegID = fcb2.InnerText
										End If

										If fcb2.LocalName = "INN" Then
											INN = fcb2.InnerText
										End If

										If fcb2.LocalName = "KPP" Then
											KPP = fcb2.InnerText
										End If

										If fcb2.LocalName = "FullName" Then
											FullName = fcb2.InnerText
										End If

										If fcb2.LocalName = "ShortName" Then
											ShortName = fcb2.InnerText
										End If

										If fcb2.LocalName = "address" Then
											For Each fcb3 As XmlElement In fcb2
												If fcb3.LocalName = "Country" Then
													Country = fcb3.InnerText
												End If

												If fcb3.LocalName = "RegionCode" Then
													Region = fcb3.InnerText
												End If

												If fcb3.LocalName = "description" Then
													addressDescription = fcb3.InnerText
												End If
											Next
										End If
									Next
								End If

								' Импортёр
								If fcb.LocalName = "Importer" Then
									' Importer fields are read directly under Importer, with no
									' wrapper level.
									For Each fcb1 As XmlElement In fcb
										If fcb1.LocalName = "ClientRegId" Then
											ClientRegIDimporter = fcb1.InnerText
										End If

										If fcb1.LocalName = "INN" Then
											INNimporter = fcb1.InnerText
										End If

										If fcb1.LocalName = "KPP" Then
											KPPimporter = fcb1.InnerText
										End If

										If fcb1.LocalName = "ShortName" Then
											ShortNameimporter = fcb1.InnerText
										End If

										If fcb1.LocalName = "FullName" Then
											FullNameimporter = fcb1.InnerText
										End If

										If fcb1.LocalName = "address" Then
											For Each fcb2 As XmlElement In fcb1
												If fcb2.LocalName = "Country" Then
													Countryimporter = fcb2.InnerText
												End If

												If fcb2.LocalName = "RegionCode" Then
													Regionimporter = fcb2.InnerText
												End If

												If fcb2.LocalName = "description" Then
													addressDescriptionimporter = fcb2.InnerText
												End If
											Next
										End If
									Next
								End If

							Next
						End If
					Next

					' The row text is the 1-based position number. Quantity goes into both column
					' 2 (shipped) and column 3 (real), so the real quantity starts equal to the
					' shipped one.
					With LV.Items.Add(i + 1)
						.SubItems.Add(ProductName)
						' Dots become commas so CDbl can parse under a culture with a comma
						' decimal separator. For example, Quantity "10.000" and Price "250.50"
						' give 10 × 250.5 = 2505 in column 5. If either value is empty, CDbl
						' throws after the row was added, and later positions are not loaded.
						.SubItems.Add(Replace(Quantity, ".", ","))
						.SubItems.Add(Replace(Quantity, ".", ","))
						' reCheckSumm strips exactly this " " plus currency-symbol suffix before
						' parsing the price, so the format must stay the same in both places.
						.SubItems.Add(Price & " " & CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol)
						.SubItems.Add(CDbl(Replace(Quantity, ".", ",")) * CDbl(Replace(Price, ".", ",")) & " " & CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol)
						.SubItems.Add(Capacity)
						.SubItems.Add(AlcVolume)
						.SubItems.Add(AlcCode)
						.SubItems.Add(FormA_RegID)
						.SubItems.Add(FormB_RegID)
						.SubItems.Add(ProductVocCode)
						.SubItems.Add(ShortName)
						.SubItems.Add(FullName)
						.SubItems.Add(INN)
						.SubItems.Add(KPP)
						.SubItems.Add(ClientRegID)
						.SubItems.Add(Country)
						.SubItems.Add(Region)
						.SubItems.Add(addressDescription)
						' Импортёр
						.SubItems.Add(ShortNameimporter)
						.SubItems.Add(FullNameimporter)
						.SubItems.Add(INNimporter)
						.SubItems.Add(KPPimporter)
						.SubItems.Add(ClientRegIDimporter)
						.SubItems.Add(Countryimporter)
						.SubItems.Add(Regionimporter)
						.SubItems.Add(addressDescriptionimporter)
					End With
				Next

			End If

		Catch ex As Exception
			ErrorLogWrite(ex)
		End Try
	End Sub

	Private Sub LV_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles LV.KeyDown
		Try
			If e.KeyCode = Keys.Enter Then
				Dim k As Integer = 0
				' The last selected index is the row that is edited. With no selection, the index
				' is -1, the lookup throws, and the exception is logged.
				k = LV.SelectedIndices(LV.SelectedIndices.Count - 1)

				' Form1 is shown modally with the product name as its title and the current real
				' quantity preset in its text box.
				Form1.Text = LV.Items.Item(k).SubItems(1).Text

				Form1.TextBox1.Text = LV.Items.Item(k).SubItems(3).Text
				' Column 6 is the volume. A row without volume is edited in "декалитры" with
				' ComboBox1 shown; a row with volume is edited in "шт".
				If LV.Items.Item(k).SubItems(6).Text = "" Then
					Form1.ComboBox1.Visible = True
					Form1.Measure = "декалитры"
				Else
					Form1.ComboBox1.Visible = False
					Form1.Measure = "шт"
				End If

				Form1.ShowDialog()
				' The body runs once per character, writing the same text each time. With an empty
				' TextBox1 it never runs, and column 3 keeps its old value.
				For i As Integer = 1 To Form1.TextBox1.Text.Length
					LV.Items.Item(k).SubItems(3).Text = Form1.TextBox1.Text
				Next
				' Sums are recomputed after every edit so column 5 and Label1 follow column 3.
				reCheckSumm()
			End If

		Catch ex As Exception
			ErrorLogWrite(ex)
		End Try
	End Sub

	''' <summary>
	''' This does the same as Enter in LV_KeyDown, except that the text is written back even when
	''' empty. An empty column 3 then makes reCheckSumm show "Ошибка расчета".
	''' </summary>
	Private Sub LV_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LV.MouseDoubleClick
		Try
			Dim k As Integer = 0
			k = LV.SelectedIndices(LV.SelectedIndices.Count - 1)
			Form1.Text = LV.Items.Item(k).SubItems(1).Text

			Form1.TextBox1.Text = LV.Items.Item(k).SubItems(3).Text
			If LV.Items.Item(k).SubItems(6).Text = "" Then
				Form1.ComboBox1.Visible = True
				Form1.Measure = "декалитры"
			Else
				Form1.ComboBox1.Visible = False
				Form1.Measure = "шт"
			End If

			Form1.ShowDialog()
			LV.Items.Item(k).SubItems(3).Text = Form1.TextBox1.Text
			reCheckSumm()
		Catch ex As Exception
			ErrorLogWrite(ex)
		End Try
	End Sub

	Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
		Try
			' Every real quantity becomes "0", so a following act reports nothing received for any
			' position, and the total becomes 0.
			For i As Integer = 0 To LV.Items.Count - 1
				LV.Items.Item(i).SubItems(3).Text = "0"
			Next
			reCheckSumm()
		Catch ex As Exception
			ErrorLogWrite(ex)
		End Try
	End Sub

	''' <summary>
	''' Each row's sum is column 3 times column 4 with the currency suffix removed, and the total
	''' goes to Label1. Rows "8" × "250.50 ₽" and "2" × "100 ₽" give 2004 and 200, so the total is
	''' 2204 (under a comma-decimal culture).
	''' </summary>
	Private Sub reCheckSumm()
		Try
			Dim totalsumm As Double = 0
			Dim summant As Double = 0
			For i As Integer = 0 To LV.Items.Count - 1
				' Dots are turned into commas so that both hand-typed values and loaded values
				' parse the same way under a comma-decimal culture.
				summant = CDbl(Replace(LV.Items.Item(i).SubItems(3).Text, ".", ",")) * CDbl(Replace(Replace(LV.Items.Item(i).SubItems(4).Text, " " & CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol, ""), ".", ","))
				totalsumm += summant
				LV.Items.Item(i).SubItems(5).Text = summant & " " & CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol
			Next
			Label1.Text = "Сумма накладной: " & totalsumm & " " & CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol
		Catch ex As Exception
			' If any cell does not parse, the loop stops. Rows after that cell keep their old
			' sums, and Label1 shows the error text instead of a partial total.
			Label1.Text = "Ошибка расчета"
			ErrorLogWrite(ex)
		End Try
	End Sub
	Private Sub LV_ColumnWidthChanging(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnWidthChangingEventArgs) Handles LV.ColumnWidthChanging
		Try
			' Button2 stays 10 pixels right of the left edge of the real-quantity column while
			' columns are resized. With no rows, Item(0) throws and the exception is only logged.
			Button2.Left = LV.Items.Item(0).SubItems.Item(3).Bounds.Left + 10
		Catch ex As Exception
			ErrorLogWrite(ex)
		End Try

	End Sub

	Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
		' Form11 is shown modally with this form as owner.
		Form11.ShowDialog(Me)
	End Sub

	''' <summary>
	'''  Кнопка "Отправить", отправляет акт расхождений на сервер ЕГАИС
	''' </summary>
	Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
		Try

			' Nothing is built or sent unless the user answers Yes.
			If MsgBox("Вы действительно хотите отправить АКТ РАСХОЖДЕНИЙ?", MsgBoxStyle.YesNo + MsgBoxStyle.Information, "Внимание") = MsgBoxResult.Yes Then

				SetStatus("Обработка запроса...")

				Dim WayBillAct_GUID As String = ""

				' Only "WayBill_v2", "WayBill_v3" and "WayBill_v4" select a builder. Any other
				' version leaves the GUID empty, which falls into the failure branch with an empty
				' message.
				Dim docType = GetWayBill_Version(LoadedTTNForAdvancedView)
				If docType = "WayBill_v2" Then
					' The waybill id is the wbr:WBRegId of the "-FormBRegInfo.xml" file next to
					' the waybill. The v3 and v4 builders reject an empty id, but v2 accepts it.
					WayBillAct_GUID = WayBillAct_Divisive_v2(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"))
				End If

				If docType = "WayBill_v3" Then
					WayBillAct_GUID = WayBillAct_Divisive_v3(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"))
				End If

				If docType = "WayBill_v4" Then
					WayBillAct_GUID = WayBillAct_Divisive_v4(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"))
				End If

				' The builders prefix every failure with "error: ", so checking the first five
				' characters catches both server errors and local exceptions.
				If WayBillAct_GUID = "" Or Mid(WayBillAct_GUID, 1, 5) = "error" Then
					MsgBox("Отправка акта не удалась: " & WayBillAct_GUID)

					'Не блокируем кнопки действий
					SetStateOperationsButtons(True)
					' The failure branch puts the form back into the not-waiting state: Button1
					' and Button2 on, ButtonNoWait off, the timer stopped and the title reset.
					ButtonNoWait.Enabled = False

					TmrAnswer.Stop()
					SetStatus("")
				Else
					' The GUID is kept in memory for TmrAnswer_Tick and in the wait file so that
					' Load can restore it when the form is opened again.
					WaitAnswer_GUID = WayBillAct_GUID

					' Проверка на существование папки TTN_FolderRSA
					If Not FileIO.FileSystem.DirectoryExists(TTN_FolderRSA) Then
						FileIO.FileSystem.CreateDirectory(TTN_FolderRSA)
					End If

					' Append is False, so a new send overwrites any GUID left from an earlier one.
					FileIO.FileSystem.WriteAllText(WaitAnswerWayBillAct_GUID_txt, WaitAnswer_GUID, False)
					FileIO.FileSystem.WriteAllText(WaitAnswer_Operation_file, "Расхождения", False)

					' Блокируем кнопки действий
					SetStateOperationsButtons(False)

					SetStatus("Ожидание акта расхождений по накладной...")

					' Button1 and Button2 stay disabled until the reply arrives or ButtonNoWait is
					' pressed.
					MsgBox("Для ожидания результата, пожалуйста, закройте окно расхождений")
				End If
			End If
		Catch ex As Exception
			ErrorLogWrite(ex)
		End Try
	End Sub

	''' <summary>
	''' Отправляет акт расхождений по накладной на сервер ЕГАИС
	''' </summary>
	''' <param name="url">Адрес сервера УТМ</param>
	''' <returns>GUID операции</returns>
	''' <remarks></remarks>
	Function WayBillAct_Divisive_v2(ByVal url As String, ByVal TTN_ID As String) As String
		' Fills the template's FSRAR_ID, date, waybill id, note and act number, then replaces
		' Content with one Position per row of LV. It saves the result to request_files, posts it
		' to LocalHost "/opt/in/WayBillAct_v2" and returns the reply's url text. Any exception is
		' logged and returned as "error: " plus its message.
		Try
			Dim TempSummTTN As String = ""
			Dim templatePath As String = "templates\WayBillAct_Divisive_v2.xml"
			Dim requestFilePath As String = "request_files\WayBillAct_Divisive_v2.xml"

			'Делаем основные замены в теле шаблона.
			Dim xmlTemplate As New XmlDocument

			' The template and request paths are relative to the current directory. A missing
			' template throws here and becomes an "error: " result.
			xmlTemplate.Load(templatePath)

			' A placeholder is replaced only when its text equals the exact marker, so filled
			' values in the template are left as they are.
			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("ns:FSRAR_ID")
				If xe.FirstChild.Value = "#FSRAR_ID#" Then
					xe.FirstChild.Value = RSA
				End If
			Next

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:ActDate")
				If xe.FirstChild.Value = "#DATE_TIRE#" Then
					xe.FirstChild.Value = GetDateTire()
				End If
			Next

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:WBRegId")
				If xe.FirstChild.Value = "#TTN_ID#" Then
					xe.FirstChild.Value = TTN_ID
				End If
			Next

			'' Вставляем строки из списка в шаблон
			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:Note")
				' The note is always replaced with TextBox1's text, even when it is empty.
				xe.InnerText = (TextBox1.Text)
			Next

			' Номер акта
			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:ACTNUMBER")
				' The act number comes from WayBillAct_Count.xml in GlobalRSAFolder: read, add
				' one, save, and write into ACTNUMBER. If the file holds 41, the act gets 42 and
				' the file now holds 42. A missing file is created with 0, so the first act is 1.
				' The number is saved before sending, so a failed send still uses it up.
				Dim xmlCount As New XmlDocument
				If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WayBillAct_Count.xml") Then
					xmlCount.Load(GlobalRSAFolder & "\WayBillAct_Count.xml")
					For Each xe1 As XmlElement In xmlCount.GetElementsByTagName("WayBillActCount")
						' The text plus 1 is evaluated as a number and stored back as text, so
						' "41" becomes "42". A counter that is not numeric throws and aborts the
						' act.
						TempSummTTN = xe1.FirstChild.Value + 1
						xe1.FirstChild.Value = TempSummTTN
					Next
				Else
					FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WayBillAct_Count.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><WayBillActCount>0</WayBillActCount>", False)
					xmlCount.Load(GlobalRSAFolder & "\WayBillAct_Count.xml")
					For Each xe1 As XmlElement In xmlCount.GetElementsByTagName("WayBillActCount")
						TempSummTTN = xe1.FirstChild.Value + 1
						xe1.FirstChild.Value = TempSummTTN
					Next
				End If

				xmlCount.Save(GlobalRSAFolder & "\WayBillAct_Count.xml")
				xe.FirstChild.Value = TempSummTTN
			Next

			' The walk matches qualified names, so the template must use exactly the prefixes
			' ns:Document, ns:WayBillAct_v2 and wa:Content.
			Dim xn As XmlElement = xmlTemplate.DocumentElement

			' Обрабатываем накладную
			For Each ns As XmlNode In xn
				If ns.Name = "ns:Document" Then
					For Each doc As XmlNode In ns
						If doc.Name = "ns:WayBillAct_v2" Then
							' RemoveAll on Content also drops its attributes, not only the
							' positions that the template shipped with.
							For Each quant As XmlNode In doc
								'Обрабатываем содержимое
								If quant.Name = "wa:Content" Then
									' Очищаем строки
									quant.RemoveAll()

									' Заполняем строки
									For i As Integer = 0 To LV.Items.Count - 1
										' Rows are taken in LV's current display order. Each
										' Position uses Content's prefix and namespace so it
										' serialises in the same namespace as the template.
										Dim NewPosition As XmlNode = xmlTemplate.CreateNode(XmlNodeType.Element, quant.Prefix, "Position", quant.NamespaceURI)

										Dim NewIdentity As XmlNode = xmlTemplate.CreateNode(XmlNodeType.Element, NewPosition.Prefix, "Identity", NewPosition.NamespaceURI)
										' Identity is the row's "№" text, which is its place in
										' the original waybill and not its place in the sorted
										' list.
										NewIdentity.InnerText = LV.Items.Item(i).Text
										NewPosition.AppendChild(NewIdentity)

										NewIdentity = xmlTemplate.CreateNode(XmlNodeType.Element, NewPosition.Prefix, "RealQuantity", NewPosition.NamespaceURI)
										' RealQuantity is the column 3 text with the comma that
										' loading put in turned back into a decimal point.
										NewIdentity.InnerText = Replace(LV.Items.Item(i).SubItems(3).Text, ",", ".")
										NewPosition.AppendChild(NewIdentity)

										' The id comes from the child of wbr:Content in
										' "-FormBRegInfo.xml" whose index matches the row's number,
										' so a sorted list still pairs each row with its own. The
										' same node is appended for every child found. A node
										' already in the tree is moved, so the position ends with
										' one InformF2RegId holding the last child's text. With no
										' file or no match the position has none.
										NewIdentity = xmlTemplate.CreateNode(XmlNodeType.Element, NewPosition.Prefix, "InformF2RegId", NewPosition.NamespaceURI)
										' The FormBRegInfo file is parsed again for every row.
										Dim path = Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml"
										If FileIO.FileSystem.FileExists(path) Then
											Dim xmlBRegInfo As New XmlDocument
											xmlBRegInfo.Load(path)

											' If the file has no wbr:Content, BRegInfo is Nothing,
											' the next line throws, and the whole act returns an
											' "error: " string.
											Dim BRegInfo As XmlNode = xmlBRegInfo.GetElementsByTagName("wbr:Content").Item(0)
											For j As Integer = 0 To BRegInfo.ChildNodes.Count - 1
												' A "№" that is not an integer makes CInt throw, and
												' the act fails with "error: ".
												If CInt(LV.Items.Item(i).Text) - 1 = j Then
													Dim position As XmlNodeList = BRegInfo.ChildNodes.Item(j).ChildNodes
													For Each xe As XmlNode In position
														If xe.Name = "wbr:InformBRegId" Or xe.Name = "wbr:InformF2RegId" Then
															For Each xee As XmlNode In xe
																NewIdentity.InnerText = xee.InnerText
																NewPosition.AppendChild(NewIdentity)
															Next
														End If
													Next
												End If
											Next
										End If

										' ImportNode with deep True appends a full copy of the
										' position to Content, and NewPosition itself is
										' discarded.
										quant.AppendChild(quant.OwnerDocument.ImportNode(NewPosition, True))
									Next
								End If
							Next
						End If
					Next
				End If
			Next

			' Any old request file is removed before saving, so the posted file holds only this
			' act.
			If FileIO.FileSystem.FileExists(requestFilePath) Then
				FileIO.FileSystem.DeleteFile(requestFilePath)
				xmlTemplate.Save(requestFilePath)
			Else
				xmlTemplate.Save(requestFilePath)
			End If

			Dim GUID As String = ""


			' посылаем накладную на сервер и читаем ответ
			Dim answerXml As New XmlDocument
			answerXml.XmlResolver = Nothing
			' RequestUTM receives the v2 endpoint under LocalHost and the saved file path, and its
			' returned string is parsed as XML.
			Dim answerGood As String = RequestUTM(LocalHost & "/opt/in/WayBillAct_v2", requestFilePath)

			' A reply that is not XML throws here and is returned as an "error: " string.
			answerXml.LoadXml(answerGood)
			' If there are several url elements, the last one wins. Its text is the GUID that
			' TmrAnswer_Tick later matches against replyId.
			For Each tag As XmlElement In answerXml.GetElementsByTagName("url")
				GUID = tag.FirstChild.Value
			Next

			' error elements are read only when no url was found. If the reply has neither, the
			' empty string is returned, and Button1 treats that as failure.
			If GUID = "" Then
				For Each tag As XmlElement In answerXml.GetElementsByTagName("error")
					GUID = "error: " & tag.FirstChild.Value
				Next
			End If

			' возвращаем ответ сервера
			Return GUID

		Catch ex As Exception
			ErrorLogWrite(ex)
			' The "error: " prefix is what Button1 tests to tell a failure from a GUID.
			Return "error: " & ex.Message
		End Try
	End Function

	''' <summary>
	''' Отправляет акт расхождений по накладной на сервер ЕГАИС
	''' </summary>
	''' <param name="url">Адрес сервера УТМ</param>
	''' <returns>GUID операции</returns>
	''' <remarks></remarks>
	Private Function WayBillAct_Divisive_v3(ByVal url As String, ByVal TTN_ID As String) As String
		' Works like WayBillAct_Divisive_v2 with the v3 template and endpoint. It also sets
		' IsAccept to "Differences" and refuses an empty waybill id. The id check comes before the
		' act-number step, so a rejected act does not use up a counter number.
		Try
			Dim TempSummTTN As String = ""
			Dim templatePath As String = "templates\WayBillAct_Divisive_v3.xml"
			Dim requestFilePath As String = "request_files\WayBillAct_Divisive_v3.xml"

			'Делаем основные замены в теле шаблона.
			Dim xmlTemplate As New XmlDocument

			xmlTemplate.Load(templatePath)

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:IsAccept")
				If xe.FirstChild.Value = "#ISACCEPTED#" Then
					' "Differences" replaces the #ISACCEPTED# marker.
					xe.FirstChild.Value = "Differences"
				End If
			Next

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("ns:FSRAR_ID")
				If xe.FirstChild.Value = "#FSRAR_ID#" Then
					xe.FirstChild.Value = RSA
				End If
			Next

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:ActDate")
				If xe.FirstChild.Value = "#DATE_TIRE#" Then
					xe.FirstChild.Value = GetDateTire()
				End If
			Next

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:WBRegId")
				If xe.FirstChild.Value = "#TTN_ID#" Then
					If TTN_ID <> "" Then
						xe.FirstChild.Value = TTN_ID
					Else
						' The message names the expected FormBRegInfo file, since an empty id
						' comes from reading wbr:WBRegId out of that file. The exception ends up
						' as the "error: " text shown by Button1.
						Throw New ArgumentNullException("TTN_ID", "Идентификатор накладной не может быть пустым." & vbNewLine &
													"Возможно отсутствует файл """ & Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml""" & vbNewLine &
													"Удалите накладную через WayBillManager и загрузите её повторно")
					End If
				End If
			Next

			'' Вставляем строки из списка в шаблон
			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:Note")
				xe.InnerText = (TextBox1.Text)
			Next

			' Номер акта
			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:ACTNUMBER")
				Dim xmlCount As New XmlDocument
				If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WayBillAct_Count.xml") Then
					xmlCount.Load(GlobalRSAFolder & "\WayBillAct_Count.xml")
					For Each xe1 As XmlElement In xmlCount.GetElementsByTagName("WayBillActCount")
						TempSummTTN = xe1.FirstChild.Value + 1
						xe1.FirstChild.Value = TempSummTTN
					Next
				Else
					FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WayBillAct_Count.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><WayBillActCount>0</WayBillActCount>", False)
					xmlCount.Load(GlobalRSAFolder & "\WayBillAct_Count.xml")
					For Each xe1 As XmlElement In xmlCount.GetElementsByTagName("WayBillActCount")
						TempSummTTN = xe1.FirstChild.Value + 1
						xe1.FirstChild.Value = TempSummTTN
					Next
				End If

				xmlCount.Save(GlobalRSAFolder & "\WayBillAct_Count.xml")
				xe.FirstChild.Value = TempSummTTN
			Next

			Dim xn As XmlElement = xmlTemplate.DocumentElement

			' Обрабатываем накладную
			For Each ns As XmlNode In xn
				If ns.Name = "ns:Document" Then
					For Each doc As XmlNode In ns
						' The root document element looked for here is ns:WayBillAct_v3; a
						' template with another name gets no positions.
						If doc.Name = "ns:WayBillAct_v3" Then
							For Each quant As XmlNode In doc
								'Обрабатываем содержимое
								If quant.Name = "wa:Content" Then
									' Очищаем строки
									quant.RemoveAll()

									' Заполняем строки
									For i As Integer = 0 To LV.Items.Count - 1
										Dim NewPosition As XmlNode = xmlTemplate.CreateNode(XmlNodeType.Element, quant.Prefix, "Position", quant.NamespaceURI)

										Dim NewIdentity As XmlNode = xmlTemplate.CreateNode(XmlNodeType.Element, NewPosition.Prefix, "Identity", NewPosition.NamespaceURI)
										NewIdentity.InnerText = LV.Items.Item(i).Text
										NewPosition.AppendChild(NewIdentity)

										NewIdentity = xmlTemplate.CreateNode(XmlNodeType.Element, NewPosition.Prefix, "RealQuantity", NewPosition.NamespaceURI)
										NewIdentity.InnerText = Replace(LV.Items.Item(i).SubItems(3).Text, ",", ".")
										NewPosition.AppendChild(NewIdentity)

										' Same lookup as in WayBillAct_Divisive_v2: FormBRegInfo
										' entry j is used for the row whose number is j + 1.
										NewIdentity = xmlTemplate.CreateNode(XmlNodeType.Element, NewPosition.Prefix, "InformF2RegId", NewPosition.NamespaceURI)
										Dim path = Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml"
										If FileIO.FileSystem.FileExists(path) Then
											Dim xmlBRegInfo As New XmlDocument
											xmlBRegInfo.Load(path)

											Dim BRegInfo As XmlNode = xmlBRegInfo.GetElementsByTagName("wbr:Content").Item(0)
											For j As Integer = 0 To BRegInfo.ChildNodes.Count - 1
												If CInt(LV.Items.Item(i).Text) - 1 = j Then
													Dim position As XmlNodeList = BRegInfo.ChildNodes.Item(j).ChildNodes
													For Each xe As XmlNode In position
														If xe.Name = "wbr:InformBRegId" Or xe.Name = "wbr:InformF2RegId" Then
															For Each xee As XmlNode In xe
																NewIdentity.InnerText = xee.InnerText
																NewPosition.AppendChild(NewIdentity)
															Next
														End If
													Next
												End If
											Next
										End If

										quant.AppendChild(quant.OwnerDocument.ImportNode(NewPosition, True))
									Next
								End If
							Next
						End If
					Next
				End If
			Next

			If FileIO.FileSystem.FileExists(requestFilePath) Then
				FileIO.FileSystem.DeleteFile(requestFilePath)
				xmlTemplate.Save(requestFilePath)
			Else
				xmlTemplate.Save(requestFilePath)
			End If

			Dim GUID As String = ""


			' посылаем накладную на сервер и читаем ответ
			Dim answerXml As New XmlDocument
			answerXml.XmlResolver = Nothing
			' The request is posted to the v3 endpoint; the reply is parsed the same way as in v2.
			Dim answerGood As String = RequestUTM(LocalHost & "/opt/in/WayBillAct_v3", requestFilePath)


			answerXml.LoadXml(answerGood)
			For Each tag As XmlElement In answerXml.GetElementsByTagName("url")
				GUID = tag.FirstChild.Value
			Next

			If GUID = "" Then
				For Each tag As XmlElement In answerXml.GetElementsByTagName("error")
					GUID = "error: " & tag.FirstChild.Value
				Next
			End If

			' возвращаем ответ сервера
			Return GUID

		Catch ex As Exception
			ErrorLogWrite(ex)
			Return "error: " & ex.Message
		End Try
	End Function

	''' <summary>
	''' Отправляет акт расхождений по накладной на сервер ЕГАИС
	''' </summary>
	''' <param name="url">Адрес сервера УТМ</param>
	''' <returns>GUID операции</returns>
	''' <remarks></remarks>
	Private Function WayBillAct_Divisive_v4(ByVal url As String, ByVal TTN_ID As String) As String
		' Works like WayBillAct_Divisive_v3 with the v4 template and endpoint. It also gives every
		' wa:Identity in the template a fresh GUID and sets wa:ChangeOwnership to "IsChange".
		Try
			Dim TempSummTTN As String = ""
			Dim templatePath As String = "templates\WayBillAct_Divisive_v4.xml"
			Dim requestFilePath As String = "request_files\WayBillAct_Divisive_v4.xml"

			'Making the main substitutes in the template body.
			Dim xmlTemplate As New XmlDocument

			xmlTemplate.Load(templatePath)

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:IsAccept")
				If xe.FirstChild.Value = "#ISACCEPTED#" Then
					xe.FirstChild.Value = "Differences"
				End If
			Next

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("ns:FSRAR_ID")
				If xe.FirstChild.Value = "#FSRAR_ID#" Then
					xe.FirstChild.Value = RSA
				End If
			Next

			' This runs before Content is rebuilt, so only Identity elements that the template
			' already has get a GUID. The position Identity elements are added later and keep
			' their row numbers.
			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:Identity")
				Dim identity As XmlNode = xe.FirstChild
				Dim newValue As New Guid
				' newValue.NewGuid calls the shared Guid.NewGuid, so each Identity gets its own
				' new value as text.
				newValue = newValue.NewGuid
				identity.Value = newValue.ToString
			Next

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:ActDate")
				If xe.FirstChild.Value = "#DATE_TIRE#" Then
					xe.FirstChild.Value = GetDateTire()
				End If
			Next

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:WBRegId")
				If xe.FirstChild.Value = "#TTN_ID#" Then
					If TTN_ID <> "" Then
						xe.FirstChild.Value = TTN_ID
					Else
						Throw New ArgumentNullException("TTN_ID", "Идентификатор накладной не может быть пустым." & vbNewLine &
													"Возможно отсутствует файл """ & Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml""" & vbNewLine &
													"Удалите накладную через WayBillManager и загрузите её повторно")
					End If
				End If
			Next

			'' Вставляем строки из списка в шаблон
			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:Note")
				xe.InnerText = (TextBox1.Text)
			Next

			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:ChangeOwnership")
				' ChangeOwnership is overwritten unconditionally, with no marker check.
				xe.FirstChild.Value = "IsChange"
			Next

			' Номер акта
			For Each xe As XmlElement In xmlTemplate.GetElementsByTagName("wa:ACTNUMBER")
				Dim xmlCount As New XmlDocument
				If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WayBillAct_Count.xml") Then
					xmlCount.Load(GlobalRSAFolder & "\WayBillAct_Count.xml")
					For Each xe1 As XmlElement In xmlCount.GetElementsByTagName("WayBillActCount")
						TempSummTTN = xe1.FirstChild.Value + 1
						xe1.FirstChild.Value = TempSummTTN
					Next
				Else
					FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WayBillAct_Count.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><WayBillActCount>0</WayBillActCount>", False)
					xmlCount.Load(GlobalRSAFolder & "\WayBillAct_Count.xml")
					For Each xe1 As XmlElement In xmlCount.GetElementsByTagName("WayBillActCount")
						TempSummTTN = xe1.FirstChild.Value + 1
						xe1.FirstChild.Value = TempSummTTN
					Next
				End If

				xmlCount.Save(GlobalRSAFolder & "\WayBillAct_Count.xml")
				xe.FirstChild.Value = TempSummTTN
			Next

			Dim xn As XmlElement = xmlTemplate.DocumentElement

			' Обрабатываем накладную
			For Each ns As XmlNode In xn
				If ns.Name = "ns:Document" Then
					For Each doc As XmlNode In ns
						' The root document element looked for here is ns:WayBillAct_v4.
						If doc.Name = "ns:WayBillAct_v4" Then
							For Each quant As XmlNode In doc
								'Обрабатываем содержимое
								If quant.Name = "wa:Content" Then
									' Очищаем строки
									quant.RemoveAll()

									' Заполняем строки
									For i As Integer = 0 To LV.Items.Count - 1
										Dim NewPosition As XmlNode = xmlTemplate.CreateNode(XmlNodeType.Element, quant.Prefix, "Position", quant.NamespaceURI)

										Dim NewIdentity As XmlNode = xmlTemplate.CreateNode(XmlNodeType.Element, NewPosition.Prefix, "Identity", NewPosition.NamespaceURI)
										NewIdentity.InnerText = LV.Items.Item(i).Text
										NewPosition.AppendChild(NewIdentity)

										NewIdentity = xmlTemplate.CreateNode(XmlNodeType.Element, NewPosition.Prefix, "RealQuantity", NewPosition.NamespaceURI)
										NewIdentity.InnerText = Replace(LV.Items.Item(i).SubItems(3).Text, ",", ".")
										NewPosition.AppendChild(NewIdentity)

										' Same lookup as in WayBillAct_Divisive_v2: FormBRegInfo
										' entry j is used for the row whose number is j + 1.
										NewIdentity = xmlTemplate.CreateNode(XmlNodeType.Element, NewPosition.Prefix, "InformF2RegId", NewPosition.NamespaceURI)
										Dim path = Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml"
										If FileIO.FileSystem.FileExists(path) Then
											Dim xmlBRegInfo As New XmlDocument
											xmlBRegInfo.Load(path)

											Dim BRegInfo As XmlNode = xmlBRegInfo.GetElementsByTagName("wbr:Content").Item(0)
											For j As Integer = 0 To BRegInfo.ChildNodes.Count - 1
												If CInt(LV.Items.Item(i).Text) - 1 = j Then
													Dim position As XmlNodeList = BRegInfo.ChildNodes.Item(j).ChildNodes
													For Each xe As XmlNode In position
														If xe.Name = "wbr:InformBRegId" Or xe.Name = "wbr:InformF2RegId" Then
															For Each xee As XmlNode In xe
																NewIdentity.InnerText = xee.InnerText
																NewPosition.AppendChild(NewIdentity)
															Next
														End If
													Next
												End If
											Next
										End If

										quant.AppendChild(quant.OwnerDocument.ImportNode(NewPosition, True))
									Next
								End If
							Next
						End If
					Next
				End If
			Next

			If FileIO.FileSystem.FileExists(requestFilePath) Then
				FileIO.FileSystem.DeleteFile(requestFilePath)
				xmlTemplate.Save(requestFilePath)
			Else
				xmlTemplate.Save(requestFilePath)
			End If

			Dim GUID As String = ""


			' We send bill to the server and read the reply
			Dim answerXml As New XmlDocument
			answerXml.XmlResolver = Nothing
			' The request is posted to the v4 endpoint; the reply is parsed the same way as in v2.
			Dim answerGood As String = RequestUTM(LocalHost & "/opt/in/WayBillAct_v4", requestFilePath)


			answerXml.LoadXml(answerGood)
			For Each tag As XmlElement In answerXml.GetElementsByTagName("url")
				GUID = tag.FirstChild.Value
			Next

			If GUID = "" Then
				For Each tag As XmlElement In answerXml.GetElementsByTagName("error")
					GUID = "error: " & tag.FirstChild.Value
				Next
			End If

			' Return the server answer
			Return GUID

		Catch ex As Exception
			ErrorLogWrite(ex)
			Return "error: " & ex.Message
		End Try
	End Function

	''' <summary>
	''' Назначает текст заголовку формы
	''' </summary>
	''' <param name="msg">Текст статуса</param>
	''' <remarks></remarks>
	Public Sub SetStatus(Optional ByVal msg As String = "")
		' With DefStatus "АКТ…" and msg "Обработка запроса...", the title becomes "АКТ… -
		' Обработка запроса...". An empty msg restores DefStatus.
		If msg <> "" Then
			Me.Text = DefStatus & " - " & msg
		Else
			Me.Text = DefStatus
		End If
	End Sub

	''' <summary>
	''' Таймер проверяет наступил ли ответ от сервера ЕГАИС
	''' </summary>
	Private Sub TmrAnswer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrAnswer.Tick
		' Each tick loads the /opt/out listing under LocalHost and collects tickets whose replyId
		' equals WaitAnswer_GUID. After the scan, it clears the wait and shows the collected text.
		' In OfflineMode it does nothing.
		If OfflineMode = False Then
			Dim answerXml As New XmlDocument
			Dim answerError As Boolean = False
			Dim TextError As String = ""
			Dim result As String = ""
			Dim result2 As String = ""

			Try
				answerXml.Load(LocalHost & "/opt/out")
				Dim XmlUrls As XmlNodeList = answerXml.GetElementsByTagName("url")
				Dim u As Integer = 0
				For u = 0 To XmlUrls.Count - 1
					' Only url elements with exactly one attribute, named replyId, are considered.
					If XmlUrls.Item(u).Attributes.Count = 1 Then
						If XmlUrls.Item(u).Attributes.Item(0).Name = "replyId" Then
							If XmlUrls.Item(u).Attributes.Item(0).Value = WaitAnswer_GUID Then
								' Any url matching the GUID ends the wait, even one that is not a
								' Ticket. In that case TextError stays empty and an empty box is
								' shown.
								answerError = True
								Dim TicketXml As New XmlDocument
								' Get_XMLType and GetAtrib_Single are given the url text. Comments
								' and OperationComment from every matching ticket are added up,
								' each followed by a blank line.
								If Get_XMLType(XmlUrls.Item(u).InnerText) = "ns:Ticket" Then
									result = GetAtrib_Single(XmlUrls.Item(u).InnerText, "tc:Comments")
									result2 = GetAtrib_Single(XmlUrls.Item(u).InnerText, "tc:OperationComment")

									If result <> "" Then
										TextError &= result & vbNewLine & vbNewLine
									End If

									If result2 <> "" Then
										TextError &= result2 & vbNewLine & vbNewLine
									End If

									If result = "" And result2 = "" Then
										' A ticket with neither comment still reports the url, so
										' the user knows which reply arrived.
										TextError &= "Незвестный результат по ссылке " & XmlUrls.Item(u).InnerText & vbNewLine & vbNewLine
									End If

									SetStatus()
								End If
							End If
						End If
					End If
				Next

				If answerError = True Then
					' NoWaitAnswer stops the timer and deletes the wait file before the box is
					' shown, so the next tick does not report the same reply again.
					NoWaitAnswer()

					MsgBox(TextError)
				End If

			Catch ex As System.SystemException
				' The timer is held while the box is open, so boxes do not pile up.
				Dim Polling As Boolean = TmrAnswer.Enabled
				TmrAnswer.Stop()
				MsgBox(ex.Message, MsgBoxStyle.Critical, "Ошибка!")
				' The timer goes back to the state it had before the box, so a polling error does
				' not end the wait.
				TmrAnswer.Enabled = Polling
				ErrorLogWrite(ex)
			End Try
		End If
	End Sub

	''' <summary>
	''' Starting at -1 means the first click on any column sorts it ascending. Clicking the same
	''' column again toggles the direction.
	''' </summary>
	Private sortColumn As Integer = -1

	Private Sub LV_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles LV.ColumnClick
		' A new column always starts ascending, whatever the previous direction was.
		If e.Column <> sortColumn Then
			' Set a sort column  
			sortColumn = e.Column
			' Set a sort order  
			LV.Sorting = SortOrder.Ascending
		Else
			If LV.Sorting = SortOrder.Ascending Then
				LV.Sorting = SortOrder.Descending
			Else
				LV.Sorting = SortOrder.Ascending
			End If
		End If

		' Sorting reorders LV.Items. The act builders number positions and pick the FormBRegInfo
		' entry by the "№" column, so each row keeps its own entry in any order shown.
		LV.ListViewItemSorter = New ListViewItemComparer(e.Column,
			 LV.Sorting)

	End Sub

	Private Sub ButtonNoWait_Click(sender As System.Object, e As System.EventArgs) Handles ButtonNoWait.Click
		' Button1 and Button2 are enabled when the wait file exists at the moment of the click,
		' and disabled otherwise. NoWaitAnswer then deletes that file.
		SetStateOperationsButtons(FileIO.FileSystem.FileExists(WaitAnswerWayBillAct_GUID_txt))
		NoWaitAnswer()
	End Sub

	''' <summary>
	''' Функция, которая прерывает ожидание с сервера
	''' </summary>
	Private Sub NoWaitAnswer()
		' On Error Resume Next skips each statement that fails, so a failed delete does not stop
		' the GUID reset or the status update. Without a wait file, nothing happens and
		' WaitAnswer_GUID keeps its value.
		On Error Resume Next
		If FileIO.FileSystem.FileExists(WaitAnswerWayBillAct_GUID_txt) Then
			' останавливаем таймер
			TmrAnswer.Enabled = False
			TmrAnswer.Stop()

			' Удаляем файл
			FileIO.FileSystem.DeleteFile(WaitAnswerWayBillAct_GUID_txt)

			'Удаляем файл TransitInfo, т.к он более не нужен
			WaitAnswer_GUID = ""
			' The TransitInfo file sits next to the waybill, with "-TransitInfo.xml" in place of
			' the four-character extension.
			Dim WaitAnswerWayBillAct_TransitInfo_txt As String = Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-TransitInfo.xml"
			If FileIO.FileSystem.FileExists(WaitAnswerWayBillAct_TransitInfo_txt) Then
				FileIO.FileSystem.DeleteFile(WaitAnswerWayBillAct_TransitInfo_txt)
			End If

			'Записываем статус бездействия
			SetStatus("")
		End If
	End Sub

	''' <summary>
	''' Блокирует или раэлокирует кнопки действий на форме
	''' </summary>
	''' <param name="OnOrOff">Если True - то кнопки разблокируются, иначе они блокируются</param>
	''' <remarks></remarks>
	Private Sub SetStateOperationsButtons(ByVal OnOrOff As Boolean)
		' Only Button1 and Button2 are switched here; the callers set ButtonNoWait and the timer
		' themselves.
		Button1.Enabled = OnOrOff
		Button2.Enabled = OnOrOff
	End Sub

End Class
