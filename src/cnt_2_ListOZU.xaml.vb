' Shows the land-category blocks entered for one OZU within one forestry and navigates between the
' neighbouring pages. The full constructor runs the parameterised strQueryKZ and adds one cnt_4_KZ
' child to panelWithKZ per returned row. It then restores the requested vertical scroll offset.
' ScrollViewer1_ScrollChanged keeps scrollPosition in step with the viewer. The navigation
' handlers swap parentMe.contentCntl.Content to another page built from the same forestry and OZU
' codes. updateKZ lets another page refresh or append a single block without reloading the list.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Class cnt_2_ListOZU

#Region "Param"
    Public Property parentMe As WindowMain
    Public _scrollPosition As Double
    Public Property scrollPosition As Double
        Get
            Return _scrollPosition
        End Get
        Set(value As Double)
            _scrollPosition = value
        End Set
    End Property
    Public Property cdLes As String
    Public Property cdOZU As String
    Public Property nmOZU As String
    ''' <summary>
    ''' Uses a {0} placeholder for the forestry code. It lists sub-OZUs whose КодГлОЗУ is a main
    ''' code with '00' as its 3rd–4th characters, keeping only those with no row in
    ''' Данные_6ГЛР_1_ОЗУ.
    ''' </summary>
    Private strQuery As String = "SELECT OZU.mnCD, OZU.mnNM, OZU.itCD, OZU.itNM, * FROM (SELECT OZU.* FROM Данные_6ГЛР_1_ОЗУ RIGHT JOIN (SELECT mnOZU.mnCD, mnOZU.mnNM, Сл_ОЗУ.КодОЗУ AS itCD, Сл_ОЗУ.НаименованиеОЗУ AS itNM FROM (SELECT DISTINCT КодОЗУ As mnCD, НаименованиеОЗУ As mnNM FROM Сл_ОЗУ WHERE Mid(КодОЗУ,3,2)='00')  AS mnOZU INNER JOIN Сл_ОЗУ ON mnOZU.mnCD = Сл_ОЗУ.КодГлОЗУ WHERE (((Mid([Сл_ОЗУ.КодОЗУ],3,2))<>'00')))  AS OZU ON Данные_6ГЛР_1_ОЗУ.КодОЗУ = OZU.itCD WHERE (((Данные_6ГЛР_1_ОЗУ.КодОЗУ) Is Null)))  AS OZU LEFT JOIN (SELECT КодОЗУ FROM Данные_6ГЛР_1_ОЗУ WHERE КодЛесничества='{0}')  AS Dt ON OZU.itCD = Dt.КодОЗУ WHERE (((Dt.КодОЗУ) Is Null));"
    ''' <summary>
    ''' OleDb binds ? markers by position, not by name, so parameters must be added as subject,
    ''' forestry, OZU.
    ''' </summary>
    Private strQueryKZ As String = "SELECT DISTINCT Sp.НаименованиеКЗ, D6.КодКЗ FROM Данные_6ГЛР_2_ЦНЛесов AS D6 INNER JOIN Сп_КатегорииЗемель AS Sp ON D6.КодКЗ = Sp.КодКЗ WHERE D6.КодСубъектаРФ = ? AND D6.КодЛесничества = ? AND D6.КодОЗУ = ?;"
    Private dt As DataTable
#End Region

    ''' <summary>
    ''' Конструктор
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Конструктор
    ''' </summary>
    ''' <param name="__parentMe">Ссылка на основную форму</param>
    ''' <param name="__codeLes">Код лесничества</param>
    ''' <param name="__codeOZU">Код ОЗУ</param>
    ''' <param name="__nameOZU">Наименование ОЗУ</param>
    ''' <param name="__scrollPosition">Прокрутка ScrollViewer</param>
    Public Sub New(ByVal __parentMe As WindowMain, ByVal __codeLes As String, _
                   ByVal __codeOZU As String, ByVal __nameOZU As String, Optional ByVal __scrollPosition As Double = 0)
        InitializeComponent()
        Try
            Mouse.OverrideCursor = Cursors.Wait
            '1) Подключение и настройка формы
            cdOZU = __codeOZU
            nmOZU = __nameOZU
            cdLes = __codeLes
            scrollPosition = __scrollPosition
            parentMe = __parentMe
            txtbox_OZU.Text = nmOZU
            statbarNameLes.Text = parentMe.tmpnmLes
            statbarNameOZU.Text = nmOZU

            '2) Загрузка категорий земель ОЗУ
            If connect.State = ConnectionState.Open Then
            Else
                ' The Finally block closes the connection even if it was already open before this
                ' constructor ran.
                connect.Open()
            End If

            Dim Com As New OleDbCommand(strQueryKZ, connect)
            Com.Parameters.AddWithValue("@subj", codeSubj)
            ' Nothing codes are sent as empty strings rather than Nothing.
            Com.Parameters.AddWithValue("@les", If(cdLes, ""))
            Com.Parameters.AddWithValue("@ozu", If(cdOZU, ""))
            Dim Da As New OleDbDataAdapter(Com)
            dt = New DataTable("tmpKZ")
            Da.Fill(dt)

            Dim tmp As cnt_4_KZ
            For i = 0 To dt.Rows.Count - 1
                ' Item(0) is НаименованиеКЗ and Item(1) is КодКЗ, following the column order of
                ' strQueryKZ.
                tmp = New cnt_4_KZ(parentMe, Me, cdLes, dt.Rows(i).Item(0).ToString, dt.Rows(i).Item(1).ToString, cdOZU, nmOZU)
                panelWithKZ.Children.Add(tmp)
            Next
            ' Runs after the children are added, so the offset passed in can be reapplied to the
            ' filled panel.
            ScrollViewer1.ScrollToVerticalOffset(scrollPosition)

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        Finally
            ' Runs on both success and failure, so the wait cursor is cleared even when an error
            ' message was shown.
            If connect.State = ConnectionState.Open Then connect.Close()
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Возврат на форму назад
    ''' </summary>
    Private Sub onBack(sender As Object, e As RoutedEventArgs)
        Try
            ' An empty panel means no category block exists for this OZU, so the user must confirm
            ' with Yes before leaving.
            If panelWithKZ.Children.Count = 0 Then
                Dim mesStr As String = "В данном ОЗУ не введен ни один блок с категорией земель!" & vbCrLf & _
                "Если вы уйдете с данной формы сейчас, то данный ОЗУ будет удален! " & vbCrLf & vbCrLf & _
                "Вы уверены, что хотите уйти?  "
                Dim mesCaption As String = "Предупреждение"
                Dim result As MessageBoxResult = MessageBox.Show(mesStr, mesCaption, MessageBoxButton.YesNo, MessageBoxImage.Question)
                If result = MessageBoxResult.No Then Exit Sub
            End If
            ' Reached when the panel has children or the user answered Yes. Either way the list of
            ' all OZUs replaces this page.
            Dim ob As New cnt_1_AllOZU(parentMe)
            parentMe.contentCntl.Content = ob
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Переход на форму выбора ОЗУ
    ''' </summary>
    Private Sub onEdit(sender As Object, e As RoutedEventArgs)
        Dim ob As New cnt_2_ChoiceOZU(parentMe, cdLes, cdOZU, nmOZU)
        parentMe.contentCntl.Content = ob
    End Sub
    ''' <summary>
    ''' Переход на форму выбора КЗ
    ''' </summary>
    Private Sub onAdd(sender As Object, e As RoutedEventArgs)
        ' Passes this page instance and an empty final argument to the category-choice page.
        Dim ob As New cnt_3_ChoiceKZ(parentMe, Me, cdLes, cdOZU, nmOZU, "")
        parentMe.contentCntl.Content = ob
    End Sub
    ''' <summary>
    ''' Функция обработки прокрутки формы
    ''' </summary>
    Private Sub ScrollViewer1_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles ScrollViewer1.ScrollChanged
        Dim scrollViewer As ScrollViewer = CType(sender, ScrollViewer)
        ' Stores the live offset so scrollPosition always reflects where the user is.
        scrollPosition = scrollViewer.VerticalOffset
    End Sub
    ''' <summary>
    ''' Функция обработки переда при добавлении ЕПП
    ''' </summary>
    ''' <param name="nameKZ_">Наименование КЗ</param>
    ''' <param name="cdKZ_">Код КЗ</param>
    Public Sub updateKZ(ByVal nameKZ_ As String, ByVal cdKZ_ As String)
        ' Stays True only if no existing block has the same name, which decides between replace
        ' and append.
        Dim ch As Boolean = True
        Dim tmp As cnt_4_KZ
        Dim newSpis As cnt_4_KZ = New cnt_4_KZ(parentMe, Me, cdLes, nameKZ_, cdKZ_, cdOZU, nmOZU)
        For i = 0 To panelWithKZ.Children.Count - 1
            ' The cast assumes every child of panelWithKZ is a cnt_4_KZ.
            tmp = CType(panelWithKZ.Children(i), cnt_4_KZ)
            ' Matching is by category name, not by code. For example, with blocks A and B,
            ' updateKZ("B", …) replaces B in place and the count stays 2, while updateKZ("C", …)
            ' appends a third block.
            If tmp.nameKZ = nameKZ_ Then
                panelWithKZ.Children(i) = newSpis
                ch = False
            End If
        Next
        If ch Then panelWithKZ.Children.Add(newSpis)
    End Sub

End Class
