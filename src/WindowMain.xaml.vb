' Sets up the program's main window and switches its central content area between several user
' controls. The constructor runs fixed startup steps through Functions_M: data directory,
' connections, checks, then dictionaries. If the input-data call returns False, it opens
' Window_Settings modally first. Any exception during startup shows a message box and closes the
' window. The shared Settings values fill the header text blocks, and the click handlers replace
' contentCntl.Content with a new control each time.
Imports System.Windows
Imports System.Windows.Input

Partial Public Class WindowMain
    Public Property tmpcdLes As String
    Public Property tmpnmLes As String

    Public Sub New()

        Try
            InitializeComponent()
            Functions_M.addDataDirectory()

            txtInfoMessage.Text = Settings.strНадписьОбОрганизации

            '   ПОДКЛЮЧЕНИЕ К БД
            Functions_M.m_Connections()

            'Проверка на наличие БД
            Dim strError As String = Functions_M.m_CheckImportantThings()
            ' Any non-empty string from the check stops startup through the Catch, so no later
            ' step runs.
            If strError <> "" Then Throw New Exception(strError)

            'Словари из памяти в DataSet
            Functions_M.m_ВзятьСловариВDataSet()

            Dim newcnt As cnt_1_AllOZU
            'Вызов окна НАСТРОЙКИ
            If Functions_M.m_ВзятьВходныеДанные() = False Then
                Dim win As New Window_Settings
                win.ShowDialog()
                ' If any of the three codes is still empty after the dialog closes, the window
                ' closes through the Catch.
                If Settings.codeSubj = "" Or Settings.codeLesn = "" Or Settings.codeYear = "" Then Throw New Exception("Вы должны были выбрать настройки!")
            End If

            'Отображение Текущих Настроек
            loginYear.Text = Settings.codeYear + " год"
            loginSub.Text = Settings.nameSubj.ToUpper
            ' With code "*" the forestry line stays empty. The local forestry line stays empty
            ' only when the name equals "Все" exactly.
            loginLes.Text = IIf(Settings.codeLesn <> "*", Settings.nameLesn + " лесничество", "")
            loginUcLes.Text = IIf(Settings.nameUcLn <> "Все", Settings.nameUcLn + " уч.лесничество", "")
            Me.Title = (Settings.appTitle + " " + Settings.appVersison)
            radbut_All.IsChecked = True
            ' The control is given the window itself, so it can reach this window's members.
            newcnt = New cnt_1_AllOZU(Me)
            contentCntl.Content = newcnt

            '*************************************************************
            'Проверка на неполноту введенных лесничеств
            L_Reports.ПроверитьУчЛесн()
            '*************************************************************


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
            ' Closing from inside the constructor ends the window before it is ever shown.
            Me.Close()
        End Try
    End Sub

    'Кнопка 'Настройка'
    Private Sub butChangeSettings_Click(sender As Object, e As RoutedEventArgs)
        Dim win As New Window_Settings
        ' ShowDialog blocks, so the header refresh below reads whatever the dialog left in
        ' Settings.
        win.ShowDialog()

        Dim newcnt As cnt_1_AllOZU
        loginYear.Text = Settings.codeYear + " год"
        loginSub.Text = Settings.nameSubj.ToUpper
        loginLes.Text = IIf(Settings.codeLesn <> "*", Settings.nameLesn + " лесничество", "")
        loginUcLes.Text = IIf(Settings.nameUcLn <> "Все", Settings.nameUcLn + " уч.лесничество", "")
        radbut_All.IsChecked = True
        newcnt = New cnt_1_AllOZU(Me)
        contentCntl.Content = newcnt
    End Sub

    Private Sub All_Click(sender As Object, e As RoutedEventArgs)
        Dim newcnt As cnt_1_AllOZU
        newcnt = New cnt_1_AllOZU(Me)
        contentCntl.Content = newcnt
    End Sub

    Private Sub onВыходныеДокументы(sender As Object, e As RoutedEventArgs)
        Dim newcnt As cnt_1_Reports
        newcnt = New cnt_1_Reports()
        contentCntl.Content = newcnt

        Mouse.OverrideCursor = Cursors.Wait
        '   отменить Чекед Вью
        radbut_View.IsChecked = False
        Mouse.OverrideCursor = Nothing
    End Sub

    'Кнопка Просмотр Охраняемых Лесов
    Private Sub onViewOZU(sender As Object, e As RoutedEventArgs)
        Dim newcnt As cnt_1_ReviewOZU
        newcnt = New cnt_1_ReviewOZU()
        contentCntl.Content = newcnt
    End Sub

    Private Sub onExit(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reports are produced only when the button changes to checked, so clicking it while already
    ''' checked does nothing.
    ''' </summary>
    Private Sub radbut_View_Checked(sender As Object, e As RoutedEventArgs) Handles radbut_View.Checked
        Mouse.OverrideCursor = Cursors.Wait
        Dim newTmp As New cnt_1_Reports
        contentCntl.Content = newTmp

        'ВЫВОД СПРАВОК

        If Settings.codeLesn = "*" Then L_Reports.L_6_ГЛР_суб(Settings.codeSubj)
        ' When the code is "*", the subject report runs first and this call then gets "*" as its
        ' forestry code. For any other code, only this call runs.
        L_Reports.L_6_ГЛР_лесн(Settings.codeSubj, Settings.codeLesn)

        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub onControl(sender As Object, e As RoutedEventArgs)
        Mouse.OverrideCursor = Cursors.Wait
        ' For any code other than "*", this handler only switches the cursor.
        If Settings.codeLesn = "*" Then L_Reports.L_6_ГЛР_ПрПериод(Settings.codeSubj)
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub onExport(sender As Object, e As RoutedEventArgs)
        Dim newcnt As New cnt_1_ImportExport
        contentCntl.Content = newcnt
    End Sub

End Class
