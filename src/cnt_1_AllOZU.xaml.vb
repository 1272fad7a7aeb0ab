' Lists, for one chosen forestry, the land-use units (ОЗУ) with their land categories and
' per-district summed areas; lets the user delete a unit or open another control to view or add
' one. The constructor fills the forestry combo box and selects its first row, which raises
' SelectionChanged; that handler stores the forestry on the parent window and calls updateData,
' which queries the database and binds a three-level OZU → KZ → ULes tree to the grid. Delete and
' double-click take the current unit from the txt_codeOZU and txt_nameOZU text boxes. Each method
' opens the shared connection only if it is closed and closes it in Finally.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Public Class cnt_1_AllOZU
    Dim _parentMe As WindowMain

    Public Property parentMe() As WindowMain
        Get
            Return _parentMe
        End Get
        Set(ByVal value As WindowMain)
            _parentMe = value
        End Set
    End Property

    ''' <summary>
    ''' Takes a single positional parameter, the forestry code. It returns one row per unit,
    ''' category and district, with Площадь summed into СумПлощадь.
    ''' </summary>
    Dim strQueryMain As String = "SELECT D3.КодОЗУ, D3.КодКЗ, Сл_ОЗУ.НаименованиеОЗУ, SpZ.НаименованиеКЗ, " & _
                                 "D3.НаименованиеУчЛесничества, Sum(D3.Площадь) AS СумПлощадь " & _
                                 "FROM Сл_ОЗУ INNER JOIN(Данные_6ГЛР_3_Местоположение AS D3 INNER JOIN Сп_КатегорииЗемель AS SpZ ON " & _
                                 "D3.КодКЗ = SpZ.КодКЗ) ON Сл_ОЗУ.КодОЗУ = D3.КодОЗУ WHERE  " & _
                                 "D3.КодЛесничества=? GROUP BY D3.КодОЗУ, D3.КодКЗ, Сл_ОЗУ.НаименованиеОЗУ, SpZ.НаименованиеКЗ, " & _
                                 "D3.НаименованиеУчЛесничества order by  " & _
                                 " Сл_ОЗУ.НаименованиеОЗУ, SpZ.НаименованиеКЗ, D3.НаименованиеУчЛесничества;"
    ''' <summary>
    ''' OleDb parameters are positional, so the three AddWithValue calls in onDelete must follow
    ''' this order: subject, forestry, unit.
    ''' </summary>
    Dim strQueryDel As String = "DELETE * FROM Данные_6ГЛР_1_ОЗУ WHERE " & _
                                "КодСубъектаРФ=? AND КодЛесничества=? AND КодОЗУ=?"

    Dim dt As New DataTable
    Dim lstOZU As System.Collections.ObjectModel.ObservableCollection(Of OZU)

    Public Sub New(__parentMe As WindowMain)
        ' When codeLesn is "*", only the subject condition is kept, so the combo box lists every
        ' forestry of the subject.
        Dim strFilter As String = "КодСубъектаРФ='{0}'" + IIf(codeLesn <> "*", "AND КодЛесничества='{1}'", "")
        InitializeComponent()
        parentMe = __parentMe
        Try
            ' CopyToDataTable throws when no forestry matches; the Catch then shows the message,
            ' and the combo box is left unbound.
            dt = ds.Tables("Словарь_Лесничеств").Select(String.Format(strFilter, codeSubj, codeLesn)).CopyToDataTable
            cmbLes.DataContext = dt.DefaultView
            ' Removes the ОЗУ left without any location; updateData closes the connection it leaves.
            m_УдалитьПустышки()
            ' Selecting index 0 raises cmbLes_SelectionChanged, which is what loads the grid for
            ' the first time.
            cmbLes.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        End Try
    End Sub
    
    Private Sub butAddOZU_Click(sender As Object, e As RoutedEventArgs)
      
    End Sub

    Private Sub cmbLes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbLes.SelectionChanged
        ' SelectedItem is a row view; columns 1 and 2 are read by position as the forestry code
        ' and name.
        Console.WriteLine(cmbLes.SelectedItem(1))
        parentMe.tmpcdLes = cmbLes.SelectedItem(1)
        parentMe.tmpnmLes = cmbLes.SelectedItem(2)

        updateData(cmbLes.SelectedItem(1))
    End Sub

    Private Sub updateData(cdL As String)
        Try
            If connect.State <> ConnectionState.Open Then
                connect.Open()
            End If

            Dim command As New System.Data.OleDb.OleDbCommand(strQueryMain, connect)
            ' A null code is sent as an empty string, which yields an empty grid rather than an
            ' error.
            command.Parameters.AddWithValue("?", If(cdL, ""))
            Dim da As New OleDbDataAdapter(command)
            dt = New DataTable("tmpM")
            da.Fill(dt)

            ' Each level rescans all of dt, filtering by the keys of the level above. For example,
            ' rows (01,A,d1,5), (01,A,d2,3) and (01,B,d1,2) become one OZU: category A holds d1=5
            ' and d2=3, and category B holds d1=2. Because pltg is part of the district key, two
            ' sums under the same district name stay as separate entries.
            Dim res = From row In dt
                Group By cdOZU = row.Field(Of String)("КодОЗУ"), nameOZU = row.Field(Of String)("НаименованиеОЗУ") Into g = Group
              Select New OZU With {.nameOZU = nameOZU,
                                   .cdOZU = cdOZU,
                                   .kzs = ( _
                                    From rw In dt Where rw.Field(Of String)("КодОЗУ") = cdOZU
                                    Group By nameKZ = rw.Field(Of String)("НаименованиеКЗ"), cdKZ = rw.Field(Of String)("КодКЗ") Into kzGroup = Group
                                    Select New KZ With {
                                        .nameKZ = nameKZ,
                                        .cdKZ = cdKZ,
                                        .uls = (From r3 In dt Where r3.Field(Of String)("КодОЗУ") = cdOZU And r3.Field(Of String)("КодКЗ") = cdKZ
                                            Group By nameUl = r3.Field(Of String)("НаименованиеУчЛесничества"), pltg = r3.Field(Of Decimal)("СумПлощадь") Into ulGroup = Group
                                            Select New ULes With {.nameULes = nameUl,
                                                                  .plottage = pltg
                                            }).ToList
                                       }).ToList
                                   }

            ' A new collection replaces the DataContext on every load, so the grid always shows
            ' the latest query.
            dtGridMain.DataContext = New System.Collections.ObjectModel.ObservableCollection(Of OZU)(res.ToList)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        Finally
            If connect.State = ConnectionState.Open Then
                connect.Close()
            End If
        End Try

    End Sub

    Private Sub onDelete(sender As Object, e As RoutedEventArgs)
        Try
            Dim mesResult = MessageBox.Show("Удалить это ОЗУ?", "Удаление", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If mesResult = Windows.MessageBoxResult.Yes Then
                If connect.State <> ConnectionState.Open Then
                    connect.Open()
                End If

                ' The unit code comes from the text box, not from the grid's selected item.
                Dim codeOzu As String = txt_codeOZU.Text.ToString
                Dim command As New System.Data.OleDb.OleDbCommand(strQueryDel, connect)
                command.Parameters.AddWithValue("?", If(codeSubj, ""))
                command.Parameters.AddWithValue("?", cmbLes.SelectedItem(1))
                command.Parameters.AddWithValue("?", codeOzu)
                command.ExecuteNonQuery()
                ' Reloading closes the connection in updateData's Finally, so the Finally below
                ' usually finds it already closed.
                updateData(cmbLes.SelectedItem(1))

            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        Finally
            If connect.State = ConnectionState.Open Then
                connect.Close()
            End If
        End Try
    End Sub

    Private Sub Row_DoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
            Dim selRow As Integer = dtGridMain.SelectedIndex
            If selRow = -1 Then
                ' Exit Try still runs Finally, so the wait cursor is cleared even when no row is
                ' selected.
                Exit Try
            End If

            Dim cdOZU As String = txt_codeOZU.Text.ToString
            Dim nmOZU As String = txt_nameOZU.Text.ToString
            ' Navigation happens only when both the code and the name are non-empty; otherwise the
            ' double-click does nothing.
            If cdOZU <> "" And nmOZU <> "" Then
                Dim cnt As New cnt_2_ListOZU(parentMe, cmbLes.SelectedItem(1).ToString, cdOZU, nmOZU, 0)
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                parentMe.contentCntl.Content = cnt
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Public Sub Button_OnMouseEnter(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.Hand
    End Sub

    Public Sub Button_MouseLeave(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.Arrow
    End Sub

    Private Sub onAddOZU(sender As Object, e As RoutedEventArgs)
        ' The two empty strings start the choice control with no unit preselected.
        Dim cntCVozu As New cnt_2_ChoiceOZU(parentMe, cmbLes.SelectedItem(1).ToString, "", "")
        parentMe.contentCntl.Content = cntCVozu
    End Sub

End Class
