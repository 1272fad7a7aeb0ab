' Settings dialog that binds year, subject, forestry and sub-forestry combo boxes to dictionary
' tables in the shared ds. Choosing a subject filters the forestries, and choosing a forestry
' filters the sub-forestries, so a selection cascades down the chain. Saving asks for
' confirmation, calls m_ClearAllData, replaces the row in Вход with the chosen values and then
' calls m_ВзятьВходныеДанные. All of this runs on the shared connection, which the dialog opens
' and then closes again.
Imports System.Data.DataTableExtensions
Imports System.Data.OleDb
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls

Public Class Window_Settings
    Public Sub New()
        Try
            Title = appTitle & " " & appVersison
            InitializeComponent()

            ' And evaluates all three checks. Setup runs only when the year, subject and
            ' all-forestries tables exist; the sub-forestry table is not required, so its combo
            ' box may stay unbound.
            If ds.Tables.Contains("Словарь_СубъектовРФ") And
               ds.Tables.Contains("Словарь_ЛесничествВсе") And
               ds.Tables.Contains("Сл_Год") Then
                If ds.Tables.Contains("Сл_Год") Then
                    CmbYear.DataContext = ds.Tables("Сл_Год").DefaultView
                End If
                CmbYear.SelectedIndex = 0
                If ds.Tables.Contains("Словарь_СубъектовРФ") Then
                    CmbSubj.DataContext = ds.Tables("Словарь_СубъектовРФ").DefaultView
                End If
                ' Setting the index raises CmbSubj_SelectionChanged, which filters forestries and
                ' then sub-forestries. The full lists below are bound only where it bound none.
                CmbSubj.SelectedIndex = 0
                If ds.Tables.Contains("Словарь_ЛесничествВсе") And CmbLesn.DataContext Is Nothing Then
                    CmbLesn.DataContext = ds.Tables("Словарь_ЛесничествВсе").DefaultView
                End If
                CmbLesn.SelectedIndex = 0

                If ds.Tables.Contains("Словарь_УчастковыхЛесничествВсе") And CmbUchLesn.DataContext Is Nothing Then
                    CmbUchLesn.DataContext = ds.Tables("Словарь_УчастковыхЛесничествВсе").DefaultView
                End If
                CmbUchLesn.SelectedIndex = 0

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Column 0 of the selected subject row is its code. Subject 10 gives the filter
    ''' КодСубъектаРФ='10', and the matching rows are copied into a fresh table bound to CmbLesn.
    ''' CopyToDataTable throws when no row matches.
    ''' </summary>
    Private Sub CmbSubj_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbSubj.SelectionChanged
        Console.WriteLine(CmbSubj.SelectedItem(0))
        Dim dtLesn As DataTable
        dtLesn = ds.Tables("Словарь_ЛесничествВсе").Select(String.Format("КодСубъектаРФ='{0}'", CmbSubj.SelectedItem(0).ToString())).CopyToDataTable
        CmbLesn.DataContext = dtLesn.DefaultView
        CmbLesn.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The guard skips the case where the list holds no selection. Column 1 of a forestry row is
    ''' its code, so subject 10 with forestry '*' filters on КодСубъектаРФ='10' AND
    ''' КодЛесничества='*'.
    ''' </summary>
    Private Sub CmbLesn_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbLesn.SelectionChanged
        If IsNothing(CmbLesn.SelectedItem) = False Then
            Dim dtUchLesn As DataTable
            dtUchLesn = ds.Tables("Словарь_УчастковыхЛесничествВсе").Select(String.Format("КодСубъектаРФ='{0}' AND КодЛесничества='{1}'", CmbSubj.SelectedItem(0).ToString(), CmbLesn.SelectedItem(1).ToString())).CopyToDataTable
            CmbUchLesn.DataContext = dtUchLesn.DefaultView
            CmbUchLesn.SelectedIndex = 0
        Else

        End If
    End Sub


    Private Sub onSave(sender As Object, e As RoutedEventArgs)
        Try
            If MessageBox.Show("Хотите изменить настройки?" & vbNewLine & "Все данные будут удалены.", "Удаление",
                               MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

                If connect.State <> ConnectionState.Open Then
                    connect.Open()
                End If

                Dim command As New OleDbCommand()
                command.Connection = connect

                m_ClearAllData()

                If CmbSubj.SelectedItem(0).ToString() <> "" Then
                    command.CommandText = "DELETE FROM Вход"
                    command.ExecuteNonQuery()
                    ' OLE DB binds ? markers by position and ignores the names, so the values must
                    ' stay in the order year, subject, forestry, then column 2 of the sub-forestry
                    ' row.
                    command.CommandText = "INSERT INTO Вход VALUES (?,?,?,?);"
                    command.Parameters.AddWithValue("@p1", CmbYear.SelectedItem(0).ToString())
                    command.Parameters.AddWithValue("@p2", CmbSubj.SelectedItem(0).ToString())
                    command.Parameters.AddWithValue("@p3", CmbLesn.SelectedItem(1).ToString())
                    command.Parameters.AddWithValue("@p4", CmbUchLesn.SelectedItem(2).ToString())
                    command.ExecuteNonQuery()
                    ' Close does not end this method, so m_ВзятьВходныеДанные still runs after the
                    ' window closes.
                    Close()
                End If

                m_ВзятьВходныеДанные()

            Else
                Close()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            ' Runs on every path, including declining the prompt or an exception.
            If connect.State = ConnectionState.Open Then
                connect.Close()
            End If
        End Try

    End Sub

End Class
