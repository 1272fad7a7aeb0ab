' Builds the 6-ГЛР Excel reports and a text error log from the location table
' Данные_6ГЛР_3_Местоположение for one subject, whose code arrives as mySub. Each Excel report
' runs the same way: it opens the shared Settings.connect if needed, looks up display names,
' starts Excel through CreateObject and opens a template from the Шаблоны folder under the current
' directory into Settings.myWB and Settings.myWS. It then inserts blank rows and fills them
' through CFRXLOut at a given row and column, making total rows bold with СтрокаЖирно. Finally it
' saves to a dated folder under Выходные_документы, quits Excel, calls KillEXCEL and closes the
' connection. SqlText escapes every code and name placed between quotes in the SQL text, and
' ПроверитьУчЛесн checks the data against the участковые лесничества dictionary.
Imports System.Data.OleDb

Module L_Reports
    'ОТЧЁТ В РАЗРЕЗЕ СУБЪЕКТОВ РФ ПО ЛЕСН и ОЗУ
    Sub L_6_ГЛР_суб(ByVal mySub As String)
        ' Report for one subject; mySub is its code, not its name. Rows are a bold forestry
        ' heading, one row per ОЗУ with its area, a bold forestry total, and a bold subject total
        ' at the end. An exception is shown and ends the report.
        Dim myV As New Выполнение
        ' Any failure in here, including an Excel COM error, goes to the handler at the end, which
        ' ends the report without saving. objApp2 is declared inside this block, so the handler
        ' cannot reach it and leaves Excel to KillEXCEL.
        Try
            ' Settings.connect is shared by every report in this module, and each report closes it
            ' when done. It is opened here only when it is not already open.
            If Settings.connect.State <> ConnectionState.Open Then Settings.connect.Open()
            Dim myOleCmd As New OleDbCommand
            myOleCmd.Connection = Settings.connect
            Dim osl As String = ""
            ' ЧислоЗУ is the sheet row that receives the next output. Row 17 is the first row
            ' written, and blank rows are inserted at row 18 just below it.
            Dim ЧислоЗУ As Integer = 17 'выбор строки вставки

            Dim kolL As Integer = 1 'счетчик
            Dim chast_name_3 As String
            Dim chast_name_S As String = ""
            Dim chast_name_L As String = ""
            Dim reader, reader1, reader2 As OleDbDataReader

            Dim PathAndFileNameOrigin3 As String 'начальное местоположение и имя файла
            PathAndFileNameOrigin3 = IO.Directory.GetCurrentDirectory
            Dim kolAA As Integer = 0

            chast_name_3 = PathAndFileNameOrigin3 & "\" & "Шаблоны\" & Settings.Shablon_GLR_sub
            ' Dir returns an empty string when no file matches. That is how a missing template is
            ' caught before Excel is started.
            If Dir(chast_name_3) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Settings.Shablon_GLR_sub)
                Exit Sub
            End If
            L_СозданиеПапки()
            If mySub = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                Exit Sub
            End If

            osl = "SELECT " & "Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" & SqlText(mySub) & "');"
            myOleCmd = New OleDbCommand(osl, Settings.connect)
            reader1 = myOleCmd.ExecuteReader
            ' Only the first matching row is read. If the code is not in the dictionary,
            ' chast_name_S stays empty, and the sheet heading and the subject part of the file
            ' name come out blank.
            While reader1.Read = True
                chast_name_S = reader1(0)
                Exit While
            End While
            reader1.Close()
            ' открытие Excel
            Dim objApp2 = CreateObject("Excel.Application")
            ' Excel is bound late, so every member call on objApp2, myWB and myWS is resolved at
            ' run time, and a misspelt member fails only when that line runs. The workbook and
            ' sheet are kept in Settings fields, and later steps read them from there.
            Settings.myWB = objApp2.Workbooks.Open(filename:=chast_name_3)
            ' The sheet name must match the template exactly. If the sheet is missing, an error is
            ' raised and the handler takes over.
            Settings.myWS = objApp2.ActiveWorkbook.Sheets("6-ГЛР_суб")
            Settings.myWS.select
            kolAA = 0

            myV.Text_NameSuj.Text = chast_name_S
            myV.Show()
            ' DoEvents lets the progress form paint before the long Excel work ties up the UI
            ' thread. The 300 ms pause keeps the form's text on screen for a moment.
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(300)

            Settings.myWS.cells(10, 4).value = chast_name_S
            Settings.myWS.cells(11, 4).value = "Земли лесного фонда"

            ' + binds tighter than &, so the year is incremented before it is joined to the text.
            ' For example, codeYear 2020 gives "01.01.2021".
            Settings.myWS.cells(8, 4).value = "01.01." & Settings.codeYear + 1

            Settings.myWS.select
            kolAA = 0

            ' Each distinct forestry–ОЗУ pair of the subject becomes one sheet row, so kolAA
            ' counts one per pair.
            osl = "SELECT " & "DISTINCT Данные_6ГЛР_3_Местоположение.КодЛесничества, Данные_6ГЛР_3_Местоположение.КодОЗУ " & " FROM Данные_6ГЛР_3_Местоположение " & " WHERE (((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "'));"
            myOleCmd = New OleDbCommand(osl, Settings.connect)
            reader1 = myOleCmd.ExecuteReader
            While reader1.Read = True
                kolAA = kolAA + 1
            End While
            reader1.Close()

            ' Each distinct forestry adds 2 to kolAA, one for its bold heading row and one for its
            ' total row. The order by forestry name sets the order of the blocks on the sheet.
            ' This exact query text is run again below.
            osl = "SELECT " & "DISTINCT Данные_6ГЛР_3_Местоположение.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " & " FROM Данные_6ГЛР_3_Местоположение " & " INNER JOIN Словарь_Лесничеств ON (Данные_6ГЛР_3_Местоположение.КодЛесничества = Словарь_Лесничеств.КодЛесничества)" & " AND (Данные_6ГЛР_3_Местоположение.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)" & " WHERE (((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "')) order by Словарь_Лесничеств.НаименованиеЛесничества;"
            myOleCmd = New OleDbCommand(osl, Settings.connect)
            reader1 = myOleCmd.ExecuteReader
            While reader1.Read = True
                kolAA = kolAA + 2
            End While
            reader1.Close()

            ' Rows are inserted at row 18 kolAA − 1 times, since the loop runs from 0 to kolAA −
            ' 2. Together with row 17 that gives kolAA rows before the subject total. Example:
            ' forestries with 3 and 2 ОЗУ give kolAA = 5 + 2×2 = 9, so 8 rows are inserted, data
            ' fills rows 17–25 and the subject total lands in row 26.
            If kolAA > 1 Then
                For i As Integer = 0 To kolAA - 2
                    Settings.myWS.cells(18, 1).EntireRow.Insert(CopyOrigin:=0)
                Next
            End If

            ' osl still holds the forestry query from above. If a statement that reassigns osl
            ' were added between that query and this line, the wrong query would drive the loop.
            myOleCmd = New OleDbCommand(osl, Settings.connect)
            reader = myOleCmd.ExecuteReader
            While reader.Read = True
                ' reader(1), the forestry name, is written in column 2 as the block heading.
                ' reader(0), the forestry code, filters the two queries inside the loop.
                Settings.myWS.cells(ЧислоЗУ, 2).value = reader(1)
                L_program.СтрокаЖирно(Settings.myWS, ЧислоЗУ, 1, 8)
                ЧислоЗУ = ЧислоЗУ + 1
                ' The four empty columns d1–d4 pad each row. Written from column 3, the ОЗУ name
                ' lands in column 3 and the area sum in column 8, the same column the forestry and
                ' subject totals use. Rows are grouped per ОЗУ code and ordered by that code.
                osl = "SELECT " & "Сл_ОЗУ.НаименованиеОЗУ, '' AS d1, '' AS d2, '' AS d3, '' AS d4, Sum(Данные_6ГЛР_3_Местоположение.Площадь) AS [Sum-Площадь] " & " FROM Данные_6ГЛР_3_Местоположение INNER JOIN Сл_ОЗУ ON Данные_6ГЛР_3_Местоположение.КодОЗУ = Сл_ОЗУ.КодОЗУ " & " GROUP BY Сл_ОЗУ.НаименованиеОЗУ, '', '', '', '', Данные_6ГЛР_3_Местоположение.КодЛесничества, Данные_6ГЛР_3_Местоположение.КодОЗУ, Данные_6ГЛР_3_Местоположение.КодСубъектаРФ " & " HAVING(((Данные_6ГЛР_3_Местоположение.КодЛесничества) = " & "'" & SqlText(reader(0)) & "') AND ((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "')) " & " ORDER BY Данные_6ГЛР_3_Местоположение.КодОЗУ;"
                ' CFRXLOut gets the sheet, the SQL text and the start row and column. The code
                ' that follows only relies on moving ЧислоЗУ past that output.
                CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 3)

                ' The same query runs a second time only to count its rows. ЧислоЗУ moves down one
                ' row per ОЗУ, so the forestry total lands directly below them.
                myOleCmd = New OleDbCommand(osl, Settings.connect)
                reader2 = myOleCmd.ExecuteReader
                While reader2.Read = True
                    ЧислоЗУ = ЧислоЗУ + 1
                End While
                reader2.Close()

                ' Forestry total row: the label goes in column 2 and the area sum in column 8. The
                ' sum runs over all rows of this forestry and subject, not over the ОЗУ rows
                ' already written.
                Settings.myWS.cells(ЧислоЗУ, 2).value = "Итого по лесничеству"
                osl = "SELECT Sum(Данные_6ГЛР_3_Местоположение.Площадь) AS [Sum-Площадь] " & " FROM Данные_6ГЛР_3_Местоположение " & " WHERE(((Данные_6ГЛР_3_Местоположение.КодЛесничества) = " & "'" & SqlText(reader(0)) & "') AND ((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "'));"
                CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 8)
                L_program.СтрокаЖирно(Settings.myWS, ЧислоЗУ, 1, 8)
                ЧислоЗУ = ЧислоЗУ + 1
            End While
            reader.Close()
            ' The subject total follows the last forestry block, at row 17 + kolAA when the counts
            ' above match the rows written.
            Settings.myWS.cells(ЧислоЗУ, 2).value = "Итого по субъекту"
            osl = "SELECT Sum(Данные_6ГЛР_3_Местоположение.Площадь) AS [Sum-Площадь] " & " FROM Данные_6ГЛР_3_Местоположение " & " WHERE(((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "'));"
            CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 8)
            L_program.СтрокаЖирно(Settings.myWS, ЧислоЗУ, 1, 8)
            ' Month and day are not zero-padded, so 5 March 2024 gives the folder name 2024_3_5.
            ' All reports in this module build the folder the same way, so one day's reports share
            ' a folder.
            Dim dTT As String = DateAndTime.Year(Now) & "_" & DateAndTime.Month(Now) & "_" & DateAndTime.Day(Now)
            ' The result of Кавычки is cut to its first 30 characters to keep the file name short.
            ' The year part uses codeYear + 1, like the date in D8.
            chast_name_L = IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & dTT & "\6_ГЛР__" & Microsoft.VisualBasic.Left(Кавычки(chast_name_S), 30) & "_на 01.01." & Settings.codeYear + 1 & ".xlsx"
            ' An existing file with the same name is deleted first so that SaveAs does not meet
            ' it. Running the report twice on one day therefore replaces the earlier file.
            If Dir(chast_name_L) <> "" Then
                Kill(chast_name_L)
            End If
            Settings.myWB.SaveAs(Filename:=chast_name_L)

            ' The workbook is closed and the shared Settings references are cleared before Excel
            ' itself is quit.
            Settings.myWB.close
            Settings.myWS = Nothing
            Settings.myWB = Nothing
            myV.Close()

            ' Excel is quit before KillEXCEL runs.
            objApp2.quit
            objApp2 = Nothing
            KillEXCEL()
            Settings.connect.Close()
        Catch ex As Exception
            ' Close on a connection that is already closed does nothing, so this runs safely
            ' wherever the failure happened. No file is saved on this path.
            Settings.connect.Close()
            myV.Close()
            MsgBox(ex.Message)
            KillEXCEL()
        End Try
    End Sub
    ''' <summary>
    ''' Builds the prior-period control sheet for one subject: one row per forestry and ОЗУ with
    ''' last year's area, this year's area and their difference, plus a total row per forestry. The
    ''' output is written from row 12, column 2 of a fixed template, saved, and its folder is
    ''' opened.
    ''' </summary>
    Sub L_6_ГЛР_ПрПериод(ByVal mySub As String)
        Try
            If Settings.connect.State <> ConnectionState.Open Then Settings.connect.Open()
            Dim myOleCmd As New OleDbCommand
            myOleCmd.Connection = Settings.connect
            Dim osl As String = ""
            ' Output starts at row 12 of this template.
            Dim ЧислоЗУ As Integer = 12 'выбор строки вставки
            Dim kolL As Integer = 1 'счетчик
            Dim chast_name_3 As String
            Dim chast_name_S As String = ""
            Dim chast_name_L As String = ""
            Dim reader1 As OleDbDataReader
            Dim PathAndFileNameOrigin3 As String 'начальное местоположение и имя файла
            PathAndFileNameOrigin3 = IO.Directory.GetCurrentDirectory
            Dim kolAA As Integer = 0

            ' This template name is fixed in code, while the subject and forestry reports take
            ' theirs from Settings.
            chast_name_3 = PathAndFileNameOrigin3 & "\" & "Шаблоны\" & "6_ГЛР_шаблон_пр_период.xlsx"
            If Dir(chast_name_3) = "" Then
                MsgBox("В текущей директории не найден файл шаблона 6_ГЛР_шаблон_пр_период.xlsx")
                Exit Sub
            End If
            L_СозданиеПапки()
            If mySub = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                Exit Sub
            End If

            osl = "SELECT " & "Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" & SqlText(mySub) & "');"
            myOleCmd = New OleDbCommand(osl, Settings.connect)
            reader1 = myOleCmd.ExecuteReader
            While reader1.Read = True
                chast_name_S = reader1(0)
                Exit While
            End While
            reader1.Close()
            Dim objApp2 = CreateObject("Excel.Application")
            Settings.myWB = objApp2.Workbooks.Open(filename:=chast_name_3)
            ' The sheet in this template has the same name as the one in the subject report.
            Settings.myWS = objApp2.ActiveWorkbook.Sheets("6-ГЛР_суб")
            Settings.myWS.select

            ' D5 receives the subject name. This template has no date cell written by code.
            Settings.myWS.cells(5, 4).value = chast_name_S
            ' The previous year's data lives in a table whose name ends in the year. For example,
            ' codeYear 2021 gives Данные_6ГЛР_3_Местоположение_2020.
            Dim prevYear As String = Settings.codeYear - 1
            Dim TNameTableAccess As String = String.Format("Данные_6ГЛР_3_Местоположение_{0}", prevYear)
            ' In these format strings {0} is the escaped subject code and {1} the previous-year
            ' table name. The argument order is the same in each.
            Dim strSQL2 As String = String.Format("SELECT distinct D1.КодСубъектаРФ, D1.КодЛесничества, D1.КодОЗУ " & _
                                                     "FROM {1} AS D1 where D1.КодСубъектаРФ='{0}' " & _
                              "UNION SELECT distinct D.КодСубъектаРФ, D.КодЛесничества, D.КодОЗУ " & _
                              "FROM Данные_6ГЛР_3_Местоположение AS D " & _
                              "ORDER BY D1.КодСубъектаРФ, D1.КодЛесничества, D1.КодОЗУ ", SqlText(mySub), TNameTableAccess)

            Dim strSQL As String = String.Format("SELECT D.КодСубъектаРФ, D.КодЛесничества, D.КодОЗУ, Sum(D.Площадь) AS П1 " & _
                                               "FROM {1} AS D " & _
                                               "GROUP BY D.КодСубъектаРФ, D.КодЛесничества, D.КодОЗУ " & _
                                               "HAVING (((D.КодСубъектаРФ)='{0}')) ", SqlText(mySub), TNameTableAccess)
            Dim strSQLПГ As String = String.Format("SELECT D.КодСубъектаРФ, D.КодЛесничества, D.КодОЗУ, Sum(D.Площадь) AS П1 " & _
                                               "FROM Данные_6ГЛР_3_Местоположение AS D " & _
                                               "GROUP BY D.КодСубъектаРФ, D.КодЛесничества, D.КодОЗУ " & _
                                               "HAVING (((D.КодСубъектаРФ)='{0}')) ", SqlText(mySub))
            ' The query has two parts joined by UNION. The first part gives detail rows: forestry
            ' name, the ОЗУ name twice (Пр and Тек), П1 from D_ПГ, П2 from D_ТГ, and Разница = П2
            ' − П1 with a missing side counted as 0. For example, П1 null and П2 12.5 give 12.5.
            ' The second part gives one row per forestry with empty ОЗУ names and the sums of the
            ' same three values. The LEFT JOINs keep a D_UNION row even when only one year has it.
            osl = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, Сл_ОЗУ.НаименованиеОЗУ AS Пр, D_ПГ.П1, Сл_ОЗУ.НаименованиеОЗУ AS Тек, D_ТГ.П2, IIf([П2] Is Null,0,[П2])-IIf([П1] Is Null,0,[П1]) AS Разница
                    FROM (Словарь_Лесничеств INNER JOIN ((D_UNION LEFT JOIN D_ПГ ON (D_UNION.КодСубъектаРФ = D_ПГ.КодСубъектаРФ) AND (D_UNION.КодЛесничества = D_ПГ.КодЛесничества) AND (D_UNION.КодОЗУ = D_ПГ.КодОЗУ)) LEFT JOIN D_ТГ ON (D_UNION.КодСубъектаРФ = D_ТГ.КодСубъектаРФ) AND (D_UNION.КодЛесничества = D_ТГ.КодЛесничества) AND (D_UNION.КодОЗУ = D_ТГ.КодОЗУ)) ON (Словарь_Лесничеств.КодСубъектаРФ = D_UNION.КодСубъектаРФ) AND (Словарь_Лесничеств.КодЛесничества = D_UNION.КодЛесничества)) INNER JOIN Сл_ОЗУ ON D_UNION.КодОЗУ = Сл_ОЗУ.КодОЗУ
                    UNION SELECT Словарь_Лесничеств.НаименованиеЛесничества, '' AS Пр, Sum(D_ПГ.П1) AS [Sum-П1], '' AS Тек, Sum(D_ТГ.П2) AS [Sum-П2], Sum(IIf([П2] Is Null,0,[П2])-IIf([П1] Is Null,0,[П1])) AS Разница
                    FROM (Словарь_Лесничеств INNER JOIN ((D_UNION LEFT JOIN D_ПГ ON (D_UNION.КодОЗУ = D_ПГ.КодОЗУ) AND (D_UNION.КодЛесничества = D_ПГ.КодЛесничества) AND (D_UNION.КодСубъектаРФ = D_ПГ.КодСубъектаРФ)) LEFT JOIN D_ТГ ON (D_UNION.КодОЗУ = D_ТГ.КодОЗУ) AND (D_UNION.КодЛесничества = D_ТГ.КодЛесничества) AND (D_UNION.КодСубъектаРФ = D_ТГ.КодСубъектаРФ)) ON (Словарь_Лесничеств.КодЛесничества = D_UNION.КодЛесничества) AND (Словарь_Лесничеств.КодСубъектаРФ = D_UNION.КодСубъектаРФ)) INNER JOIN Сл_ОЗУ ON D_UNION.КодОЗУ = Сл_ОЗУ.КодОЗУ
                    GROUP BY Словарь_Лесничеств.НаименованиеЛесничества
                    ORDER BY Словарь_Лесничеств.НаименованиеЛесничества"
            ' osl is wrapped as a derived table so its rows can be counted. Count on the forestry
            ' name skips rows where that name is null.
            Dim strSQLkol As String = String.Format("SELECT Count(D2.НаименованиеЛесничества) AS kol FROM ({0}) as D2;", osl)

            myOleCmd = New OleDbCommand(strSQLkol, Settings.connect)
            Dim myColRow As Integer = myOleCmd.ExecuteScalar
            ОбновитьТабл_ПП(mySub, TNameTableAccess)
            Форматировать(Settings.myWS, 12, 14, 1, 11 + myColRow, 12)
            ' Output goes from row 12, column 2. With myColRow rows, the last row is 11 +
            ' myColRow, the bound given to Форматировать above: 5 rows fill rows 12 to 16.
            CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 2)
            Dim dTT As String = DateAndTime.Year(Now) & "_" & DateAndTime.Month(Now) & "_" & DateAndTime.Day(Now)
            ' The name adds "_контроль пр.период" and uses the same date folder and 30-character
            ' cut as the other reports.
            chast_name_L = IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & dTT & "\6_ГЛР_" & Microsoft.VisualBasic.Left(Кавычки(chast_name_S), 30) & "_контроль пр.период_на 01.01." & Settings.codeYear + 1 & ".xlsx"
            If Dir(chast_name_L) <> "" Then
                Kill(chast_name_L)
            End If
            ' Any earlier file with the same name was deleted just above, so SaveAs writes a fresh
            ' file.
            Settings.myWB.SaveAs(Filename:=chast_name_L)

            Settings.myWB.close
            Settings.myWS = Nothing
            Settings.myWB = Nothing
            ОчиститьТаблицы("Данные_6ГЛР_3_Местоположение_пп")
            ' Excel is quit only after the workbook is closed and the work table cleared.
            ' KillEXCEL follows, as in the other reports.
            objApp2.quit
            objApp2 = Nothing
            KillEXCEL()
            Settings.connect.Close()
            ' When the message is dismissed, the same dated folder is passed to Process.Start,
            ' which opens a directory path in the Windows shell.
            MsgBox("Файл сохранён в папку " & IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & DateAndTime.Year(Now) & "_" & DateAndTime.Month(Now) & "_" & DateAndTime.Day(Now))
            'Диалоговое окно и открытие папки с файлами
            Process.Start(IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & DateAndTime.Year(Now) & "_" & DateAndTime.Month(Now) & "_" & DateAndTime.Day(Now))
        Catch ex As Exception
            ' This report has no progress form, so the handler only closes the connection, shows
            ' the message and calls KillEXCEL.
            Settings.connect.Close()
            MsgBox(ex.Message)
            KillEXCEL()
        End Try
    End Sub
    ''' <summary>
    ''' Writes a protocol of records that appear in both Данные_ошибки_выделы and the location table
    ''' with the same subject, forestry, ОЗУ, КЗ, участковое лесничество, урочище and квартал,
    ''' showing both tables' Выделы and Площадь side by side. The protocol goes into the Протокол
    ''' sheet of an .xls template from row 4. mySub is used here only to look up the subject name
    ''' for the file name.
    ''' </summary>
    Sub L_6_ГЛР_ошибки(ByVal mySub As String)
        Try
            If Settings.connect.State <> ConnectionState.Open Then Settings.connect.Open()
            Dim myOleCmd As New OleDbCommand
            myOleCmd.Connection = Settings.connect
            Dim osl As String = ""
            ' Protocol rows start at row 4 of the template.
            Dim ЧислоЗУ As Integer = 4 'выбор строки вставки
            Dim kolL As Integer = 1 'счетчик
            Dim chast_name_3 As String
            Dim chast_name_S As String = ""
            Dim chast_name_L As String = ""
            Dim reader As OleDbDataReader
            Dim PathAndFileNameOrigin3 As String 'начальное местоположение и имя файла
            PathAndFileNameOrigin3 = IO.Directory.GetCurrentDirectory
            Dim kolAA As Integer = 0

            chast_name_3 = PathAndFileNameOrigin3 & "\" & "Шаблоны\" & "Шаблон сравнение нумерации выделов.xls"
            If Dir(chast_name_3) = "" Then
                MsgBox("В текущей директории не найден файл шаблона Шаблон сравнение нумерации выделов.xls")
                Exit Sub
            End If
            L_СозданиеПапки()
            If mySub = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                Exit Sub
            End If

            osl = "SELECT " & "Словарь_СубъектовРФ.НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ " & " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" & SqlText(mySub) & "');"
            myOleCmd = New OleDbCommand(osl, Settings.connect)
            reader = myOleCmd.ExecuteReader
            ' Only the first dictionary row is used. Without a match, the subject part of the file
            ' name is empty.
            While reader.Read = True
                chast_name_S = reader(0)
                Exit While
            End While
            reader.Close()
            Dim objApp2 = CreateObject("Excel.Application")
            Settings.myWB = objApp2.Workbooks.Open(filename:=chast_name_3)
            Settings.myWS = objApp2.ActiveWorkbook.Sheets("Протокол")
            Settings.myWS.select
            ' Counts the pairs matched on the same seven key columns that the listing below joins
            ' on. The count sizes the formatted range.
            osl = "SELECT Count(DO.Площадь) AS [Count-Площадь] FROM Данные_ошибки_выделы AS DO INNER JOIN Данные_6ГЛР_3_Местоположение AS D " & _
                  "ON (DO.Квартал = D.Квартал) AND (DO.Урочище = D.Урочище) AND (DO.НаименованиеУчЛесничества = D.НаименованиеУчЛесничества) AND (DO.КодКЗ = D.КодКЗ) " & _
                  "AND (DO.КодОЗУ = D.КодОЗУ) AND (DO.КодЛесничества = D.КодЛесничества) AND (DO.КодСубъектаРФ = D.КодСубъектаРФ);"
            myOleCmd = New OleDbCommand(osl, Settings.connect)
            ' ExecuteScalar returns the single count value, and it is converted to Integer on
            ' assignment.
            Dim koStroc As Integer = myOleCmd.ExecuteScalar

            Форматировать(Settings.myWS, 4, 5, 1, 3 + koStroc, 12)
            ' Every row starts with the literal date, so codeYear 2020 puts '01.01.2021' in column
            ' 1. The remaining eleven columns are subject, forestry, ОЗУ, КЗ, участковое
            ' лесничество, урочище, квартал, then Выделы and Площадь from the location table, then
            ' Выделы and Площадь from the error table.
            osl = String.Format("SELECT '01.01.{0}' as P, SS.НаименованиеСубъектаРФ, SL.НаименованиеЛесничества, НаименованиеОЗУ, Sp.НаименованиеКЗ, D.НаименованиеУчЛесничества, D.Урочище, D.Квартал, D.Выделы, D.Площадь, DO.Выделы, DO.Площадь " & _
                                " FROM ((((Данные_ошибки_выделы As Do INNER JOIN Данные_6ГЛР_3_Местоположение As D On (Do.Квартал = D.Квартал) And (DO.Урочище = D.Урочище)" & _
                                " AND (DO.НаименованиеУчЛесничества = D.НаименованиеУчЛесничества) AND (DO.КодКЗ = D.КодКЗ) AND (DO.КодОЗУ = D.КодОЗУ)" & _
                                " AND (DO.КодЛесничества = D.КодЛесничества) AND (DO.КодСубъектаРФ = D.КодСубъектаРФ)) " & _
                                "  INNER JOIN Сл_ОЗУ as SOZU ON D.КодОЗУ = SOZU.КодОЗУ) INNER JOIN Словарь_Лесничеств as SL ON (D.КодЛесничества = SL.КодЛесничества) " & _
                                "AND (D.КодСубъектаРФ = SL.КодСубъектаРФ)) " & _
                                " INNER JOIN Словарь_СубъектовРФ as SS ON D.КодСубъектаРФ = SS.КодСубъектаРФ) INNER JOIN Сп_КатегорииЗемель as Sp ON D.КодКЗ = Sp.КодКЗ ", Settings.codeYear + 1)
            ' The listing is written from row 4, column 1. With koStroc rows the last row is 3 +
            ' koStroc, the bound given to Форматировать: 10 rows fill rows 4 to 13.
            CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 1)
            Dim dTT As String = DateAndTime.Year(Now) & "_" & DateAndTime.Month(Now) & "_" & DateAndTime.Day(Now)
            ' This file keeps the .xls extension of its template, while the other reports save as
            ' .xlsx.
            chast_name_L = IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & dTT & "\6_ГЛР_" & Microsoft.VisualBasic.Left(Кавычки(chast_name_S), 30) & "_сравнение выделов_на 01.01." & Settings.codeYear + 1 & ".xls"
            If Dir(chast_name_L) <> "" Then
                Kill(chast_name_L)
            End If
            ' Any earlier file with this name was removed just above.
            Settings.myWB.SaveAs(Filename:=chast_name_L)
            Settings.myWB.close
            Settings.myWS = Nothing
            Settings.myWB = Nothing

            objApp2.quit
            objApp2 = Nothing
            KillEXCEL()
            Settings.connect.Close()
            ' This report shows the folder in a message but does not open it.
            MsgBox("Файл сохранён в папку " & IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & DateAndTime.Year(Now) & "_" & DateAndTime.Month(Now) & "_" & DateAndTime.Day(Now))
        Catch ex As Exception
            ' Same cleanup as the other reports; there is no progress form to close.
            Settings.connect.Close()
            MsgBox(ex.Message)
            KillEXCEL()
        End Try
    End Sub
    'ФОРМИРОВАНИЕ ФАЙЛА ОШИБОК НАУМЕЕНОВАНИЯ ЛЕСНИЧЕСТВ В РАЗРЕЗЕ СУБЪЕКТОВ РФ
    Public Sub n_Контроль_6_ошибки(ByVal mySub As String)
        ' Uses its own connection built from Settings.connectionStringJET instead of
        ' Settings.connect. Using disposes it even when an exception leaves the sub. Exceptions
        ' are not caught here, so they reach the caller.
        Using bd As New OleDbConnection(Settings.connectionStringJET)
            bd.Open()
            Dim oldLesn As String = ""
            Dim strSQL As String
            ' The query is filtered to the subject and returns ten columns: forestry, ОЗУ, КЗ
            ' name, участковое лесничество, урочище, квартал, Выделы from each table, and Площадь
            ' from each table.
            strSQL = String.Format("SELECT Словарь_Лесничеств.НаименованиеЛесничества, Сл_ОЗУ.НаименованиеОЗУ, Сп_КатегорииЗемель.НаименованиеКЗ, Данные_6ГЛР_3_Местоположение.НаименованиеУчЛесничества, Данные_6ГЛР_3_Местоположение.Урочище, Данные_6ГЛР_3_Местоположение.Квартал, Данные_6ГЛР_3_Местоположение.Выделы, Данные_ошибки_выделы.Выделы, Данные_6ГЛР_3_Местоположение.Площадь, Данные_ошибки_выделы.Площадь FROM (((Данные_6ГЛР_3_Местоположение INNER JOIN Данные_ошибки_выделы ON (Данные_6ГЛР_3_Местоположение.Квартал = Данные_ошибки_выделы.Квартал) AND (Данные_6ГЛР_3_Местоположение.Урочище = Данные_ошибки_выделы.Урочище) AND (Данные_6ГЛР_3_Местоположение.НаименованиеУчЛесничества = Данные_ошибки_выделы.НаименованиеУчЛесничества) AND (Данные_6ГЛР_3_Местоположение.КодКЗ = Данные_ошибки_выделы.КодКЗ) AND (Данные_6ГЛР_3_Местоположение.КодОЗУ = Данные_ошибки_выделы.КодОЗУ) AND (Данные_6ГЛР_3_Местоположение.КодЛесничества = Данные_ошибки_выделы.КодЛесничества) AND (Данные_6ГЛР_3_Местоположение.КодСубъектаРФ = Данные_ошибки_выделы.КодСубъектаРФ)) INNER JOIN Словарь_Лесничеств ON (Данные_6ГЛР_3_Местоположение.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_6ГЛР_3_Местоположение.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ)) INNER JOIN Сл_ОЗУ ON Данные_6ГЛР_3_Местоположение.КодОЗУ = Сл_ОЗУ.КодОЗУ) INNER JOIN Сп_КатегорииЗемель ON Данные_6ГЛР_3_Местоположение.КодКЗ = Сп_КатегорииЗемель.КодКЗ " & _
                                " WHERE (((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='{0}'));", SqlText(mySub))
            Dim outMsgErr As String = "В ОЗУ '{0}' категория земель '{1}' выделы с ошибкой '{2}', новые выделы '{3}' ."
            Dim myCmd As New OleDb.OleDbCommand(strSQL, bd)
            ' The reader is opened before the log is touched, so a failing query leaves the
            ' existing log file as it was.
            Dim myReader As OleDbDataReader = myCmd.ExecuteReader

            ' When the log exists, a Notepad process whose window title names the log is killed.
            If IO.File.Exists(Settings.fileErrors) Then
                For Each mP As Process In Process.GetProcessesByName(
                    "notepad")
                    ' The match is on the file name without its extension. For example, a log
                    ' named errors.txt matches any Notepad window whose title contains "errors".
                    If mP.MainWindowTitle.Contains(IO.Path.GetFileNameWithoutExtension(Settings.fileErrors)) Then mP.Kill()
                Next
            End If

            ' "-".PadLeft(30) is 29 spaces followed by one dash. This is the only WriterTXT call
            ' that passes False; every later call passes True.
            WriterTXT(Settings.fileErrors, "-".PadLeft(30), False)

            ' isDirty is a shared Settings field, reset here before any record is written.
            Settings.isDirty = False

            While myReader.Read = True
                ' The timestamp is written once, before the first record, and only when the query
                ' returns at least one row. hh is the 12-hour hour, so 15:04:09 on 5 March 2024
                ' prints as 2024.03.05 03:04:09.
                If Settings.isDirty = False Then
                    WriterTXT(Settings.fileErrors, Now.ToString("yyyy.MM.dd hh:mm:ss"), True)
                End If

                ' A heading is written whenever the forestry name differs from the previous row's:
                ' a blank line, the name in upper case, and another blank line.
                If oldLesn <> myReader(0).ToString Then
                    oldLesn = myReader(0).ToString
                    WriterTXT(Settings.fileErrors, "", True)
                    WriterTXT(Settings.fileErrors, myReader(0).ToString.ToUpper, True)
                    WriterTXT(Settings.fileErrors, "", True)
                End If

                ' Each record becomes ten labelled lines. НОВЫЕ and НОВАЯ show columns 6 and 8
                ' from the location table, and СТАРЫЕ and СТАРАЯ show columns 7 and 9 from
                ' Данные_ошибки_выделы. ToString turns a database null into an empty string.
                WriterTXT(Settings.fileErrors, "ОЗУ:                     " & myReader(1).ToString, True)
                WriterTXT(Settings.fileErrors, "КАТЕГОРИЯ ЗАЩИТНОСТИ:    " & myReader(2).ToString, True)
                WriterTXT(Settings.fileErrors, "УЧАСТКОВОЕ ЛЕСНИЧЕСТВО:  " & myReader(3).ToString, True)
                WriterTXT(Settings.fileErrors, "УРОЧИЩЕ:                 " & myReader(4).ToString, True)
                WriterTXT(Settings.fileErrors, "КВАРТАЛ:                 " & myReader(5).ToString, True)
                WriterTXT(Settings.fileErrors, "ВЫДЕЛЫ НОВЫЕ:            " & myReader(6).ToString, True)
                WriterTXT(Settings.fileErrors, "ВЫДЕЛЫ СТАРЫЕ:           " & myReader(7).ToString, True)
                WriterTXT(Settings.fileErrors, "ПЛОЩАДЬ НОВАЯ:           " & myReader(8).ToString, True)
                WriterTXT(Settings.fileErrors, "ПЛОЩАДЬ СТАРАЯ:          " & myReader(9).ToString, True)
                ' A blank line separates one record from the next.
                WriterTXT(Settings.fileErrors, "", True)

                ' Once one record is written, isDirty stays True after the sub returns, so it
                ' shows whether anything was logged.
                Settings.isDirty = True
            End While
            ' The reader is closed before Using closes its connection.
            myReader.Close()
        End Using
    End Sub
    'ПРОВЕРКА ЕСТЬ ЛИ ЛЕСНИЧЕСТВА КОТОРЫХ НЕТ В СЛОВАРНОМ ЗАПАСЕ
    Sub ПроверитьУчЛесн()
        ' iKol is declared outside the Try so that the Finally block can read it.
        Dim iKol As Integer = 0
        Try

            ' This check uses the shared Settings.connect and closes it when done.
            If Settings.connect.State <> ConnectionState.Open Then Settings.connect.Open()
            ' The LEFT JOIN with the Is Null filter keeps only location rows whose участковое
            ' лесничество name, forestry and subject have no entry in
            ' Словарь_УчастковыхЛесничеств. The inner join to Словарь_Лесничеств limits the check
            ' to rows whose forestry is in that dictionary. mySQL is declared outside this module.
            mySQL = "SELECT Словарь_Лесничеств.НаименованиеЛесничества, Данные_6ГЛР_3_Местоположение.НаименованиеУчЛесничества, Словарь_УчастковыхЛесничеств.НаименованиеУчЛесничества FROM (Данные_6ГЛР_3_Местоположение LEFT JOIN Словарь_УчастковыхЛесничеств ON (Данные_6ГЛР_3_Местоположение.НаименованиеУчЛесничества = Словарь_УчастковыхЛесничеств.НаименованиеУчЛесничества) AND (Данные_6ГЛР_3_Местоположение.КодЛесничества = Словарь_УчастковыхЛесничеств.КодЛесничества) AND (Данные_6ГЛР_3_Местоположение.КодСубъектаРФ = Словарь_УчастковыхЛесничеств.КодСубъектаРФ)) INNER JOIN Словарь_Лесничеств ON (Данные_6ГЛР_3_Местоположение.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_6ГЛР_3_Местоположение.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) WHERE (((Словарь_УчастковыхЛесничеств.НаименованиеУчЛесничества) Is Null))"

            Dim myCmd As New OleDbCommand(mySQL, Settings.connect)
            Dim reader As OleDbDataReader = myCmd.ExecuteReader
            ' The rows are read only to count them. Any count above zero triggers the warning.
            While reader.Read = True
                iKol = iKol + 1
            End While
            reader.Close()
        Catch ex As Exception
            ' After an error the Finally block still runs. A count reached before the failure can
            ' still show the warning after this message.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            ' The warning is shown once, however many rows were found.
            If iKol > 0 Then
                MsgBox("Присутствуют данные по участковым лесничествам, отсутствующим в текущем словаре. Внесите изменения!")
            End If
            ' Closes the shared connection only if it is open, whether or not the query succeeded.
            If Settings.connect.State = ConnectionState.Open Then Settings.connect.Close()
        End Try
    End Sub
    'ОТЧЁТ В РАЗРЕЗЕ ЛЕСНИЧЕСТВ ПО СУБЪЕКТАМ РФ И ОЗУ
    Sub L_6_ГЛР_лесн(ByVal mySub As String, ByVal myLesn As String)
        ' The progress form is created before the Try so that the handler can close it.
        Dim myV As New Выполнение
        Try
            ' Строка counts the rows a forestry's sheet needs before blank rows are inserted.
            Dim Строка As Integer
            If Settings.connect.State <> ConnectionState.Open Then Settings.connect.Open()
            Dim myOleCmd As New OleDbCommand
            myOleCmd.Connection = Settings.connect
            Dim osl As String = ""
            ' Output starts at row 17, and blank rows are inserted at row 18.
            Dim ЧислоЗУ As Integer = 17 'выбор строки вставки
            Dim kolL As Integer = 1 'счетчик
            Dim chast_name_3 As String
            Dim chast_name_S As String = ""
            Dim chast_name_L As String = ""
            Dim reader, reader1, reader2 As OleDbDataReader


            Dim PathAndFileNameOrigin3 As String 'начальное местоположение и имя файла
            PathAndFileNameOrigin3 = IO.Directory.GetCurrentDirectory
            ' The template name comes from Settings.Shablon_GLR_lesn.
            chast_name_3 = PathAndFileNameOrigin3 & "\" & "Шаблоны\" & Settings.Shablon_GLR_lesn
            If Dir(chast_name_3) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Settings.Shablon_GLR_lesn)
                Exit Sub
            End If

            L_СозданиеПапки()
            ' Both codes are required. A forestry code of "*" selects every forestry of the
            ' subject.
            If mySub = "" Or myLesn = "" Then
                MsgBox("Не указан субъект или лесничество для формирования отчёта!!!")
                Exit Sub
            End If

            ' One Excel instance serves the whole run. In "*" mode it opens one workbook per
            ' forestry.
            Dim objApp2 = CreateObject("Excel.Application")

            Dim rows As Integer
            myV.Show()
            ' The progress text uses Settings.nameSubj, not the subject name read from the
            ' dictionary.
            myV.Text_NameSuj.Text = "Заполняются лесничества субъекта " & vbLf & Settings.nameSubj
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(300)
            '+++++++++++++++++ВЫБОР ВЕСЬ СУБЪЕКТ+++++++++++++++++++++++++++++++++
            If myLesn = "*" Then
                ' The subject name is read once and reused for every forestry's sheet.
                osl = "SELECT " & "Словарь_СубъектовРФ.НаименованиеСубъектаРФ " & " FROM Словарь_СубъектовРФ " & " WHERE ((Словарь_СубъектовРФ.КодСубъектаРФ)='" & SqlText(mySub) & "');"
                myOleCmd = New OleDbCommand(osl, Settings.connect)
                reader1 = myOleCmd.ExecuteReader
                While reader1.Read = True
                    chast_name_S = reader1(0)
                    Exit While
                End While
                reader1.Close()
                ' Lists the subject's forestries that appear in the location table and in
                ' Словарь_Лесничеств, with code and name. Each one gets its own file.
                osl = "SELECT " & "DISTINCT Данные_6ГЛР_3_Местоположение.КодСубъектаРФ, Данные_6ГЛР_3_Местоположение.КодЛесничества, Словарь_Лесничеств.НаименованиеЛесничества " & " FROM Данные_6ГЛР_3_Местоположение INNER JOIN Словарь_Лесничеств ON (Данные_6ГЛР_3_Местоположение.КодЛесничества = Словарь_Лесничеств.КодЛесничества) AND (Данные_6ГЛР_3_Местоположение.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ) " & " WHERE (((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "'));"
                rows = 0
                myOleCmd = New OleDbCommand(osl, Settings.connect)
                reader1 = myOleCmd.ExecuteReader
                While reader1.Read = True
                    rows = rows + 1
                End While
                reader1.Close()

                myOleCmd = New OleDbCommand(osl, Settings.connect)
                reader2 = myOleCmd.ExecuteReader
                ' The template is reopened from disk on each pass, so every forestry starts from
                ' an unmodified sheet. The workbook is closed without saving further changes at
                ' the end of the pass.
                While reader2.Read = True
                    Settings.myWB = objApp2.Workbooks.Open(filename:=chast_name_3)
                    ' myLesn is replaced with the current forestry's code, and every query in this
                    ' pass filters on it.
                    myLesn = reader2(1)
                    Settings.myWS = objApp2.ActiveWorkbook.Sheets("6-ГЛР_лесничество")
                    Settings.myWS.select
                    Строка = 0
                    ЧислоЗУ = 17
                    '+++++++++++++++++ЗАПИСЬ ДАННЫХ В ЛЕСНИЧЕСТВО+++++++++++++++++++++++++++++++++
                    Settings.myWS.cells(10, 4).value = chast_name_S
                    Settings.myWS.cells(11, 4).value = "Земли лесного фонда"
                    ' D12 receives the forestry name.
                    Settings.myWS.cells(12, 4).value = reader2(2)
                    Settings.myWS.cells(8, 4).value = "01.01." & Settings.codeYear + 1

                    myV.Text_NameSuj.Text = chast_name_S + ", " + reader2(2) + " лесничество"
                    System.Windows.Forms.Application.DoEvents()
                    ' The pause is shorter per forestry, 30 ms, so many forestries do not slow the
                    ' run.
                    Threading.Thread.Sleep(30)

                    Settings.myWS.select
                    Строка = 0
                    ' Строка counts distinct ОЗУ of this forestry, one total row each, plus all
                    ' its records below. Example: two ОЗУ with 3 and 4 records give Строка = 2 + 7
                    ' = 9.
                    osl = "SELECT " & "DISTINCT Данные_6ГЛР_3_Местоположение.КодОЗУ " & " FROM Данные_6ГЛР_3_Местоположение " & " WHERE (((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "') AND ((Данные_6ГЛР_3_Местоположение.КодЛесничества)='" & SqlText(myLesn) & "'));"
                    myOleCmd = New OleDbCommand(osl, Settings.connect)
                    reader1 = myOleCmd.ExecuteReader
                    While reader1.Read = True
                        Строка = Строка + 1
                    End While
                    reader1.Close()
                    osl = "SELECT Данные_6ГЛР_3_Местоположение.КодСубъектаРФ, Данные_6ГЛР_3_Местоположение.КодЛесничества, Данные_6ГЛР_3_Местоположение.КодОЗУ, Данные_6ГЛР_3_Местоположение.КодКЗ, Данные_6ГЛР_3_Местоположение.НаименованиеУчЛесничества, Данные_6ГЛР_3_Местоположение.Урочище, Данные_6ГЛР_3_Местоположение.Квартал, Данные_6ГЛР_3_Местоположение.Выделы, Данные_6ГЛР_3_Местоположение.Площадь " & " FROM Данные_6ГЛР_3_Местоположение " & " WHERE (((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "') AND ((Данные_6ГЛР_3_Местоположение.КодЛесничества)='" & SqlText(myLesn) & "'));"
                    myOleCmd = New OleDbCommand(osl, Settings.connect)
                    reader1 = myOleCmd.ExecuteReader
                    While reader1.Read = True
                        Строка = Строка + 1
                    End While
                    reader1.Close()
                    ' Строка − 1 rows are inserted at row 18. In the example, 8 rows are inserted,
                    ' records and ОЗУ totals fill rows 17–25, and the forestry total goes to row
                    ' 26.
                    If Строка > 1 Then
                        For i As Integer = 0 To Строка - 2
                            Settings.myWS.cells(18, 1).EntireRow.Insert(CopyOrigin:=0)
                        Next
                    End If

                    ' ОЗУ blocks appear in order of ОЗУ code.
                    osl = "SELECT " & "DISTINCT Данные_6ГЛР_3_Местоположение.КодОЗУ, Сл_ОЗУ.НаименованиеОЗУ " & " FROM Данные_6ГЛР_3_Местоположение INNER JOIN Сл_ОЗУ ON Данные_6ГЛР_3_Местоположение.КодОЗУ = Сл_ОЗУ.КодОЗУ " & " WHERE (((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "') AND ((Данные_6ГЛР_3_Местоположение.КодЛесничества)='" & SqlText(myLesn) & "')) order by Данные_6ГЛР_3_Местоположение.КодОЗУ;"
                    myOleCmd = New OleDbCommand(osl, Settings.connect)
                    reader1 = myOleCmd.ExecuteReader
                    While reader1.Read = True
                        ' Val sorts Квартал numerically, so "9" comes before "10", as in the
                        ' single-forestry query below. A value of 'нет' in Урочище prints and
                        ' sorts as blank.
                        osl = "SELECT " & "Сп_КатегорииЗемель.НаименованиеКЗ, Сл_ОЗУ.НаименованиеОЗУ, Данные_6ГЛР_3_Местоположение.НаименованиеУчЛесничества, IIf([Урочище]='нет','',[Урочище]) AS В1, Val(Данные_6ГЛР_3_Местоположение.Квартал) as d0, Данные_6ГЛР_3_Местоположение.[Выделы], Данные_6ГЛР_3_Местоположение.Площадь " & " FROM (Данные_6ГЛР_3_Местоположение INNER JOIN Сп_КатегорииЗемель ON Данные_6ГЛР_3_Местоположение.КодКЗ = Сп_КатегорииЗемель.КодКЗ) INNER JOIN Сл_ОЗУ ON Данные_6ГЛР_3_Местоположение.КодОЗУ = Сл_ОЗУ.КодОЗУ " & " WHERE(((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ) = '" & SqlText(mySub) & "') And ((Данные_6ГЛР_3_Местоположение.КодЛесничества) = '" & SqlText(myLesn) & "') And ((Данные_6ГЛР_3_Местоположение.КодОЗУ) = '" & SqlText(reader1(0)) & "')) " & " ORDER BY Сп_КатегорииЗемель.КодСорт,  Данные_6ГЛР_3_Местоположение.НаименованиеУчЛесничества, IIf([Урочище]='нет','',[Урочище]), Val(Данные_6ГЛР_3_Местоположение.Квартал), Данные_6ГЛР_3_Местоположение.[Выделы] ;"
                        ' CFRXLOut writes this ОЗУ's records starting at the current row.
                        CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 2)

                        myOleCmd = New OleDbCommand(osl, Settings.connect)
                        reader = myOleCmd.ExecuteReader
                        ' kolL restarts at 1 for each ОЗУ, so numbering runs within an ОЗУ: 3
                        ' records are numbered 1, 2, 3.
                        kolL = 1
                        While reader.Read = True
                            Settings.myWS.cells(ЧислоЗУ, 1).value = kolL
                            kolL = kolL + 1
                            ЧислоЗУ = ЧислоЗУ + 1
                        End While
                        reader.Close()

                        ' The ОЗУ total label goes in column 3, while the forestry total label
                        ' goes in column 2.
                        Settings.myWS.cells(ЧислоЗУ, 3).value = "Итого по ОЗУ"
                        ' The sum covers this forestry's rows for the current ОЗУ and goes to
                        ' column 8 of the total row.
                        osl = "SELECT Sum(Данные_6ГЛР_3_Местоположение.Площадь) AS [Sum-Площадь] " & " FROM Данные_6ГЛР_3_Местоположение INNER JOIN Сл_ОЗУ ON Данные_6ГЛР_3_Местоположение.КодОЗУ = Сл_ОЗУ.КодОЗУ " & " WHERE(((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ) = '" & SqlText(mySub) & "') And ((Данные_6ГЛР_3_Местоположение.КодЛесничества) = '" & SqlText(myLesn) & "') And ((Данные_6ГЛР_3_Местоположение.КодОЗУ) = '" & SqlText(reader1(0)) & "')) "
                        CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 8)
                        L_program.СтрокаЖирно(Settings.myWS, ЧислоЗУ, 1, 8)
                        ЧислоЗУ = ЧислоЗУ + 1
                    End While
                    reader1.Close()
                    ' The forestry total row follows the last ОЗУ block.
                    Settings.myWS.cells(ЧислоЗУ, 2).value = "Итого по лесничеству"
                    osl = "SELECT Sum(Данные_6ГЛР_3_Местоположение.Площадь) AS [Sum-Площадь] " & " FROM Данные_6ГЛР_3_Местоположение INNER JOIN Сл_ОЗУ ON Данные_6ГЛР_3_Местоположение.КодОЗУ = Сл_ОЗУ.КодОЗУ " & " WHERE(((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ) = '" & SqlText(mySub) & "') And ((Данные_6ГЛР_3_Местоположение.КодЛесничества) = '" & SqlText(myLesn) & "')) "
                    CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 8)
                    L_program.СтрокаЖирно(Settings.myWS, ЧислоЗУ, 1, 8)
                    Dim dTT As String = DateAndTime.Year(Now) & "_" & DateAndTime.Month(Now) & "_" & DateAndTime.Day(Now)
                    ' The file is named after the forestry, reader2(2), cut to its first 30
                    ' characters after Кавычки.
                    chast_name_L = IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & dTT & "\6_ГЛР_" & Microsoft.VisualBasic.Left(Кавычки(reader2(2)), 30) & "_на 01.01." & Settings.codeYear + 1 & ".xlsx"
                    ' A path longer than 255 characters is not saved. A message is shown, the
                    ' workbook is still closed below, and the loop moves to the next forestry.
                    If Len(chast_name_L) > 255 Then
                        MsgBox("Очень длинный путь установки программы!!! Отчёт не может быть сохранён!!!")
                    Else
                        If Dir(chast_name_L) <> "" Then
                            Kill(chast_name_L)
                        End If
                        Settings.myWB.SaveAs(Filename:=chast_name_L)
                    End If
                    ' Close(False) discards unsaved changes without a prompt, so a skipped save
                    ' does not stop the loop.
                    Settings.myWB.close(False)
                    Settings.myWS = Nothing
                    Settings.myWB = Nothing
                End While
                ' The whole-subject run shows no final per-forestry message. The shared message
                ' after both branches covers it.
                reader2.Close()
                myV.Close()
            Else
                ' открытие Excel
                Settings.myWB = objApp2.Workbooks.Open(filename:=chast_name_3)
                Settings.myWS = objApp2.ActiveWorkbook.Sheets("6-ГЛР_лесничество")
                ' Both codes must match the dictionaries, and only the first row is used. Without
                ' a match, both names stay empty.
                osl = "SELECT Словарь_СубъектовРФ.НаименованиеСубъектаРФ, Словарь_Лесничеств.НаименованиеЛесничества " & " FROM Словарь_СубъектовРФ INNER JOIN Словарь_Лесничеств ON Словарь_СубъектовРФ.КодСубъектаРФ = Словарь_Лесничеств.КодСубъектаРФ " & " WHERE (((Словарь_СубъектовРФ.КодСубъектаРФ)='" & SqlText(mySub) & "') AND ((Словарь_Лесничеств.КодЛесничества)='" & SqlText(myLesn) & "'));"
                myOleCmd = New OleDbCommand(osl, Settings.connect)
                reader1 = myOleCmd.ExecuteReader
                '+++++++++++++++++ПОЛУЧЕНИЕ НАИМЕНОВАНИЙ СУБЪЕКТА И ЛЕСНИЧЕСТВ+++++++++++++++++++++++++++++++++
                While reader1.Read = True
                    chast_name_S = reader1(0)
                    ' chast_name_L holds the forestry name until the output path is built from it
                    ' further down.
                    chast_name_L = reader1(1)
                    Exit While
                End While
                myV.Text_NameSuj.Text = chast_name_S & " " & chast_name_L
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(300)

                reader1.Close()
                '+++++++++++++++++ЗАПИСЬ ДАННЫХ В ЛЕСНИЧЕСТВО+++++++++++++++++++++++++++++++++
                Settings.myWS.cells(10, 4).value = chast_name_S
                Settings.myWS.cells(11, 4).value = "Земли лесного фонда"
                Settings.myWS.cells(12, 4).value = chast_name_L
                Settings.myWS.cells(8, 4).value = "01.01." & Settings.codeYear + 1

                Settings.myWS = objApp2.ActiveWorkbook.Sheets("6-ГЛР_лесничество")

                Settings.myWS.select
                Строка = 0
                ' Строка is counted the same way as in the whole-subject branch: distinct ОЗУ plus
                ' records.
                osl = "SELECT " & "DISTINCT Данные_6ГЛР_3_Местоположение.КодОЗУ " & " FROM Данные_6ГЛР_3_Местоположение " & " WHERE (((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "') AND ((Данные_6ГЛР_3_Местоположение.КодЛесничества)='" & SqlText(myLesn) & "'));"
                myOleCmd = New OleDbCommand(osl, Settings.connect)
                reader1 = myOleCmd.ExecuteReader
                While reader1.Read = True
                    Строка = Строка + 1
                End While
                reader1.Close()
                osl = "SELECT Данные_6ГЛР_3_Местоположение.КодСубъектаРФ, Данные_6ГЛР_3_Местоположение.КодЛесничества, Данные_6ГЛР_3_Местоположение.КодОЗУ, Данные_6ГЛР_3_Местоположение.КодКЗ, Данные_6ГЛР_3_Местоположение.НаименованиеУчЛесничества, Данные_6ГЛР_3_Местоположение.Урочище, Данные_6ГЛР_3_Местоположение.Квартал, Данные_6ГЛР_3_Местоположение.Выделы, Данные_6ГЛР_3_Местоположение.Площадь " & " FROM Данные_6ГЛР_3_Местоположение " & " WHERE (((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "') AND ((Данные_6ГЛР_3_Местоположение.КодЛесничества)='" & SqlText(myLesn) & "'));"
                myOleCmd = New OleDbCommand(osl, Settings.connect)
                reader1 = myOleCmd.ExecuteReader
                While reader1.Read = True
                    Строка = Строка + 1
                End While
                reader1.Close()
                ' Строка − 1 rows are inserted at row 18 so that records, ОЗУ totals and the
                ' forestry total all fit.
                If Строка > 1 Then
                    For i As Integer = 0 To Строка - 2
                        Settings.myWS.cells(18, 1).EntireRow.Insert(CopyOrigin:=0)
                    Next
                End If

                osl = "SELECT " & "DISTINCT Данные_6ГЛР_3_Местоположение.КодОЗУ, Сл_ОЗУ.НаименованиеОЗУ " & " FROM Данные_6ГЛР_3_Местоположение INNER JOIN Сл_ОЗУ ON Данные_6ГЛР_3_Местоположение.КодОЗУ = Сл_ОЗУ.КодОЗУ " & " WHERE (((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ)='" & SqlText(mySub) & "') AND ((Данные_6ГЛР_3_Местоположение.КодЛесничества)='" & SqlText(myLesn) & "')) order by Данные_6ГЛР_3_Местоположение.КодОЗУ;"
                myOleCmd = New OleDbCommand(osl, Settings.connect)
                reader1 = myOleCmd.ExecuteReader
                ' One block per ОЗУ, in order of ОЗУ code.
                While reader1.Read = True
                    ' Квартал prints as text here and sorts by Val, so "9" comes before "10".
                    osl = "SELECT " & "Сп_КатегорииЗемель.НаименованиеКЗ, Сл_ОЗУ.НаименованиеОЗУ, Данные_6ГЛР_3_Местоположение.НаименованиеУчЛесничества, IIf([Урочище]='нет','',[Урочище]) AS В1, Данные_6ГЛР_3_Местоположение.Квартал, Данные_6ГЛР_3_Местоположение.Выделы, Данные_6ГЛР_3_Местоположение.Площадь " & " FROM (Данные_6ГЛР_3_Местоположение INNER JOIN Сп_КатегорииЗемель ON Данные_6ГЛР_3_Местоположение.КодКЗ = Сп_КатегорииЗемель.КодКЗ) INNER JOIN Сл_ОЗУ ON Данные_6ГЛР_3_Местоположение.КодОЗУ = Сл_ОЗУ.КодОЗУ " & " WHERE(((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ) = '" & SqlText(mySub) & "') And ((Данные_6ГЛР_3_Местоположение.КодЛесничества) = '" & SqlText(myLesn) & "') And ((Данные_6ГЛР_3_Местоположение.КодОЗУ) = '" & SqlText(reader1(0)) & "')) " & " ORDER BY Сп_КатегорииЗемель.КодСорт,  Данные_6ГЛР_3_Местоположение.НаименованиеУчЛесничества, IIf([Урочище]='нет','',[Урочище]), Val(Данные_6ГЛР_3_Местоположение.Квартал), Данные_6ГЛР_3_Местоположение.Выделы;"
                    CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 2)

                    myOleCmd = New OleDbCommand(osl, Settings.connect)
                    reader = myOleCmd.ExecuteReader
                    ' Numbering restarts at 1 for each ОЗУ.
                    kolL = 1
                    While reader.Read = True
                        Settings.myWS.cells(ЧислоЗУ, 1).value = kolL
                        kolL = kolL + 1
                        ЧислоЗУ = ЧислоЗУ + 1
                    End While
                    reader.Close()

                    ' The ОЗУ total label goes in column 3 and the sum in column 8.
                    Settings.myWS.cells(ЧислоЗУ, 3).value = "Итого по ОЗУ"
                    osl = "SELECT Sum(Данные_6ГЛР_3_Местоположение.Площадь) AS [Sum-Площадь] " & " FROM Данные_6ГЛР_3_Местоположение INNER JOIN Сл_ОЗУ ON Данные_6ГЛР_3_Местоположение.КодОЗУ = Сл_ОЗУ.КодОЗУ " & " WHERE(((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ) = '" & SqlText(mySub) & "') And ((Данные_6ГЛР_3_Местоположение.КодЛесничества) = '" & SqlText(myLesn) & "') And ((Данные_6ГЛР_3_Местоположение.КодОЗУ) = '" & SqlText(reader1(0)) & "')) "
                    CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 8)
                    L_program.СтрокаЖирно(Settings.myWS, ЧислоЗУ, 1, 8)
                    ЧислоЗУ = ЧислоЗУ + 1
                End While
                reader1.Close()
                ' The forestry total row closes the sheet.
                Settings.myWS.cells(ЧислоЗУ, 2).value = "Итого по лесничеству"
                osl = "SELECT Sum(Данные_6ГЛР_3_Местоположение.Площадь) AS [Sum-Площадь] " & " FROM Данные_6ГЛР_3_Местоположение INNER JOIN Сл_ОЗУ ON Данные_6ГЛР_3_Местоположение.КодОЗУ = Сл_ОЗУ.КодОЗУ " & " WHERE(((Данные_6ГЛР_3_Местоположение.КодСубъектаРФ) = '" & SqlText(mySub) & "') And ((Данные_6ГЛР_3_Местоположение.КодЛесничества) = '" & SqlText(myLesn) & "')) "
                CFRXLOut(Settings.myWS, osl, ЧислоЗУ, 8)
                L_program.СтрокаЖирно(Settings.myWS, ЧислоЗУ, 1, 8)
                Dim dTT As String = DateAndTime.Year(Now) & "_" & DateAndTime.Month(Now) & "_" & DateAndTime.Day(Now)
                ' The path replaces the forestry name in chast_name_L. It ends with codeYear
                ' itself, so codeYear 2020 gives _2020.xlsx while D8 holds 01.01.2021.
                chast_name_L = IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & dTT & "\6_ГЛР_" & Microsoft.VisualBasic.Left(Кавычки(chast_name_L), 30) & "_" & Settings.codeYear & ".xlsx"
                If Dir(chast_name_L) <> "" Then
                    Kill(chast_name_L)
                End If
                Settings.myWB.SaveAs(Filename:=chast_name_L)
                ' The workbook is closed after saving. Any earlier file with the same name was
                ' deleted just above.
                Settings.myWB.close
                Settings.myWS = Nothing
                Settings.myWB = Nothing
            End If
            ' This cleanup is shared by both branches: the progress form, Excel, KillEXCEL and the
            ' connection.
            myV.Close()
            objApp2.quit
            objApp2 = Nothing

            KillEXCEL()
            Settings.connect.Close()
            ' The message names the dated folder that receives the file or files.
            MsgBox("Файлы сохранены в папку " & IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & DateAndTime.Year(Now) & "_" & DateAndTime.Month(Now) & "_" & DateAndTime.Day(Now))
        Catch ex As Exception
            ' The handler closes the connection and the progress form. Excel is left to KillEXCEL.
            Settings.connect.Close()
            myV.Close()
            MsgBox(ex.Message)
            KillEXCEL()
        End Try
    End Sub

    ''' <summary>
    ''' Makes a value fit inside a quoted SQL literal. Convert.ToString turns Nothing or a database
    ''' null into an empty string, and each single quote is doubled, so a'b becomes a''b.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Module
