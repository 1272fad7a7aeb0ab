Public Class cnt_1_Reports

    Private Sub Button1_Click(sender As Object, e As Windows.RoutedEventArgs) Handles Button1.Click
        ' The Tag value (0 to 2) selects the folder to open. A non-empty result is treated as error
        ' text and shown to the user.
        Dim s As String = n_OpenFolder(sender.Tag)
        If s <> "" Then MsgBox(s, MsgBoxStyle.Exclamation, "Ошибки")
    End Sub

    Public Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
    End Sub

    Private Sub Button2_Click(sender As Object, e As Windows.RoutedEventArgs) Handles Button2.Click
        Dim s As String = n_OpenFolder(sender.Tag)
        If s <> "" Then MsgBox(s, MsgBoxStyle.Exclamation, "Ошибки")
    End Sub

    Private Sub Button3_Click(sender As Object, e As Windows.RoutedEventArgs) Handles Button3.Click
        Dim s As String = n_OpenFolder(sender.Tag)
        If s <> "" Then MsgBox(s, MsgBoxStyle.Exclamation, "Ошибки")
    End Sub
End Class
