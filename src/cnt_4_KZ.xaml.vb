' A WPF control that lists the location rows of Данные_6ГЛР_3_Местоположение for one KZ code,
' filtered by Settings.codeSubj, cdLes and cdOZU, in dtGrid. It also routes the user to the other
' screens by replacing parentMe.contentCntl.Content. Row double-click and the add button open
' cnt_4_Location, and edit opens cnt_3_ChoiceKZ. Deleting the KZ returns to a rebuilt
' cnt_2_ListOZU. Every database action opens the shared Settings.connect if it is closed and
' closes it in Finally, so no method leaves it open.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class cnt_4_KZ
    Property parentMe As WindowMain
    Property mother As cnt_2_ListOZU
    Property cdLes As String
    Property nameKZ As String
    Property cdKZ As String
    Property cdOZU As String
    Property nmOZU As String

    Property dt As DataTable

    ''' <summary>
    ''' The Id column joins three fields with "[sp]" so a row button can carry them as one value,
    ''' e.g. "A[sp]B[sp]12". The four "?" placeholders must be filled in the order subject,
    ''' forestry, OZU, KZ.
    ''' </summary>
    Dim strQueryMain As String = "SELECT НаименованиеУчЛесничества, Урочище, Квартал, Выделы, Площадь, [НаименованиеУчЛесничества]+'[sp]'+[Урочище]+'[sp]'+[Квартал] AS Id FROM Данные_6ГЛР_3_Местоположение WHERE КодСубъектаРФ = ? AND КодЛесничества = ? AND КодОЗУ = ? AND КодКЗ=?;"
    Dim strQueryDel As String = "DELETE FROM Данные_6ГЛР_3_Местоположение WHERE КодСубъектаРФ = ? AND КодЛесничества = ? AND КодОЗУ = ? AND КодКЗ=? AND НаименованиеУчЛесничества = ? AND Урочище = ? AND Квартал = ?;"
    Dim strQueryDelKZ As String = "DELETE * FROM Данные_6ГЛР_2_ЦНЛесов WHERE КодСубъектаРФ = ? AND КодЛесничества = ? AND КодОЗУ = ? AND КодКЗ=?"

    ''' <summary>
    ''' The wait cursor covers the initial load and is cleared in Finally even when loading throws.
    ''' </summary>
    Sub New(__parentMe As WindowMain, __mother As cnt_2_ListOZU, cdLes_ As String, Optional nameKZ_ As String = "", Optional cdKZ_ As String = "", Optional cdOZU_ As String = "", Optional _nmOZU As String = "")

        InitializeComponent()
        Mouse.OverrideCursor = Cursors.Wait

        textKZ.Text = nameKZ_

        nameKZ = nameKZ_
        cdKZ = cdKZ_
        cdOZU = cdOZU_
        cdLes = cdLes_
        nmOZU = _nmOZU

        mother = __mother
        parentMe = __parentMe
        Try

            ' Only subject codes "61" and "18" get their own header for the second column; any
            ' other code gets "Урочище".
            dtGrid.Columns(1).Header = IIf(Settings.codeSubj = "61", "Часть уч. лесн-ва/Урочище", IIf(Settings.codeSubj = "18", "Урочище/Букв. индекс кв.", "Урочище"))

            updateData()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' OleDb binds "?" placeholders by position, not by name, so callers must pass values in
    ''' placeholder order. A Nothing value is sent as an empty string.
    ''' </summary>
    Private Function createCommand(query As String, ParamArray values() As String) As OleDb.OleDbCommand
        Dim comm As New OleDb.OleDbCommand(query, Settings.connect)
        For Each value As String In values
            comm.Parameters.AddWithValue("?", If(value, ""))
        Next
        Return comm
    End Function

    ''' <summary>
    ''' Builds a fresh DataTable on each call and rebinds the grid, so calling it after a delete
    ''' shows the current rows.
    ''' </summary>
    Private Sub updateData()
        Try
            If Settings.connect.State <> ConnectionState.Open Then Settings.connect.Open()

            dt = New DataTable("Data")

            Dim comm As OleDb.OleDbCommand = createCommand(strQueryMain, Settings.codeSubj, cdLes, cdOZU, cdKZ)
            Dim adapter As New OleDb.OleDbDataAdapter(comm)

            adapter.Fill(dt)

            dtGrid.DataContext = dt.DefaultView
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            If Settings.connect.State = ConnectionState.Open Then Settings.connect.Close()
        End Try
    End Sub

    Private Sub onEdit(sender As Object, e As RoutedEventArgs)
        Dim cnt As New cnt_3_ChoiceKZ(parentMe, mother, cdLes, cdOZU, nmOZU, cdKZ)
        parentMe.contentCntl.Content = cnt
    End Sub

    Private Sub onAdd(sender As Object, e As RoutedEventArgs)
        ' Empty texts and an area of zero open the location editor for a new entry.
        Dim cnt As New cnt_4_Location(parentMe, mother, cdLes, cdOZU, nmOZU, cdKZ, nameKZ, "", "", "", "", Decimal.Zero)
        parentMe.contentCntl.Content = cnt
    End Sub

    Private Sub butDelete_Click(sender As Object, e As RoutedEventArgs)
        Try
            If MessageBox.Show("Удалить это местоположени?", "Удаление", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                If Settings.connect.State <> ConnectionState.Open Then Settings.connect.Open()

                ' CommandParameter is expected to hold the row's Id string built by strQueryMain.
                Dim obj = DirectCast(sender, Button).CommandParameter
                Dim data As String = CStr(obj)
                Dim separator As String() = {"[sp]"}
                Dim result As String() = data.Split(separator, StringSplitOptions.None)
                ' Only an Id that splits into exactly three parts is deleted. If a field itself
                ' contained "[sp]", the count would differ and nothing would happen.
                If result.Count = 3 Then
                    Dim lis = result(0)
                    Dim uroch = result(1)
                    Dim kvar = result(2)

                    Dim comm As OleDb.OleDbCommand = createCommand(strQueryDel, Settings.codeSubj, cdLes, cdOZU, cdKZ, lis, uroch, kvar)

                    comm.ExecuteNonQuery()
                    ' The grid is refreshed while the connection is still open; updateData then
                    ' closes it, so the Finally below finds it closed.
                    updateData()

                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            If Settings.connect.State = ConnectionState.Open Then Settings.connect.Close()
        End Try
    End Sub

#Region "EvtDButCLck_Row"
    Private Sub Row_DoubleClick(sender As Object, e As MouseButtonEventArgs)
        Try
            ' A SelectedIndex of -1 means no row is selected.
            Dim ind = dtGrid.SelectedIndex
            If ind = -1 Then Exit Sub

            ' The values come from the detail text boxes, not from dt.
            Dim uchLes As String = txt_Uchles.Text.ToString
            Dim uroch As String = txt_Uroch.Text.ToString
            Dim kvar As String = txt_Kvartal.Text.ToString
            Dim vydel As String = txt_Vydel.Text.ToString
            Dim plot As Decimal = 0.0
            Dim plotStr As String = txt_Plottage.Text.ToString
            ' This rewrites the area to the current culture's decimal separator. In a "," culture,
            ' "1.5" becomes "1,5" and parses as 1.5. If parsing fails, plot stays 0.
            Dim dbs As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            If dbs = "." Then
                plotStr = plotStr.Replace(",", ".")
            Else
                plotStr = plotStr.Replace(".", ",")
            End If
            Decimal.TryParse(plotStr, plot)

            ' The editor opens only when both uchLes and kvar are non-empty.
            If uchLes <> "" And kvar <> "" Then
                Dim cnt As New cnt_4_Location(parentMe, mother, cdLes, cdOZU, nmOZU, cdKZ, nameKZ, uchLes, uroch, kvar, vydel, plot)
                parentMe.contentCntl.Content = cnt
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub
#End Region

    Sub Button_OnMouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Cursor = Cursors.Hand
    End Sub

    Sub Button_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Cursor = Cursors.Arrow
    End Sub

#Region "Удаление КЗ"
    Private Sub onDeleteKZ(sender As Object, e As RoutedEventArgs)
        Try
            If MessageBox.Show("Удалить эту категорию земель?", "Удаление", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                If Settings.connect.State <> ConnectionState.Open Then Settings.connect.Open()
                Mouse.OverrideCursor = Cursors.Wait

                ' Deletes every row in Данные_6ГЛР_2_ЦНЛесов that matches the four codes.
                Dim comm As OleDb.OleDbCommand = createCommand(strQueryDelKZ, Settings.codeSubj, cdLes, cdOZU, cdKZ)
                comm.ExecuteNonQuery()

                ' The list view is recreated rather than reused, and mother.scrollPosition is
                ' passed so the list reopens at the same scroll position.
                Dim cnt As New cnt_2_ListOZU(parentMe, cdLes, cdOZU, nmOZU, mother.scrollPosition)
                parentMe.contentCntl.Content = cnt

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            If Settings.connect.State = ConnectionState.Open Then Settings.connect.Close()
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub
#End Region

    Sub updateKZ(kvart_ As String)
        Try
            Dim ll As Integer = -1
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub
End Class
