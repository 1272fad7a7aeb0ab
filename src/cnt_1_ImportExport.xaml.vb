' Lets the user build a transfer archive, import received data and open the folders for both,
' while listing forestries with their count of OZU records. The constructor sets the two path
' labels, hides the import progress bar and fills the list through loadData. After an import,
' loadData runs again so the counts reflect the new data, and then L_Reports.ПроверитьУчЛесн is
' called.
Imports System.Data.OleDb
Imports System.Windows.Input

Public Class cnt_1_ImportExport
    ''' <summary>
    ''' Counts OZU codes per subject and forestry, keeps only subjects present in Вход, and builds
    ''' the display text; Str adds a leading space to positive numbers, so a count of 3 shows as
    ''' "(кол-во ОЗУ:  3)".
    ''' </summary>
    Dim queryLes As String = "SELECT D1.КодЛесничества, [Sl].[НаименованиеЛесничества]+' (кол-во ОЗУ: '+Str([D1].[Cnt])+')' AS Nm FROM Словарь_Лесничеств AS Sl INNER JOIN (Вход AS En INNER JOIN (SELECT КодСубъектаРФ, КодЛесничества, Count(КодОЗУ) AS Cnt FROM Данные_6ГЛР_1_ОЗУ GROUP BY КодСубъектаРФ, КодЛесничества)  AS D1 ON En.КодСубъектаРФ = D1.КодСубъектаРФ) ON (Sl.КодСубъектаРФ = D1.КодСубъектаРФ) AND (Sl.КодЛесничества = D1.КодЛесничества);"
    Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().

        expPath.Text = "\АрхивыДляПересылки"
        impPath.Text = "\Загрузка"
        progressImport.Visibility = Windows.Visibility.Hidden

        loadData()
    End Sub


    Private Sub OpenFolder(sender As Object, e As Windows.RoutedEventArgs) Handles expOpen.Click, impOpen.Click
        Dim s As Windows.Controls.Button
        s = sender
        ' Any button whose name lacks "exp" opens the import folder.
        If s.Name.Contains("exp") = True Then
            Process.Start(Settings.pathАрхивыДляПересылки)
        Else
            Process.Start(Settings.pathЗагрузки)
        End If
    End Sub

    Private Sub expLoad_Click(sender As Object, e As Windows.RoutedEventArgs) Handles expLoad.Click
        Call Functions_M.СоздатьПересФайл(Settings.nameSubj, Settings.nameLesn)
    End Sub

    Private Sub impLoad_Click(sender As Object, e As Windows.RoutedEventArgs)
        Mouse.OverrideCursor = Cursors.Wait
        Call Functions_M.Импорт(checkboxLoadAll.IsChecked)
        Call loadData()
        Call L_Reports.ПроверитьУчЛесн()
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub loadData()
        Try
            ' The shared connection is opened only when needed and closed in Finally, so it is
            ' left closed for other code.
            If Settings.connect.State <> ConnectionState.Open Then Settings.connect.Open()
            Dim cmd2 As New OleDbCommand(queryLes, Settings.connect)
            Dim datapr2 As New OleDbDataAdapter(cmd2)
            Dim DT2 As New DataTable("tmpM")
            datapr2.Fill(DT2)
            listboxLesn.ItemsSource = DT2.AsDataView

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            If Settings.connect.State = ConnectionState.Open Then Settings.connect.Close()
        End Try
    End Sub

End Class
