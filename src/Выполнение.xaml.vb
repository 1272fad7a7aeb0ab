' Window that clears its subject-name text on creation and can show ViewModel in a message box.
Imports System.Windows

Public Class Выполнение
    Public ViewModel As String
    Public Sub New()
        Try
            InitializeComponent()
            Text_NameSuj.Text = ""
        Catch ex As Exception
        End Try
    End Sub
    Public Sub ShowViewModel()
        MessageBox.Show(ViewModel)
    End Sub
End Class
