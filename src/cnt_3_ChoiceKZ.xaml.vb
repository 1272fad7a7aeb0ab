' A WPF screen for picking a land category (КЗ) for one ОЗУ of one forestry and saving that
' choice. The constructor fills cmbKZ with the categories from Сп_КатегорииЗемель that have no row
' yet in Данные_6ГЛР_3_Местоположение for this subject, forestry and ОЗУ. onSave either inserts a
' new row into Данные_6ГЛР_2_ЦНЛесов or updates the category of the row identified by cdKZ. It
' then replaces parentMe.contentCntl.Content with the next screen. Each database step opens the
' shared connect only if it is closed, and closes it again in Finally.
Imports System.Data.OleDb
Imports System.Windows

Public Class cnt_3_ChoiceKZ
    Public Property parentMe As WindowMain
    Public Property cdLes As String
    Public Property mother As cnt_2_ListOZU
    Public Property cdOZU As String
    Public Property nmOZU As String
    Public Property cdKZ As String
    Public Property nameKZ As String
    'списки и коллекции
    Dim dt As DataTable 'таблица
    ' строки
    Dim strQuery As String = "SELECT Sp.КодКЗ, Sp.НаименованиеКЗ FROM (SELECT DISTINCT КодКЗ FROM Данные_6ГЛР_3_Местоположение AS D6 WHERE КодСубъектаРФ=? AND КодЛесничества=? AND КодОЗУ=?)  AS CdKZ RIGHT JOIN Сп_КатегорииЗемель AS Sp ON CdKZ.КодКЗ = Sp.КодКЗ WHERE (((CdKZ.КодКЗ) Is Null)) ORDER BY Sp.КодСорт;"


    ' пустой код КЗ - добавление новой записи, если есть - означает, что запись была уже создана
    Public Sub New(ByVal __parentMe As WindowMain, ByVal __mother As cnt_2_ListOZU, ByVal _codeLes As String, ByVal _codeOZU As String, ByVal _nameOZU As String, Optional ByVal _codeKZ As String = "")
        'инициализация таблицы данных
        Try
            InitializeComponent()
            cdLes = _codeLes
            cdOZU = _codeOZU
            nmOZU = _nameOZU
            cdKZ = _codeKZ
            mother = __mother
            parentMe = __parentMe
            statbarNameLes.Text = parentMe.tmpnmLes
            statbarNameOZU.Text = nmOZU
            If connect.State <> ConnectionState.Open Then
                connect.Open()
            End If

            ' The RIGHT JOIN with the "Is Null" filter keeps only the categories absent from the
            ' subquery. The result is ordered by КодСорт.
            Dim CommandOleDb As OleDbCommand = New OleDbCommand(strQuery, connect)
            ' OleDb binds parameters by position, so these values must follow the order of the ?
            ' marks: subject, forestry, ОЗУ.
            AddParameters(CommandOleDb, codeSubj, cdLes, cdOZU)
            Dim da = New OleDbDataAdapter(CommandOleDb)
            dt = New DataTable("tmpKZ")
            da.Fill(dt)
            cmbKZ.DataContext = dt.DefaultView
            ' Selects the first remaining category. If every category is already used, the table
            ' is empty and nothing gets selected.
            cmbKZ.SelectedIndex = 0

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")

        Finally
            If connect.State = ConnectionState.Open Then
                connect.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each value is joined with "" so it is sent as text, and Nothing becomes an empty string. The
    ''' name "?" is ignored, because only the order of the calls matters.
    ''' </summary>
    Private Sub AddParameters(ByVal command As OleDbCommand, ByVal ParamArray values() As Object)
        For Each value As Object In values
            command.Parameters.AddWithValue("?", "" & value)
        Next
    End Sub

    Private Sub onSave(sender As Object, e As RoutedEventArgs)
        Dim strInsert = "INSERT INTO Данные_6ГЛР_2_ЦНЛесов VALUES (?, ?, ?, ?, '')"
        Dim strUpDate = "UPDATE Данные_6ГЛР_2_ЦНЛесов SET КодКЗ =? WHERE КодСубъектаРФ=? AND КодЛесничества=? AND КодОЗУ =? AND КодКЗ=?"
        Dim strFind = "SELECT COUNT(*) FROM Данные_6ГЛР_2_ЦНЛесов WHERE КодСубъектаРФ=? AND КодЛесничества=? AND КодОЗУ=? AND КодКЗ=?"
        Dim strTemp As String = ""
        Dim parValues As Object() = {}
        Dim CommandOleDb As OleDbCommand


        ' Column 0 is КодКЗ and column 1 is НаименованиеКЗ, in the order strQuery selects them.
        ' With no category left in the combo both stay Nothing.
        Dim tmpCodeKZ As String = cmbKZ.SelectedItem?(0).ToString
        Dim tmpNameKZ As String = cmbKZ.SelectedItem?(1).ToString


        Try

            If connect.State <> ConnectionState.Open Then
                connect.Open()
            End If

            ' VB compares Nothing as equal to "", so with an empty combo the whole save is
            ' skipped.
            If tmpCodeKZ <> "" Then
                'проверка есть ли такая запись - если нет, делаем INSERT если есть статус update
                If cdKZ = "" Then
                    ' Only a new record (empty cdKZ) is checked for a duplicate with the same four
                    ' key values.
                    CommandOleDb = New OleDbCommand(strFind, connect)
                    AddParameters(CommandOleDb, codeSubj, cdLes, cdOZU, tmpCodeKZ)
                    If CommandOleDb.ExecuteScalar > 0 Then
                        MsgBox("У данного ОЗУ уже есть такая категория земель", MsgBoxStyle.Information, "Нельзя добавить")
                        ' Exit Sub inside Try still runs Finally, so the connection gets closed.
                        Exit Sub
                    Else
                        strTemp = strInsert
                        ' These four values fill the first four columns; the fifth column is given
                        ' the literal ''.
                        parValues = {codeSubj, cdLes, cdOZU, tmpCodeKZ}
                    End If
                Else
                    strTemp = strUpDate
                    ' The new code comes first for SET, then the four WHERE keys, which use the
                    ' old cdKZ.
                    parValues = {tmpCodeKZ, codeSubj, cdLes, cdOZU, cdKZ}
                End If


                CommandOleDb = New OleDbCommand(strTemp, connect)
                ' An Object() passed to a ParamArray parameter becomes the value list itself, so
                ' parValues is not wrapped as one single value.
                AddParameters(CommandOleDb, parValues)
                CommandOleDb.ExecuteNonQuery()
                If cdKZ = "" Then 'новая запись
                    ' After an insert the code goes on to the location screen, passing the chosen
                    ' code and name plus empty strings and 0D.
                    Dim cnt As New cnt_4_Location(parentMe, mother, cdLes, cdOZU, nmOZU, cmbKZ.SelectedItem(0).ToString, tmpNameKZ, "", "", "", "", 0D)
                    parentMe.contentCntl.Content = cnt
                Else 'существующая запись
                    ' After an update the code returns to the ОЗУ list at scroll position 0.
                    Dim cnt As New cnt_2_ListOZU(parentMe, cdLes, cdOZU, nmOZU, 0)
                    parentMe.contentCntl.Content = cnt
                End If

            End If
        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")

        Finally
            If connect.State = ConnectionState.Open Then
                connect.Close()
            End If
        End Try

    End Sub

    Private Sub onBack(sender As Object, e As RoutedEventArgs)
        ' Returns without saving and restores the list's earlier scroll position from mother.
        Dim cnt As New cnt_2_ListOZU(parentMe, cdLes, cdOZU, nmOZU, mother.scrollPosition)
        parentMe.contentCntl.Content = cnt
    End Sub
End Class
