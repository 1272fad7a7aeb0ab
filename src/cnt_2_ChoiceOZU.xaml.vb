' A WPF screen for picking an entry from the Сл_ОЗУ reference list for one district (cdLes) and
' storing it in Данные_6ГЛР_1_ОЗУ. The constructor fills listviewOZU with only those entries the
' district does not have yet. onSave either inserts a new link or replaces an existing code, then
' moves to cnt_2_ListOZU. onBack returns to the all-entries view or to the entry being edited.
' Each database step opens the shared connect connection if needed and closes it in Finally.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls

Class cnt_2_ChoiceOZU

#Region "Переменные"

    Public Property parentMe As WindowMain                  'Главное окно
    Public Property cdLes As String                         'Код лесничества
    Public Property cdOZU As String                         'Код ОЗУ
    Public Property nmOZU As String                         'Наименование ОЗУ

#End Region

    ''' <summary>
    ''' The LEFT JOIN keeps every reference row, and "Is Null" keeps only those with no match for
    ''' this district, so codes already stored are left out. The single ? is the district code.
    ''' </summary>
    Dim strQuery As String = "SELECT Сл_ОЗУ.КодОЗУ, Сл_ОЗУ.НаименованиеОЗУ FROM Сл_ОЗУ LEFT JOIN (SELECT КодОЗУ FROM Данные_6ГЛР_1_ОЗУ WHERE КодЛесничества=?)  AS dt ON Сл_ОЗУ.КодОЗУ = dt.КодОЗУ WHERE dt.КодОЗУ Is Null ORDER BY Сл_ОЗУ.НаименованиеОЗУ;" ' запрос на все ОЗУ минус ОЗУ, добавленные в БД для лесничества
    Dim dt As DataTable ' для заполнения listview
    Public listOZU As ObservableCollection(Of nodeOZU)


#Region "Конструктор"
    ''' <summary>
    '''       Конструктор
    ''' </summary>
    ''' <param name="__parentMe">Главное окно</param>
    ''' <param name="__codeLes">Код лесничества</param>
    ''' <param name="__codeOZU">Код ОЗУ</param>
    ''' <param name="__nameOZU">Наименование ОЗУ</param>
    Public Sub New(ByVal __parentMe As WindowMain, ByVal __codeLes As String, ByVal __codeOZU As String, ByVal __nameOZU As String)
        InitializeComponent()
        Try
            Me.parentMe = __parentMe
            Me.cdLes = __codeLes
            Me.cdOZU = __codeOZU
            Me.nmOZU = __nameOZU

            ' Parsed as (State = Open) = False, so the connection is opened only when it is not
            ' already open.
            If connect.State = ConnectionState.Open = False Then connect.Open()

            Dim command As New OleDbCommand(strQuery, connect)
            ' OleDb binds ? placeholders by position, not by name. ParamText turns Nothing into an
            ' empty string, so the command always gets a value.
            command.Parameters.AddWithValue("?", ParamText(Me.cdLes))
            Dim adapter As New OleDbDataAdapter(command)
            dt = New DataTable("tmpM")
            adapter.Fill(dt)
            Me.listviewOZU.ItemsSource = dt.DefaultView
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation + vbOKOnly, "Error")
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try
    End Sub
#End Region

#Region "Действия"

    ''' <summary>
    ''' Вернуть или сохранить ОЗУ
    ''' </summary>
    Private Sub onSave(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim tmpQuery As String = "INSERT INTO Данные_6ГЛР_1_ОЗУ VALUES (?, ?, ?)"       ' Запрос для новой записи
            Dim tmpQuery1 As String = "UPDATE Данные_6ГЛР_1_ОЗУ SET КодОЗУ = ? WHERE КодСубъектаРФ = ? AND КодЛесничества = ? AND КодОЗУ = ?"     ' Запрос для редактирования записи

            ' This local shadows the class field, so the constructor's query is never overwritten
            ' here.
            Dim strQuery As String = ""
            If connect.State = ConnectionState.Open = False Then connect.Open()
            Dim connectionCom As OleDbCommand
            Dim strCode As String = txtcodeOZU.Text.ToString
            Dim strname As String = txtnameOZU.Text.ToString

            ' An empty code does nothing: no query, no message, and the screen stays as it is.
            If strCode <> "" Then
                ' An empty cdOZU means the screen was opened for a new entry, so a row is
                ' inserted. Otherwise the stored code is replaced. For example, with cdOZU "05"
                ' and a typed "12", the row with code 05 becomes 12.
                If cdOZU = "" Then
                    strQuery = tmpQuery
                    connectionCom = New OleDbCommand(strQuery, connect)
                    ' VALUES has no column list, so these three values must follow the table's
                    ' column order.
                    connectionCom.Parameters.AddWithValue("?", ParamText(codeSubj))
                    connectionCom.Parameters.AddWithValue("?", ParamText(cdLes))
                    connectionCom.Parameters.AddWithValue("?", ParamText(strCode))
                Else
                    strQuery = tmpQuery1
                    connectionCom = New OleDbCommand(strQuery, connect)
                    ' The order matches the placeholders: the new code for SET first, then the
                    ' subject, district and old code for WHERE.
                    connectionCom.Parameters.AddWithValue("?", ParamText(strCode))
                    connectionCom.Parameters.AddWithValue("?", ParamText(codeSubj))
                    connectionCom.Parameters.AddWithValue("?", ParamText(cdLes))
                    connectionCom.Parameters.AddWithValue("?", ParamText(cdOZU))
                End If
                connectionCom.ExecuteNonQuery()

                ' Navigation happens only after ExecuteNonQuery succeeds. If the query throws, the
                ' Catch shows the error and the screen stays.
                Dim choice As New cnt_2_ListOZU(parentMe, cdLes, strCode, strname, 0.0)
                parentMe.contentCntl.Content = choice
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation + vbOKOnly, "Error")
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try
    End Sub

    ''' <summary>
    '''     Возвращение к главному окну
    ''' </summary>
    Private Sub onBack(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles butBack.Click
        Try
            ' Or evaluates both sides. If either the code or the name is empty, there is no single
            ' entry to return to, so the all-entries view is shown.
            If Me.cdOZU = "" Or Me.nmOZU = "" Then
                Dim alloz As cnt_1_AllOZU
                alloz = New cnt_1_AllOZU(parentMe)
                parentMe.contentCntl.Content = alloz
            Else
                Dim listoz As New cnt_2_ListOZU(parentMe, cdLes, cdOZU, nmOZU, 0.0)
                parentMe.contentCntl.Content = listoz
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation + vbOKOnly, "Error")
        End Try
    End Sub

    ''' <summary>
    '''     Значение параметра запроса (Nothing как пустая строка)
    ''' </summary>
    Private Shared Function ParamText(ByVal value As Object) As String
        If value Is Nothing Then Return ""
        Return value.ToString()
    End Function

#End Region

#Region "Легенда"
    Private Sub TreeViewItem_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim selectedItem As TreeViewItem = CType(sender, TreeViewItem)
        ' Shows the header text of the tree node that raised the event.
        MessageBox.Show("Выбран узел: " & selectedItem.Header.ToString())
    End Sub
#End Region

End Class
