' Shows a grid of total Площадь per OZU name, loaded once when the control is created. The inner
' join omits OZU names that have no location rows. On failure a message box reports the error, and
' the grid is left without data.
Imports System.Data.OleDb
Public Class cnt_1_ReviewOZU
    Dim QUERY As String = "SELECT OZU.НаименованиеОЗУ, Sum(D6.Площадь) AS СумПлощадь FROM Сл_ОЗУ As OZU INNER JOIN Данные_6ГЛР_3_Местоположение As D6 ON OZU.КодОЗУ = D6.КодОЗУ GROUP BY OZU.НаименованиеОЗУ;"
    Dim DT As DataTable
    Public Sub New()
        Try
            ' Этот вызов является обязательным для конструктора.
            InitializeComponent()

            ' Добавьте все инициализирующие действия после вызова InitializeComponent().
            If Settings.connect.State <> ConnectionState.Open Then Settings.connect.Open()
            Dim cmd As New OleDbCommand(QUERY, Settings.connect)
            Dim datapr As New OleDbDataAdapter(cmd)
            DT = New DataTable("tmpM")

            datapr.Fill(DT)
            dtGrid.DataContext = DT.DefaultView
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            If Settings.connect.State = ConnectionState.Open Then Settings.connect.Close()
        End Try
    End Sub
End Class
