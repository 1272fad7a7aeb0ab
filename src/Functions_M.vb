' Database routines for the desktop app, built on OleDb and a shared module-level connection
' `connect`. They cover the following tasks: choosing an ACE or JET provider, checking that
' folders and files exist, and loading lookup tables and input parameters into globals. They also
' import data from other database files of the same kind, trim the data to the current subject and
' forest, pack the database into a transport file, and write a text protocol. m_Connections must
' run before any routine that uses `connect`. m_ВзятьВходныеДанные fills codeYear, codeSubj,
' codeLesn, nameUcLn and the names, which Импорт and СоздатьПересФайл then read.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Windows.Input

Module Functions_M

    ''' <summary>
    ''' Loads each lookup query into the shared DataSet `ds`. It pairs listDictName(i) with
    ''' listDictQuer(i), so both lists must be the same length; if they differ, nothing is loaded
    ''' and no message is shown.
    ''' </summary>
    Sub m_ВзятьСловариВDataSet()

        Try
            If Not connect.State = ConnectionState.Open Then connect.Open()

            Dim comGlobal As New OleDb.OleDbCommand
            comGlobal.Connection = connect

            Dim da As OleDb.OleDbDataAdapter
            If listDictName.Count = listDictQuer.Count Then
                For i = 0 To listDictName.Count - 1
                    comGlobal.CommandText = listDictQuer.Item(i)
                    da = New OleDb.OleDbDataAdapter(comGlobal)
                    ' Fill into an existing table would add rows to the old ones. Removing the
                    ' table first makes each call start from fresh data.
                    If ds.Tables.Contains(listDictName.Item(i)) Then ds.Tables.Remove(listDictName.Item(i))
                    da.Fill(ds, listDictName.Item(i))
                Next
            End If

            connect.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Reads the first row of _ВходЗапрос into the input globals, in column order: year, subject
    ''' code, subject name, forest code, forest name and the sub-forest name. It returns False on
    ''' the first empty column, so fields before that column stay set and later ones keep their
    ''' earlier value. The Finally block closes the connection on every exit, including the early
    ''' returns.
    ''' </summary>
    Function m_ВзятьВходныеДанные() As Boolean
        Try
            If Not connect.State = ConnectionState.Open Then connect.Open()

            Dim sqlString As String = "SELECT * FROM _ВходЗапрос;"
            Dim dt As New DataTable("tmp")
            Using da As New OleDbDataAdapter(sqlString, connect)
                da.Fill(dt)
            End Using

            ' nameUcLn is not reset here, unlike the five fields above.
            codeYear = ""
            codeSubj = ""
            codeLesn = ""
            nameSubj = ""
            nameLesn = ""

            If dt.Rows.Count = 0 Then
                Return False
            Else
                If dt.Rows(0).Item(0).ToString = "" Then Return False
                codeYear = dt.Rows(0).Item(0).ToString
                If dt.Rows(0).Item(1).ToString = "" Then Return False
                codeSubj = dt.Rows(0).Item(1).ToString
                If dt.Rows(0).Item(2).ToString = "" Then Return False
                nameSubj = dt.Rows(0).Item(2).ToString
                If dt.Rows(0).Item(3).ToString = "" Then Return False
                codeLesn = dt.Rows(0).Item(3).ToString
                If dt.Rows(0).Item(4).ToString = "" Then Return False
                nameLesn = dt.Rows(0).Item(4).ToString
                If dt.Rows(0).Item(5).ToString = "" Then Return False
                nameUcLn = dt.Rows(0).Item(5).ToString
            End If

            connect.Close()

            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Error")
            Return False
        Finally
            connect.Close()
        End Try
    End Function

    ''' <summary>
    ''' Points the ADO.NET |DataDirectory| substitution at the folder holding the running assembly,
    ''' so connection strings that use it resolve there.
    ''' </summary>
    Sub addDataDirectory()
        Dim filePath As String
        filePath = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim folderPath As String = Path.GetDirectoryName(filePath)
        AppDomain.CurrentDomain.SetData("DataDirectory", folderPath)
    End Sub

    Sub m_УдалитьПустышки()
        Try
            Dim cntDel As Integer = 0
            If Not connect.State = ConnectionState.Open Then connect.Open()
            ' Deletes ОЗУ rows that have no Местоположение row with the same subject, district and
            ' ОЗУ code. A failed delete is shown.
            Dim sqlSt As String = "DELETE  DD.* FROM Данные_6ГЛР_1_ОЗУ As DD WHERE КодСубъектаРФ  " & _
                                        "IN (SELECT КодСубъектаРФ FROM (SELECT D6O.* FROM Данные_6ГЛР_1_ОЗУ AS D6O LEFT JOIN Данные_6ГЛР_3_Местоположение AS D6M " & _
                                        "ON D6O.КодСубъектаРФ = D6M.КодСубъектаРФ AND D6O.КодЛесничества = D6M.КодЛесничества AND D6O.КодОЗУ = D6M.КодОЗУ " & _
                                        "WHERE D6M.КодКЗ Is Null) As DP WHERE DD.КодЛесничества=DP.КодЛесничества AND DD.КодОЗУ=DP.КодОЗУ)"
            Dim comGlobal As New OleDb.OleDbCommand(sqlSt, connect)
            ' ExecuteNonQuery returns the number of deleted rows, which is only written to the
            ' console.
            cntDel = comGlobal.ExecuteNonQuery
            Console.WriteLine("Удалено пустых строк: " + cntDel.ToString)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the transport file name from appVersison, the subject, the forest unless it is
    ''' "(Все)", and codeYear. It copies the working database to that name with a .mdb extension,
    ''' compresses it to name.mdb.zip and removes the uncompressed copy.
    ''' </summary>
    Sub СоздатьПересФайл(ByVal nameSub As String, ByVal nameLes As String)
        Try
            Mouse.OverrideCursor = Cursors.Wait
            Dim nameFileArch As String = "БД 6 ГЛР " + appVersison + " " + nameSub + IIf(nameLes <> "(Все)", " " + nameLes, "") + " " + codeYear

            ' Invalid file-name characters are stripped first; apostrophes are removed separately
            ' on the next line.
            nameFileArch = GetValidFileName(nameFileArch)

            Dim nameFileArchFull As String = pathАрхивыДляПересылки & "\" + nameFileArch.Replace("'", "") & ".mdb"
            If File.Exists(nameFileArchFull) Then File.Delete(nameFileArchFull)

            ' A folder with the same full name would block File.Copy, so the user is told to
            ' remove it.
            If Directory.Exists(nameFileArchFull) Then
                Dim str = "В папке АрхивыДляПересылки есть ПАПКА с именем " + nameFileArchFull + vbCrLf +
                    "Удалите ее и снова попробуйте создать архив для пересылки"
                MsgBox(str, MsgBoxStyle.Exclamation, "Ошибка")
                Return
            End If
            File.Copy(appPath + "\" + nameBD, nameFileArchFull)

            Compress(nameFileArchFull)

            File.Delete(nameFileArchFull)

            MsgBox("Создан транспортный файл " + nameFileArchFull + ".zip" + vbCrLf + _
                   " и помещен в папку АрхивыДляПересылки", MsgBoxStyle.Information, "Выполнено")


        Catch ex As Exception
            MsgBox("Ошибка при создании транспортного файла!" + vbCrLf + ex.Message, _
                   MsgBoxStyle.Exclamation, "Ошибка")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Removes every character that Path.GetInvalidFileNameChars reports for the platform. For
    ''' example, "a/b:c" becomes "abc" on Windows.
    ''' </summary>
    Function GetValidFileName(filename_ As String) As String
        Try
            For Each c As Char In Path.GetInvalidFileNameChars()
                filename_ = filename_.Replace(c, "")
            Next
        Catch ex As Exception
            MsgBox(ex.Message, "Error", MsgBoxStyle.Exclamation)
        End Try

        Return filename_
    End Function

    ''' <summary>
    ''' Writes a GZip stream of the file to the same full name plus ".zip", so "x.mdb" gives
    ''' "x.mdb.zip". Hidden files and files already ending in .zip are left alone and produce no
    ''' output.
    ''' </summary>
    Private Sub Compress(nameFile As String)
        Dim fi As FileInfo = New FileInfo(nameFile)
        ' Get the stream of the source file.

        Using inFile As FileStream = fi.OpenRead()
            ' Prevent compressing hidden and already compressed files.
            If (File.GetAttributes(fi.FullName) And FileAttributes.Hidden) <> FileAttributes.Hidden _
                And fi.Extension <> ".zip" Then
                ' Create the compressed file.
                Using outFile As FileStream = File.Create(fi.FullName & ".zip")
                    Using Compress As System.IO.Compression.GZipStream = _
                    New System.IO.Compression.GZipStream(outFile, System.IO.Compression.CompressionMode.Compress)
                        inFile.CopyTo(Compress)
                        Console.WriteLine("Compressed {0} from {1} to {2} bytes.", _
                            fi.Name, fi.Length.ToString(), outFile.Length.ToString())
                    End Using
                End Using
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Imports every .mdb file in pathЗагрузки into the working database. Each file runs in its own
    ''' transaction and gets a block in the load protocol. After all files, rows outside the current
    ''' subject and forest are removed, and if a sub-forest is chosen the three tables are pruned to
    ''' it.
    ''' </summary>
    Sub Импорт(Optional loadAll As Boolean = False)

        Dim flFinded As Boolean = False

        Dim listFile As List(Of String)

        Dim fStr As String = ""
        Dim cntFile As Integer = 0
        Dim cntSuccess As Integer = 0
        Dim cntError As Integer = 0
        Dim lessInfo As String = ""

        Dim cntRow As Integer = 0

        Dim listCodWhere As New List(Of String)
        ' Join keys per table level, indexed 0 to 2. Each level adds its own key to the keys of
        ' the level above.
        listCodWhere.Add("TB2.КодОЗУ = TBL.КодОЗУ AND TB2.КодЛесничества = TBL.КодЛесничества AND TB2.КодСубъектаРФ = TBL.КодСубъектаРФ")
        listCodWhere.Add("TB2.КодКЗ = TBL.КодКЗ AND TB2.КодОЗУ = TBL.КодОЗУ AND TB2.КодЛесничества = TBL.КодЛесничества AND TB2.КодСубъектаРФ = TBL.КодСубъектаРФ")
        listCodWhere.Add("TB2.Квартал = TBL.Квартал AND TB2.Урочище = TBL.Урочище AND TB2.НаименованиеУчЛесничества = " & _
                "TBL.НаименованиеУчЛесничества AND TB2.КодКЗ = TBL.КодКЗ AND TB2.КодОЗУ = TBL.КодОЗУ AND TB2.КодЛесничества = " & _
                "TBL.КодЛесничества AND TB2.КодСубъектаРФ = TBL.КодСубъектаРФ")

        ' {0} is the table, {1} the source file and {2} the join key. The RIGHT JOIN keeps every
        ' source row, and the Is Null test keeps only those with no local row under the same key,
        ' so loadAll appends new rows without touching existing ones.
        Dim sqlInsert As String = "INSERT INTO {0} SELECT TBL.* FROM {0} As TB2 RIGHT JOIN " & _
            " (SELECT * FROM {0} IN '' ';database={1};PWD=<password>')  AS TBL ON {2} WHERE TB2.КодСубъектаРФ Is Null"

        Try
            listFile = Directory.EnumerateFiles(pathЗагрузки).Where(Function(file) file.EndsWith(".mdb")).ToList
            If listFile.Count = 0 Then Throw New Exception("В папке Загрузка нет БД 6 ГЛР для импорта.")
            cntFile = listFile.Count()

            ' Overwrites the protocol so it holds only this run.
            WriterTXT(fileProcolLoad, "", False)

            ' A new JET connection replaces `connect` for the import, whatever provider
            ' m_Connections chose.
            connect = New OleDb.OleDbConnection(connectionStringJET)
            If Not connect.State = ConnectionState.Open Then connect.Open()

            Dim com As New OleDbCommand()
            com.Connection = connect

            For Each fileStr In listFile
                Dim tran As OleDbTransaction = connect.BeginTransaction()
                com.Transaction = tran

                fStr = ""
                ' This Throw leaves the loop, so files after the working database itself are not
                ' processed.
                If appPath + "\" + nameBD = fileStr Then Throw New Exception("Вы пытаетесь загрузить базу из самой в себя")
                ' Returns "" when the file passes. Through ByRef it also sets lessInfo to the
                ' forest code stored in that file.
                fStr = ПроверкаНаДостоверность(fileStr, lessInfo)


                If fStr.Length > 0 Then
                    WriterTXT(fileProcolLoad, "".PadLeft(90, "-"))
                    WriterTXT(fileProcolLoad, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "), Now.ToString("yyyy.MM.dd HH:mm")))
                    WriterTXT(fileProcolLoad, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "), "Импорт информации из 6 ГЛР"))
                    WriterTXT(fileProcolLoad, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "), fileStr))

                    WriterTXT(fileProcolLoad, String.Format("{0}{1}{2}", "ОШИБКА:", "".PadLeft(11, " "), fStr))
                    cntError = cntError + 1
                    tran.Rollback()
                    tran.Dispose()
                Else
                    WriterTXT(fileProcolLoad, "".PadLeft(90, "-"))
                    WriterTXT(fileProcolLoad, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "), Now.ToString("yyyy.MM.dd HH:mm")))
                    WriterTXT(fileProcolLoad, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "), "Импорт информации из 6 ГЛР"))

                    WriterTXT(fileProcolLoad, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "), fileStr))

                    ' When the global forest code is "*", the file's own forest code decides which
                    ' rows are replaced.
                    Dim cLN As String = IIf(codeLesn = "*", lessInfo, codeLesn)
                    Try
                        For Each tableS In listTablesMain
                            cntRow = 0
                            If loadAll Then
                                ' The 13th character of the table name gives its level. In
                                ' Данные_6ГЛР_2_ЦНЛесов it is "2", so the key at index 1 is used.
                                com.CommandText = String.Format(sqlInsert, tableS, fileStr, listCodWhere.Item(Mid(tableS, 13, 1) - 1))
                                com.ExecuteNonQuery()

                            Else
                                ' Both the DELETE and the INSERT below have one positional "?",
                                ' and OleDb binds parameters by order. The single parameter added
                                ' here therefore serves both commands, and with cLN "*" neither
                                ' has one.
                                com.Parameters.Clear()
                                If cLN <> "*" Then com.Parameters.AddWithValue("@КодЛесничества", cLN)

                                ' Without loadAll, the local rows of that forest, or all rows when
                                ' cLN is "*", are deleted and then replaced wholesale from the
                                ' file.
                                com.CommandText = String.Format("DELETE * FROM {0}{1}", tableS, IIf(cLN <> "*", " WHERE КодЛесничества=?", ""))
                                com.ExecuteNonQuery()

                                com.CommandText = String.Format("INSERT INTO {0} SELECT * FROM {0} IN '' ';database={1};PWD=<password>'" + IIf(cLN <> "*", " WHERE КодЛесничества=?", ""), tableS, fileStr)

                                cntRow = cntRow + com.ExecuteNonQuery
                            End If

                            cntFile = cntFile + 1
                        Next

                        tran.Commit()
                        tran.Dispose()

                        WriterTXT(fileProcolLoad, "Успешно")
                        cntSuccess = cntSuccess + 1
                    Catch ex As Exception
                        WriterTXT(fileProcolLoad, "Ошибка! " + ex.Message)
                        tran.Rollback()
                        tran.Dispose()
                    End Try

                End If

            Next

            com.Parameters.Clear()
            com.Parameters.AddWithValue("@КодСубъектаРФ", codeSubj)
            If codeLesn <> "*" Then com.Parameters.AddWithValue("@КодЛесничества", codeLesn)
            ' Removes ОЗУ rows of any other subject, and of any other forest when a specific
            ' forest is chosen.
            com.CommandText = String.Format("DELETE * FROM Данные_6ГЛР_1_ОЗУ WHERE Not (КодСубъектаРФ=?{0})", IIf(codeLesn <> "*", " AND КодЛесничества=?", ""))
            cntFile = com.ExecuteNonQuery

            ' The order matters. Location rows outside the chosen sub-forest go first, then
            ' ЦНЛесов rows left without a location, then ОЗУ rows left without a ЦНЛесов row.
            If nameUcLn <> "Все" Then
                com.Parameters.Clear()
                com.Parameters.AddWithValue("@НаименованиеУчЛесничества", nameUcLn)
                com.CommandText = "DELETE * FROM Данные_6ГЛР_3_Местоположение WHERE НаименованиеУчЛесничества <> ?;"
                cntFile = com.ExecuteNonQuery
                com.Parameters.Clear()

                com.CommandText = "DELETE FROM Данные_6ГЛР_2_ЦНЛесов As D2 " &
                           "WHERE D2.КодКЗ NOT IN ( SELECT D3.КодКЗ FROM Данные_6ГЛР_3_Местоположение As D3 " &
                                                   "WHERE D2.КодОЗУ = D3.КодОЗУ AND D2.КодЛесничества = D3.КодЛесничества " &
                                                       "AND D2.КодСубъектаРФ = D3.КодСубъектаРФ);"

                cntFile = com.ExecuteNonQuery
                com.CommandText = "DELETE FROM Данные_6ГЛР_1_ОЗУ As D1 " &
                                    "WHERE D1.КодОЗУ NOT IN (SELECT D2.КодОЗУ FROM  Данные_6ГЛР_2_ЦНЛесов As D2 " &
                                                            "WHERE D2.КодЛесничества = D1.КодЛесничества " &
                                                                "AND D2.КодСубъектаРФ = D1.КодСубъектаРФ);"
                cntFile = com.ExecuteNonQuery
            End If

            MsgBox("Готово. " + vbCrLf + "Подробности загрузки смотрите в файле ПротоколЗагрузки.txt", MsgBoxStyle.Information, "Загрузка")
        Catch ex As Exception
            MsgBox("Ошибка Импорт 6 ГЛР: " + vbCrLf + ex.Message, MsgBoxStyle.Exclamation, "Oшибка")
        Finally
            ' Opens the protocol in its associated program whether the import succeeded or failed.
            Process.Start(fileProcolLoad)
            connect.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Validates a candidate file and returns "" if it passes, otherwise a message naming the file.
    ''' It requires all of the following: every table in listTablesMain exists, the database code
    ''' equals appCodeBD, the subject equals codeSubj, and the main tables hold at least one row in
    ''' total. codeLesCur receives the file's forest code.
    ''' </summary>
    Function ПроверкаНаДостоверность(ByVal nameFile As String, ByRef codeLesCur As String) As String

        Try
            Dim cntTableCur As Integer = listTablesMain.Count
            Dim cntRow As Integer
            Dim codeBDC As String

            Dim connectCur As New OleDbConnection(String.Format(conStrJET, nameFile))

            Using connectCur
                Try

                    connectCur.Open()

                    Dim tableInitial As DataTable = connectCur.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, _
                                                                                   New Object() {Nothing, Nothing, Nothing, "TABLE"})

                    For i = 0 To tableInitial.Rows.Count - 1
                        For ij = 0 To listTablesMain.Count - 1
                            ' The counter reaches zero only when every name in listTablesMain is
                            ' found among the file's tables.
                            If tableInitial.Rows(i)("TABLE_NAME").ToString = listTablesMain.Item(ij) Then cntTableCur = cntTableCur - 1
                        Next
                    Next

                    If cntTableCur <> 0 Then Return "База не явлется АРМ 6 ГЛР или база повреждена: " + nameFile

                    ' Cross join of Версия and Вход. Every row is checked, and when there are
                    ' several rows the last one sets codeLesCur.
                    Dim command As New OleDbCommand("SELECT Версия.Версия, Версия.КодБазы, Вход.КодСубъектаРФ, Вход.КодЛесничества FROM Версия, Вход;", connectCur)
                    Dim dataReader As OleDbDataReader = command.ExecuteReader()
                    While dataReader.Read()
                        If appCodeBD <> dataReader(1).ToString Then
                            Return "Загружаемый файл не является файлом АРМ 6 ГЛР: " + nameFile
                        End If
                        codeBDC = dataReader(0).ToString
                        If codeSubj <> dataReader(2).ToString Then
                            Return "Загружаемый файл пренадлежит другому субъекту: " + nameFile
                        End If
                        codeLesCur = dataReader(3).ToString
                    End While
                    dataReader.Close()

                    cntRow = 0

                    For Each tableS In listTablesMain
                        ' Counts are summed across all main tables, so a single non-empty table is
                        ' enough to pass the check below.
                        command.CommandText = String.Format("SELECT Count(КодСубъектаРФ) AS [Cnt] FROM {0};", tableS)
                        dataReader = command.ExecuteReader()
                        While dataReader.Read()
                            cntRow = cntRow + dataReader(0)
                        End While
                        dataReader.Close()
                    Next

                    If cntRow = 0 Then Return ("Загружаемый файл не содержит информации по выбранной организации." + nameFile)

                    connectCur.Close()
                Catch ex As Exception
                    Return "Ошибка при проверке БД " + nameFile + vbCrLf + ex.Message
                End Try
            End Using

            Return ""
        Catch ex As Exception
            Return "Ошибка при проверке БД " + nameFile
        End Try

    End Function

    ''' <summary>
    ''' append True appends and False overwrites. Text is written in code page 1251. Failures are
    ''' ignored so that logging never stops an import.
    ''' </summary>
    Public Sub WriterTXT(ByRef nameFile As String, ByRef strNew As String, Optional append As Boolean = True)
        Try
            If Not File.Exists(nameFile) Then
                File.Create(nameFile).Dispose()
            End If
            Using sw As StreamWriter = New StreamWriter(nameFile, append, Encoding.GetEncoding(1251))
                sw.WriteLine(strNew)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds an Access date literal in month/day/year order. Month, Day and Year parse curDate
    ''' using the current culture, so day 5 of month 3 becomes #3/5/yyyy#.
    ''' </summary>
    Function convertDate(ByVal curDate As String) As String

        Return String.Format("#{0}/{1}/{2}#", Month(curDate), Day(curDate), Year(curDate))

    End Function

    ''' <summary>
    ''' Empties every main table in one transaction and truncates the error and load protocols. It
    ''' returns False after a rollback, but the protocol files stay truncated, and a failure in Open
    ''' is not caught here.
    ''' </summary>
    Function m_ClearAllData() As Boolean
        If Not connect.State = ConnectionState.Open Then connect.Open()

        Dim myTrans As OleDbTransaction = Settings.connect.BeginTransaction()

        Dim comGlobal As New OleDbCommand()
        comGlobal.Connection = Settings.connect
        comGlobal.Transaction = myTrans

        Try
            For Each tableS In listTablesMain
                comGlobal.CommandText = String.Format("DELETE * FROM {0}", tableS)
                comGlobal.ExecuteNonQuery()
            Next

            WriterTXT(fileProcolErrors, "", False)
            WriterTXT(fileProcolLoad, "", False)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            myTrans.Rollback()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns "" when the environment is ready, otherwise the message for the first problem found.
    ''' Folders are checked first, then the two templates, then the database. Missing protocol files
    ''' are created rather than reported.
    ''' </summary>
    Function m_CheckImportantThings() As String

        Dim listDirShould As New List(Of String)
        listDirShould.Add(pathЗагрузки)
        listDirShould.Add(pathВыходныеДокументы)
        listDirShould.Add(pathШаблоны)
        listDirShould.Add(pathАрхивыДляПересылки)

        For Each dir As String In listDirShould
            If Not Directory.Exists(dir) Then
                Return String.Format("В папке с программой нет папки {0}! Программа не может корректно работать без нее.", dir)
            End If
        Next

        If Not File.Exists(fileProcolErrors) Then File.Create(fileProcolErrors).Dispose()
        If Not File.Exists(fileProcolLoad) Then File.Create(fileProcolLoad).Dispose()

        If Not File.Exists(pathШаблоны + "\" + Shablon_GLR_sub) Then
            Return "В корневой папке шаблона " + Shablon_GLR_sub
        ElseIf Not File.Exists(pathШаблоны + "\" + Shablon_GLR_lesn) Then
            Return "В корневой папке шаблона " + Shablon_GLR_lesn
        ElseIf Not File.Exists(appPath + "\" + nameBD) Then
            Return "В корневой папке нет базы данных!"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Tries the ACE provider first and falls back to JET. It returns True for ACE and False for
    ''' JET, and connectionString_ records which one is in use. If JET also fails to open, the
    ''' exception reaches the caller.
    ''' </summary>
    Function m_Connections() As Boolean
        Try
            connect = New OleDbConnection(connectionStringACE)
            connect.Open()
            connectionString_ = connectionStringACE
            Return True
        Catch ex As Exception
            connect = New OleDbConnection(connectionStringJET)
            connect.Open()
            connectionString_ = connectionStringJET
            Return False
        End Try
    End Function

End Module
