' A WPF form for adding or editing one location row (district forestry, tract, quarter, sections
' and area) in Данные_6ГЛР_3_Местоположение, under the codes held by the calling list. The
' constructor copies the caller's values into properties and text boxes. It loads the district
' names into cmbUchLes and binds an mLocation built from the same values. onSave validates the
' boxes, writes the row, then replaces the window content with a freshly built cnt_2_ListOZU.
' onBack shows the original list instance instead. The remaining handlers filter keystrokes and
' text input so the boxes hold only the characters onSave expects.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Threading

Partial Public Class cnt_4_Location

    ''' <summary>
    ''' Built once in the constructor from the incoming values and used as the form's DataContext,
    ''' so bindings start from the record being edited.
    ''' </summary>
    Dim mLoc As mLocation

    Public Property parentMe As WindowMain
    Public Property mother As cnt_2_ListOZU
    ''' <summary>
    ''' cdLes, cdOZU and cdKZ, together with codeSubj, form the fixed part of the row key in every
    ''' query below.
    ''' </summary>
    Public Property cdLes As String
    Public Property nameKZ As String
    Public Property cdKZ As String
    Public Property cdOZU As String
    Public Property nmOZU As String
    ''' <summary>
    ''' An empty nameUch marks a new row. Otherwise nameUch, Uroch and kvart keep the row's original
    ''' key values, which the edit UPDATE uses to find it.
    ''' </summary>
    Public Property nameUch As String
    Public Property Uroch As String
    Public Property kvart As String
    Public Property vydel As String
    Public Property plottage As Nullable(Of Decimal)


    Dim dt As DataTable
    ''' <summary>
    ''' {0} receives codeSubj and {1} cdLes through String.Format, so the combo lists only the
    ''' districts of the current subject and forestry.
    ''' </summary>
    Dim strQuery As String = "SELECT НаименованиеУчЛесничества FROM Словарь_УчастковыхЛесничеств WHERE КодСубъектаРФ='{0}' AND КодЛесничества='{1}' order by НаименованиеУчЛесничества"

    Sub New(ByVal __parentMe As WindowMain, ByVal __mother As cnt_2_ListOZU, ByVal __cdLes As String, ByVal __cdOZU As String, ByVal __nmOZU As String,
            ByVal __cdKZ As String, ByVal __nameKZ As String, Optional ByVal __nameUch As String = "", Optional ByVal __Uroch As String = "",
            Optional ByVal __kvart As String = "", Optional ByVal __vydel As String = "", Optional ByVal __plottage As Decimal = 0)

        ' Этот вызов является обязательным.
        InitializeComponent()

        Try
            parentMe = __parentMe
            cdLes = __cdLes
            cdOZU = __cdOZU
            nmOZU = __nmOZU
            cdKZ = __cdKZ
            nameKZ = __nameKZ
            Uroch = __Uroch
            kvart = __kvart
            vydel = __vydel
            plottage = __plottage
            mother = __mother

            nameUch = __nameUch
            ' plottage was just assigned from a non-nullable Decimal (default 0), so .Value always
            ' has a value here.
            mLoc = New mLocation(cdLes, nameKZ, cdKZ, nmOZU, nameUch, Uroch, kvart, vydel, CStr(plottage.Value))

            statbarNameLes.Text = parentMe.tmpnmLes
            statbarNameOZU.Text = nmOZU
            statbarNameKZ.Text = nameKZ

            txtKZ.Text = nameKZ

            If Uroch <> "" Then txtUrochishe.Text = Uroch
            If kvart <> "" Then txtKvartal.Text = kvart
            If vydel <> "" Then txtVydel.Text = vydel
            txtPlot.Text = CStr(plottage.Value)

            ' The shared connection is opened only if needed and closed in Finally, so the form
            ' leaves it closed after loading even if the query throws.
            If connect.State <> ConnectionState.Open Then connect.Open()

            Dim command As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(String.Format(strQuery, codeSubj, cdLes), connect)
            Dim da As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(command)

            dt = New DataTable("tmpU")
            da.Fill(dt)

            ' The combo binds to the DataTable's view, so each item is a DataRowView. onSave reads
            ' SelectedItem(0), the first and only column, the district name.
            cmbUchLes.DataContext = dt.DefaultView

            ' For a new record the district forestry comes from nameUcLn unless that is "Все" or
            ' empty, in which case the first entry is used. An edited record shows its stored
            ' name.
            If nameUch = "" Then
                If nameUcLn <> "Все" And nameUcLn <> "" Then
                    cmbUchLes.SelectedValue = nameUcLn
                Else
                    cmbUchLes.SelectedIndex = 0
                End If
            Else
                cmbUchLes.SelectedValue = nameUch
            End If

            ' When a specific district is preset in nameUcLn, the combo is locked, so the user
            ' cannot save under another district.
            If nameUcLn <> "Все" And nameUcLn <> "" Then cmbUchLes.IsEnabled = False

            Me.DataContext = mLoc

            ' Only the caption text depends on codeSubj: "61" and "18" each get their own wording
            ' and every other code gets "Урочище".
            captionUroch.Text = IIf(codeSubj = "61", "Часть уч. лесн-ва/Урочище", IIf(codeSubj = "18", "Урочище/Букв. индекс кв.", "Урочище"))

        Catch ex As Exception
            ' Errors are only shown. The form stays open with whatever was filled in before the
            ' failure.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Validates the boxes, then chooses one of three writes. For a new row, it first checks
    ''' whether a row with the same seven-part key exists. If one does, only its sections and area
    ''' are overwritten; if none does, a row is inserted. For an edited row, the row found by its
    ''' original district, tract and quarter is updated with all new values. Any validation failure
    ''' throws, and the catch shows the message and skips navigation.
    ''' </summary>
    Private Sub onSave(sender As Object, e As RoutedEventArgs)
        Dim strInsert As String = "INSERT INTO Данные_6ГЛР_3_Местоположение (КодСубъектаРФ, КодЛесничества, КодОЗУ, КодКЗ, НаименованиеУчЛесничества, Урочище, Квартал, Выделы, Площадь) " & _
            "VALUES ('{0}','{1}', '{2}', '{3}', '{4}', '{5}', '{6}', '{7}', '{8}')"

        Dim strUpdate As String = "UPDATE Данные_6ГЛР_3_Местоположение SET НаименованиеУчЛесничества ='{7}',Урочище='{8}', Квартал='{9}', Выделы='{10}', Площадь='{11}' " & _
            "WHERE КодСубъектаРФ='{0}' AND КодЛесничества='{1}' AND КодОЗУ='{2}' AND КодКЗ='{3}' AND НаименованиеУчЛесничества='{4}' AND Урочище='{5}' AND Квартал='{6}';"
        Dim strCheck As String = "SELECT COUNT(*) FROM Данные_6ГЛР_3_Местоположение " & _
            "WHERE КодСубъектаРФ=@codeSub AND КодЛесничества=@codeLes AND КодОЗУ=@codeOZU AND КодКЗ=@codeKZ AND НаименованиеУчЛесничества=@nameUchLes AND Урочище=@Uroch AND Квартал=@Kvartal;"
        Dim strSelect As String = ""

        Dim strUpdateSpecific As String = "UPDATE Данные_6ГЛР_3_Местоположение SET  Выделы=@Vydel, Площадь='{0}' " & _
            "WHERE КодСубъектаРФ=@codeSub AND КодЛесничества=@codeLes AND КодОЗУ=@codeOZU AND КодКЗ=@codeKZ AND НаименованиеУчЛесничества=@nameUchLes AND Урочище=@Uroch AND Квартал=@Kvartal;"

        Dim command As OleDb.OleDbCommand

        Try
            If connect.State <> ConnectionState.Open Then connect.Open()

            ' Reads the first column of the selected DataRowView, the district name loaded by
            ' strQuery.
            Dim uchLes As String = cmbUchLes.SelectedItem(0).ToString()

            Dim Uro As String = Trim(txtUrochishe.Text)
            ' Spaces are removed inside the quarter and sections, not just at the ends. "12 a"
            ' becomes "12a".
            Dim kvart As String = Trim(txtKvartal.Text.Replace(" ", ""))
            Dim vyd As String = Trim(txtVydel.Text.Replace(" ", ""))
            Dim pl As String = Trim(txtPlot.Text)
            Dim plD As Decimal = 0

            ' Strips trailing separators repeatedly. "3,5-," becomes "3,5-" and then "3,5". Right
            ' on an empty string returns "", so the Length check ends the loop on input made only
            ' of separators.
            While New String() {",", "-"}.Contains(Microsoft.VisualBasic.Right(vyd, 1)) And vyd.Length > 0
                vyd = Microsoft.VisualBasic.Left(vyd, Microsoft.VisualBasic.Len(vyd) - 1)
            End While
            ' The trimmed sections are written back so the user sees exactly what is saved.
            Me.txtVydel.Text = vyd

            Dim plS As String = pl
            Dim str1 As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            ' Either separator the user typed is turned into the current culture's decimal
            ' separator before parsing. With separator "," the input "2.5" becomes "2,5" and
            ' parses to 2.5.
            If str1 = "." Then
                plS = plS.Replace(",", ".")
            Else
                plS = plS.Replace(".", ",")
            End If

            If Not Decimal.TryParse(plS, plD) Then Throw New Exception("Неправильная площадь!")
            If kvart = "" Then Throw New Exception("Не введен квартал!")
            If vyd = "" Then Throw New Exception("Не введены выделы!")
            ' Comparing a Decimal to Nothing compares it with 0, so a zero area is rejected after
            ' a successful parse.
            If plD = Nothing Then Throw New Exception("Площадь не должна быть равна 0!")
            ' An empty tract is stored as the word "нет", so the key column is never empty.
            ' OnKeyDown_Uroch reacts to that same word.
            If Uro = "" Then Uro = "нет"

            If nameUch = "" Then
                command = New OleDb.OleDbCommand(strCheck, connect)

                ' OleDbCommand binds parameters by position, so they are added in the order their
                ' placeholders appear in the SQL text.
                command.Parameters.Add(New OleDb.OleDbParameter("@codeSub", OleDb.OleDbType.Char)).Value = codeSubj
                command.Parameters.Add(New OleDb.OleDbParameter("@codeLes", OleDb.OleDbType.Char)).Value = cdLes
                command.Parameters.Add(New OleDb.OleDbParameter("@codeOZU", OleDb.OleDbType.Char)).Value = cdOZU
                command.Parameters.Add(New OleDb.OleDbParameter("@codeKZ", OleDb.OleDbType.Char)).Value = cdKZ
                command.Parameters.Add(New OleDb.OleDbParameter("@nameUchLes", OleDb.OleDbType.Char)).Value = uchLes
                command.Parameters.Add(New OleDb.OleDbParameter("@Uroch", OleDb.OleDbType.Char)).Value = Uro
                command.Parameters.Add(New OleDb.OleDbParameter("@Kvartal", OleDb.OleDbType.Char)).Value = kvart

                If command.ExecuteScalar() > 0 Then

                    command = New OleDb.OleDbCommand()
                    command.Connection = connect
                    ' The area goes into the SQL text as a quoted literal. Here it is the parsed
                    ' Decimal formatted by String.Format, while the INSERT and edit UPDATE use the
                    ' normalised string plS.
                    command.CommandText = String.Format(strUpdateSpecific, plD)

                    ' @Vydel comes first in this statement's text, so it is added before the WHERE
                    ' parameters.
                    command.Parameters.Add(New OleDb.OleDbParameter("@Vydel", OleDb.OleDbType.Char)).Value = vyd
                    command.Parameters.Add(New OleDb.OleDbParameter("@codeSub", OleDb.OleDbType.Char)).Value = codeSubj
                    command.Parameters.Add(New OleDb.OleDbParameter("@codeLes", OleDb.OleDbType.Char)).Value = cdLes
                    command.Parameters.Add(New OleDb.OleDbParameter("@codeOZU", OleDb.OleDbType.Char)).Value = cdOZU
                    command.Parameters.Add(New OleDb.OleDbParameter("@codeKZ", OleDb.OleDbType.Char)).Value = cdKZ
                    command.Parameters.Add(New OleDb.OleDbParameter("@nameUchLes", OleDb.OleDbType.Char)).Value = uchLes
                    command.Parameters.Add(New OleDb.OleDbParameter("@Uroch", OleDb.OleDbType.Char)).Value = Uro
                    command.Parameters.Add(New OleDb.OleDbParameter("@Kvartal", OleDb.OleDbType.Char)).Value = kvart

                    command.ExecuteNonQuery()

                Else

                    command = New OleDb.OleDbCommand()
                    command.Connection = connect

                    command.CommandText = String.Format("INSERT INTO Данные_6ГЛР_3_Местоположение (КодСубъектаРФ, КодЛесничества, КодОЗУ, КодКЗ, НаименованиеУчЛесничества, Урочище, Квартал, Выделы, Площадь) " &
                                                         "VALUES (@codeSub, @codeLes, @codeOZU, @codeKZ, @nameUchLes, @Uroch, @Kvartal, @Vydel, '{0}')", plS)

                    command.Parameters.Add(New OleDb.OleDbParameter("@codeSub", OleDb.OleDbType.Char)).Value = codeSubj
                    command.Parameters.Add(New OleDb.OleDbParameter("@codeLes", OleDb.OleDbType.Char)).Value = cdLes
                    command.Parameters.Add(New OleDb.OleDbParameter("@codeOZU", OleDb.OleDbType.Char)).Value = cdOZU
                    command.Parameters.Add(New OleDb.OleDbParameter("@codeKZ", OleDb.OleDbType.Char)).Value = cdKZ
                    command.Parameters.Add(New OleDb.OleDbParameter("@nameUchLes", OleDb.OleDbType.Char)).Value = uchLes
                    command.Parameters.Add(New OleDb.OleDbParameter("@Uroch", OleDb.OleDbType.Char)).Value = Uro
                    command.Parameters.Add(New OleDb.OleDbParameter("@Kvartal", OleDb.OleDbType.Char)).Value = kvart
                    command.Parameters.Add(New OleDb.OleDbParameter("@Vydel", OleDb.OleDbType.Char)).Value = vyd

                    command.ExecuteNonQuery()
                End If

            Else

                command = New OleDb.OleDbCommand()
                command.Connection = connect

                command.CommandText = String.Format("UPDATE Данные_6ГЛР_3_Местоположение SET НаименованиеУчЛесничества=@nameUchLes,Урочище=@Uroch, Квартал=@Kvartal, Выделы=@Vydel, Площадь='{0}' " & _
                                        "WHERE КодСубъектаРФ=@codeSub AND КодЛесничества=@codeLes AND КодОЗУ=@codeOU AND КодКЗ=@codeKZ AND НаименованиеУчЛесничества=@nameUchLesOld AND Урочище=@UrochOld AND Квартал=@KvartalOld;", plS)

                ' The SET parameters come first and the original-key parameters last, matching the
                ' order of placeholders in the text.
                command.Parameters.Add(New OleDb.OleDbParameter("@nameUchLes", OleDb.OleDbType.Char)).Value = uchLes
                command.Parameters.Add(New OleDb.OleDbParameter("@Uroch", OleDb.OleDbType.Char)).Value = Uro
                command.Parameters.Add(New OleDb.OleDbParameter("@Kvartal", OleDb.OleDbType.Char)).Value = kvart
                command.Parameters.Add(New OleDb.OleDbParameter("@Vydel", OleDb.OleDbType.Char)).Value = vyd
                command.Parameters.Add(New OleDb.OleDbParameter("@codeSub", OleDb.OleDbType.Char)).Value = codeSubj
                command.Parameters.Add(New OleDb.OleDbParameter("@codeLes", OleDb.OleDbType.Char)).Value = cdLes
                command.Parameters.Add(New OleDb.OleDbParameter("@codeOZU", OleDb.OleDbType.Char)).Value = cdOZU
                command.Parameters.Add(New OleDb.OleDbParameter("@codeKZ", OleDb.OleDbType.Char)).Value = cdKZ
                command.Parameters.Add(New OleDb.OleDbParameter("@nameUchLesOld", OleDb.OleDbType.Char)).Value = nameUch
                ' Uroch is the property from the constructor, not the local Uro, so the WHERE
                ' clause matches the row as it was before editing.
                command.Parameters.Add(New OleDb.OleDbParameter("@UrochOld", OleDb.OleDbType.Char)).Value = Uroch
                ' Me. is required because the local kvart declared above shadows the property. The
                ' property holds the original quarter value.
                command.Parameters.Add(New OleDb.OleDbParameter("@KvartalOld", OleDb.OleDbType.Char)).Value = Me.kvart

                command.ExecuteNonQuery()

            End If

            ' Called only after the write succeeded, since any earlier throw jumps to the catch.
            mother.updateKZ(nameKZ, cdKZ)

            ' A new list is built with the previous list's scroll position and replaces the
            ' content, so the list is reloaded from the database.
            Dim cnt As New cnt_2_ListOZU(parentMe, cdLes, cdOZU, nmOZU, mother.scrollPosition)
            parentMe.contentCntl.Content = cnt

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns to the same list instance that opened the form, without reloading, so nothing typed
    ''' here is saved.
    ''' </summary>
    Private Sub onBack(sender As Object, e As RoutedEventArgs)
        parentMe.contentCntl.Content = mother
    End Sub

    Private Sub OnKeyDown_Kvartal(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Try
            Dim txtCh As TextBox = CType(sender, TextBox)

            ' Marks the key handled once the trimmed quarter already holds more than nine
            ' characters.
            If Trim(txtCh.Text).Count > 9 Then
                e.Handled = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub

    Private Sub onPreviewTextInput_Kvartal(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        ' Only digits are accepted, and a 0 is refused as the first character, so a quarter cannot
        ' start with zero.
        e.Handled = "0123456789".IndexOf(e.Text) < 0
        Dim cntrl As TextBox = CType(sender, TextBox)

        If cntrl.Text.Length = 0 And e.Text = "0" Then
            e.Handled = True
        End If

        If cntrl.Text.Length > 0 Then
            If (e.Text = "," Or e.Text = "-") And cntrl.Text.Last() = e.Text Then
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Allows digits, commas and hyphens as separators. All rules compare the typed character with
    ''' the last character of the text, not with the caret position.
    ''' </summary>
    Private Sub onPreviewTextInput_Vydel(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)

        Dim cntrl As TextBox = CType(sender, TextBox)

        e.Handled = "0123456789,-".IndexOf(e.Text) < 0

        ' A selection covering all the text counts as empty because typing replaces it. So a
        ' leading 0, comma or hyphen is refused in both cases.
        If (cntrl.Text.Length = 0 Or cntrl.Text.Length = cntrl.SelectedText.Length) And (e.Text = "0" Or e.Text = "," Or e.Text = "-") Then
            e.Handled = True
        End If

        If cntrl.Text.Length > 0 Then
            If (e.Text = "," Or e.Text = "-") And cntrl.Text.Last() = e.Text Then
                e.Handled = True
            End If
        End If

        If cntrl.Text.Length > 0 Then
            ' No two separators in a row: typing "-" after "12," is refused.
            If (e.Text = "," Or e.Text = "-") And (cntrl.Text.Last() = "," Or cntrl.Text.Last() = "-") Then
                e.Handled = True
            End If
        End If

        If cntrl.Text.Length > 0 Then
            ' A 0 cannot start a number after a separator: typing "0" after "12," is refused.
            If e.Text = "0" And (cntrl.Text.Last() = "," Or cntrl.Text.Last() = "-") Then
                e.Handled = True
            End If
        End If

    End Sub

    Private Sub OnKeyDown_Vydel(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Try
            Dim txtCh As TextBox = CType(sender, TextBox)

            ' The same length guard as for the quarter, with a limit of 25000 characters.
            If Trim(txtCh.Text).Count > 25000 Then
                e.Handled = True
            End If

            Console.WriteLine(txtCh.Text.Count)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub

    Private Sub OnKeyDown_Plotage(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Try
            Dim tb As TextBox = CType(sender, TextBox)

            Dim cont As String = tb.Text

            Dim str1 As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            If str1 = "." Then
                cont = cont.Replace(",", ".")
            Else
                cont = cont.Replace(".", ",")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub

    Private Sub onPreviewTextInput_Plottage(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        ' Only digits and the comma reach the area box. onSave converts the comma to the culture
        ' separator before parsing.
        e.Handled = "0123456789,".IndexOf(e.Text) < 0
    End Sub

    Private Sub OnKeyDown_Uroch(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Try
            Dim txtCh As TextBox = CType(sender, TextBox)
            Console.WriteLine(e.Key)
            ' True when the active keyboard layout is Russian. The bracket-key rule below depends
            ' on it.
            Dim rus As Boolean = System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage.TextInfo.CultureName = "ru-RU"

            ' On the Russian layout, Key.N types "т", so completing "не" into "нет", the
            ' placeholder onSave stores for an empty tract, clears the box instead.
            If Trim(txtCh.Text) = "не" And e.Key = Key.N Then
                e.Handled = True
                txtCh.Text = ""
            ElseIf (e.Key = Key.Oem4 Or e.Key = Key.Oem6) And Not rus Then
                e.Handled = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Space is blocked in PreviewKeyDown because in a WPF TextBox a space does not raise
    ''' PreviewTextInput, so the character filters above never see it.
    ''' </summary>
    Private Sub onPreviewKeyDownText(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Space Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The same space block, attached in code to the quarter, sections and area boxes.
    ''' </summary>
    Private Sub txt_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtKvartal.PreviewKeyDown, txtVydel.PreviewKeyDown, txtPlot.PreviewKeyDown
        If e.Key = Key.Space Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A box whose text parses to zero, such as "0" or "0,00", is cleared on focus so the user
    ''' types over it.
    ''' </summary>
    Private Sub onGotFocusTxt(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim txtCh As TextBox = CType(sender, TextBox)
        Dim value As Decimal
        If Decimal.TryParse(txtCh.Text, value) AndAlso value = 0 Then
            txtCh.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' An empty box gets "0" back when focus leaves, so a cleared field still shows a number.
    ''' </summary>
    Private Sub onLostFocusTxt(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim txtCh As TextBox = CType(sender, TextBox)
        If txtCh.Text = "" Then
            txtCh.Text = "0"
        End If
    End Sub

End Class
