' Helper routines for the rest of the program: database work over the shared OLE DB connection
' `connect` and over ADODB with `connectionString_`, formatting of late-bound Excel worksheets,
' and creation of dated output folders. Routines that use `connect` open it when it is not already
' open and close it when done. Worksheet helpers take the sheet as Object, so every member call is
' resolved at run time. L_СозданиеПодпапки calls L_СозданиеПапки first, so the dated parent folder
' exists before a subfolder is made in it. КварталыВстроку replaces `connectionString_`, which
' changes the database that CFRXLOut reads from.
Imports System.Data.OleDb

Module L_program

    Public mySQL As String
    Public myCommand As OleDbCommand = New OleDbCommand()
    Public rdr As OleDbDataReader
    ''' <summary>
    ''' Reads every row of the result and keeps the value of column kol, so an empty result returns
    ''' "". Any error is shown in a message box, and the value collected so far is returned.
    ''' </summary>
    Public Function Get_Column(kol As Integer) As String
        Dim col_ As String = ""

        Try
            Dim SQLquery As String = ""


            If connect.State <> ConnectionState.Open Then connect.Open()
            Dim cmd As OleDbCommand = New OleDbCommand(SQLquery, connect)


            Dim rdr_ As OleDbDataReader = cmd.ExecuteReader
            Do While rdr_.Read
                ' Each pass overwrites col_, so only the last row's value survives.
                col_ = rdr_.Item(kol)
            Loop
            connect.Close()

        Catch ex As Exception
            connect.Close()
            MsgBox(ex.Message)
        End Try

        Return col_
    End Function
    ''' <summary>
    ''' Bolds row myRow from column myStr1 through myStr2 inclusive; for example (5, 1, 12) bolds
    ''' A5:L5.
    ''' </summary>
    Sub СтрокаЖирно(ByVal myWS As Object, ByVal myRow As Integer, ByVal myStr1 As Integer, ByVal myStr2 As Integer)
        myWS.range(myWS.cells(myRow,myStr1),myWS.cells(myRow,myStr2)).Font.Bold = True    
    End Sub
    ''' <summary>
    ''' Copies the formatting of columns A to L in row mySTR onto the block from (myRow1, myStr1) to
    ''' (myRow2, myStr2). Paste -4122 is Excel's xlPasteFormats and -4142 is
    ''' xlPasteSpecialOperationNone, so values in the target are kept.
    ''' </summary>
    Sub Форматировать(ByVal myWS As Object, ByVal mySTR As Integer, ByVal myRow1 As Integer, ByVal myStr1 As Integer, ByVal myRow2 As Integer, ByVal myStr2 As Integer)    
        myWS.select

        myWS.Range(String.Format("A{0}:L{0}", mySTR)).Copy

        myWS.Range(myWS.Cells(myRow1, myStr1), myWS.Cells(myRow2, myStr2)).PasteSpecial(Paste:=-4122, Operation:=-4142, SkipBlanks:=False, Transpose:=False)

        ' Selecting A1 moves the selection off the pasted block.
        myWS.Range("A1").select

    End Sub

    ''' <summary>
    ''' Gives the rectangle thin continuous lines (LineStyle 1, Weight 2) on Excel border indexes 7
    ''' to 12: left, top, bottom and right edges, plus inside vertical and inside horizontal lines.
    ''' Any error is swallowed, so a failure part way through leaves some borders drawn and nothing
    ''' is reported.
    ''' </summary>
    Sub Сетка(ByVal myWS As Object, ByVal myRow1 As Integer, ByVal myStr1 As Integer, ByVal myRow2 As Integer, ByVal myStr2 As Integer)
        Try
        myWS.select

        myWS.Range(myWS.Cells(myRow1, myStr1), myWS.Cells(myRow2, myStr2)).Select

            With myWS.Range(myWS.Cells(myRow1, myStr1), myWS.Cells(myRow2, myStr2)).Borders(7)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With
            With myWS.Range(myWS.Cells(myRow1, myStr1), myWS.Cells(myRow2, myStr2)).Borders(8)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With
            With myWS.Range(myWS.Cells(myRow1, myStr1), myWS.Cells(myRow2, myStr2)).Borders(9)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With
            With myWS.Range(myWS.Cells(myRow1, myStr1), myWS.Cells(myRow2, myStr2)).Borders(10)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With
            With myWS.Range(myWS.Cells(myRow1, myStr1), myWS.Cells(myRow2, myStr2)).Borders(11)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With
            With myWS.Range(myWS.Cells(myRow1, myStr1), myWS.Cells(myRow2, myStr2)).Borders(12)
                .LineStyle = 1
                .ColorIndex = 0
                .Weight = 2
            End With

            ' Leaves only the top-left cell of the grid selected.
            myWS.Cells(myRow1, myStr1).select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Gets the machine name from the late-bound WScript.Network COM object.
    ''' </summary>
    Function ComputerName() As String
        Dim objNetwork = CreateObject("WScript.Network")
        ComputerName = objNetwork.ComputerName
    End Function

    ''' <summary>
    ''' Gets the logged-on account's user name from the same COM object.
    ''' </summary>
    Function UserName() As String
        Dim objNetwork = CreateObject("WScript.Network")
        UserName = objNetwork.UserName
    End Function

    ''' <summary>
    ''' Pastes the result of sql onto myWS, with its top-left corner at (myRow, myCol), over a
    ''' separate ADODB connection. The result is True when it succeeds and also when sql is empty,
    ''' because nothing is run in that case. It is False after an error has been shown.
    ''' </summary>
    Function CFRXLOut(myWS As Object, sql As String, myRow As Integer, myCol As Integer)
        CFRXLOut = True

        Dim cn_adodb As ADODB.Connection
        cn_adodb = New ADODB.Connection

        Try
            If sql <> "" Then
                cn_adodb.ConnectionString = connectionString_
                cn_adodb.Open()


                Dim rs_adodb As ADODB.Recordset

                rs_adodb = New ADODB.Recordset
                rs_adodb.Open(sql, cn_adodb)

                If rs_adodb.RecordCount <> 0 Then
                    ' CopyFromRecordset writes data rows only, with no column headers, starting at
                    ' the anchor cell.
                    myWS.Cells(myRow, myCol).CopyFromRecordset(rs_adodb)
                End If

                rs_adodb.Close()
                cn_adodb.Close()

            End If

        Catch ex As Exception
            CFRXLOut = False
            ' State is nonzero only if Open succeeded, so the error may have come before or after
            ' the connection opened.
            If cn_adodb.State <> 0 Then cn_adodb.Close()
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Opens in the shell one of three subfolders of the current directory, chosen by index: 0 is
    ''' АрхивыДляПересылки, 1 is Загрузка and 2 is Выходные_документы. It returns "" on success, a
    ''' message when the folder is missing, or the exception text. For example, numFolder 3 throws
    ''' when reading the list and its message is returned.
    ''' </summary>
    Function n_OpenFolder(numFolder As Integer) As String
        Try

            Dim spisokFolder As New List(Of String)
            spisokFolder.Add("АрхивыДляПересылки")
            spisokFolder.Add("Загрузка")
            spisokFolder.Add("Выходные_документы")

            ' The path is built from the current working directory, so it depends on where the
            ' process was started.
            Dim all_filename As String = System.IO.Directory.GetCurrentDirectory() & "\" & spisokFolder(numFolder)
            If System.IO.Directory.Exists(all_filename) Then
                System.Diagnostics.Process.Start(all_filename)
            Else
                n_OpenFolder = "Не существует папки " & all_filename & ". Это не правильно!"
                Exit Function
            End If

            n_OpenFolder = ""

        Catch ex As Exception
            n_OpenFolder = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Writes the formula text into column myCol, starting at myRow and going down, while the cell
    ''' one column to the right has a value. It stops at the first row whose neighbour is empty.
    ''' </summary>
    Sub Нумерация(ByVal myWS As Object, ByVal myRow As Integer, ByVal myCol As Integer)
        Dim iCount As Integer = 0
        While myWS.cells(myRow + iCount, myCol + 1).value IsNot Nothing
            myWS.cells(myRow + iCount, myCol).value = "=ROW(RC[1])-13"

            iCount = iCount + 1
        End While

    End Sub

    ''' <summary>
    ''' Returns myText with every double quote and period removed, and all other characters kept in
    ''' order. For example a."b" becomes ab, and "" gives "". Characters are stored from index 1, so
    ''' slot 0 of text_ stays unused.
    ''' </summary>
    Function Кавычки(ByVal myText As String)
        Dim Len_str As Integer
        Dim text_() As String
        Dim i As Long
        Dim str As String

        Len_str = Len(myText)
        ReDim text_(0 To Len_str)

        For i = 1 To Len_str
            text_(i) = Mid(myText, i, 1)
        Next i

        str = ""
        For i = 1 To Len_str
            If (text_(i) <> """") And (text_(i) <> ".") Then str = str & text_(i)
        Next i

        Кавычки = str

    End Function

    ''' <summary>
    ''' Empties Данные_6ГЛР_3_Местоположение_пп and then refills it with Площадь summed per
    ''' КодСубъектаРФ/КодЛесничества/КодОЗУ from table myTab. Only groups whose КодСубъектаРФ equals
    ''' mySub are kept. The table name is placed directly into the SQL text, and the subject code is
    ''' bound as a parameter. There is no Try, so errors reach the caller.
    ''' </summary>
    Sub ОбновитьТабл_ПП(ByVal mySub As String, ByVal myTab As String)

        Dim str_table As String = String.Format("SELECT D.КодСубъектаРФ, D.КодЛесничества, D.КодОЗУ, Sum(D.Площадь) AS Площадь " & _
                                                "FROM {0} AS D " & _
                                                "GROUP BY D.КодСубъектаРФ, D.КодЛесничества, D.КодОЗУ " & _
                                                "HAVING (((D.КодСубъектаРФ)=?)) ",
                                                myTab)

        If connect.State <> ConnectionState.Open Then connect.Open()
        Dim cmd2 As OleDbCommand = New OleDbCommand()

        cmd2.Connection = connect
        cmd2.CommandText = "delete * FROM Данные_6ГЛР_3_Местоположение_пп "
        cmd2.ExecuteNonQuery()

        cmd2.CommandText = "INSERT INTO Данные_6ГЛР_3_Местоположение_пп " & str_table
        ' OLE DB binds ? by position, so this single value fills the HAVING placeholder. It is
        ' added after the DELETE has run, so that statement had no parameters.
        cmd2.Parameters.AddWithValue("?", mySub)
        cmd2.ExecuteNonQuery()

        connect.Close()

    End Sub

    ''' <summary>
    ''' Makes sure Выходные_документы exists under the current directory, then creates today's
    ''' subfolder named year_month_day without zero padding. For example, month 3 and day 5 give a
    ''' name ending _3_5.
    ''' </summary>
    Sub L_СозданиеПапки() 
        Dim path As String = System.IO.Directory.GetCurrentDirectory()

        If Dir(path & "\Выходные_документы", FileAttribute.Directory) = "" Then MkDir(path & "\Выходные_документы")

        Dim nameFold As String = Year(Now) & "_" & Month(Now) & "_" & Day(Now)
        Dim myFolder As String = Dir(path & "\Выходные_документы\" & nameFold, FileAttribute.Directory)

        Dim answer As Integer
        ' When today's folder already exists, nothing is created.
        If myFolder <> vbNullString Then
            Select Case answer
                Case vbYes
                Case vbNo
                    MsgBox("Операция прервана пользователем.", vbOKOnly)
            End Select
        Else
            MkDir(path & "\Выходные_документы\" & nameFold)
        End If
    End Sub

    ''' <summary>
    ''' Creates nameFolder inside today's dated folder, building the date name the same way as
    ''' L_СозданиеПапки.
    ''' </summary>
    Sub L_СозданиеПодпапки(nameFolder As String) 
        L_СозданиеПапки()

        'Создаем папку в текущей директории exe
        Dim path As String = System.IO.Directory.GetCurrentDirectory() & "\Выходные_документы\" & _
                             Year(Now) & "_" & Month(Now) & "_" & Day(Now)
        Dim myFolder As String = Dir(path & "\" & nameFolder, FileAttribute.Directory)

        ' An existing subfolder is left as it is.
        If myFolder <> vbNullString Then

        Else
            MkDir(path & "\" & nameFolder)
        End If
    End Sub

    ''' <summary>
    ''' Kills every process named Excel, including ones this program did not start, so any unsaved
    ''' work in them is lost.
    ''' </summary>
    Sub KillEXCEL() 
        Dim processes() As System.Diagnostics.Process

        processes = System.Diagnostics.Process.GetProcessesByName("Excel")

        For Each proc As Process In processes
            proc.Kill()
        Next
    End Sub
 
    ''' <summary>
    ''' Deletes all rows of table Tabl, whose name is placed directly into the SQL text. Open runs
    ''' before the Try, so a failure to open reaches the caller.
    ''' </summary>
    Sub ОчиститьТаблицы(ByVal Tabl As String)

        If connect.State <> ConnectionState.Open Then
            connect.Open()
        End If

        Try
            Dim cmd As OleDbCommand
            cmd = New OleDbCommand(String.Format("delete * from  {0}", Tabl), connect)

            cmd.ExecuteNonQuery()

            connect.Close()

        Catch ex As Exception
            connect.Close()
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' For each distinct seven-column location key in Данные_6ГЛР_3_Местоположение_Кварталы, reads
    ''' the matching rows from a fixed .mdb file in the current directory. It builds a comma-joined
    ''' list of their Выделы values and a sum of their Площадь.
    ''' </summary>
    Sub КварталыВстроку()

        Dim SQLquery As String = ""
        Dim str_Conn As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0}; Jet OLEDB:Database Password=<DATABASE_PASSWORD>;"

        Try

            '1 получаем строку подключения, открываем в помощь подчиненную БД
            Dim conn1 As OleDbConnection 'Объявляем переменную на соединение с БД
            Dim rdr_1 As OleDbDataReader 'Для хранения полученных записей
            Dim rdr_2 As OleDbDataReader

            Dim file_write As String = "БД 6 ГЛР 2.2 Ленинградская область Все 2019.mdb"
            Dim connStr As String = String.Format(str_Conn, file_write)
            Dim str_Coord As String
            Dim all_Площадь As Decimal

            conn1 = New OleDbConnection(connStr)
            conn1.Open()

            ' After this line, CFRXLOut connects to this same file.
            connectionString_ = connStr 'присваиваем строку чтения данных

            Dim cmd1 As OleDbCommand

            SQLquery = "SELECT distinct Данные_6ГЛР_3_Местоположение_Кварталы.КодСубъектаРФ, " & _
                       "Данные_6ГЛР_3_Местоположение_Кварталы.КодЛесничества, " & _
                       "Данные_6ГЛР_3_Местоположение_Кварталы.КодОЗУ, " & _
                       "Данные_6ГЛР_3_Местоположение_Кварталы.КодКЗ, " & _
                       "Данные_6ГЛР_3_Местоположение_Кварталы.НаименованиеУчЛесничества, " & _
                       "Данные_6ГЛР_3_Местоположение_Кварталы.Урочище, " & _
                       "Данные_6ГЛР_3_Местоположение_Кварталы.Квартал " & _
                       "FROM Данные_6ГЛР_3_Местоположение_Кварталы;"

            cmd1 = New OleDbCommand(SQLquery, conn1)

            rdr_1 = cmd1.ExecuteReader

            While rdr_1.Read
                str_Coord = ""
                all_Площадь = 0
                SQLquery = "SELECT Данные_6ГЛР_3_Местоположение_Кварталы.Выделы, " & _
                              "Данные_6ГЛР_3_Местоположение_Кварталы.Площадь " & _
                              "FROM Данные_6ГЛР_3_Местоположение_Кварталы " & _
                              " WHERE (((Данные_6ГЛР_3_Местоположение_Кварталы.КодСубъектаРФ)=?) AND ((Данные_6ГЛР_3_Местоположение_Кварталы.КодЛесничества)=?) AND ((Данные_6ГЛР_3_Местоположение_Кварталы.КодОЗУ)=?) AND ((Данные_6ГЛР_3_Местоположение_Кварталы.КодКЗ)=?) AND ((Данные_6ГЛР_3_Местоположение_Кварталы.НаименованиеУчЛесничества)=?) AND ((Данные_6ГЛР_3_Местоположение_Кварталы.Урочище)=?) AND ((Данные_6ГЛР_3_Местоположение_Кварталы.Квартал)=?));"
                cmd1 = New OleDbCommand(SQLquery, conn1)
                ' The seven ? placeholders in the WHERE clause are bound by position, in the same
                ' order as the outer query's columns, so Item(0) through Item(6) line up.
                For iParam As Integer = 0 To 6
                    cmd1.Parameters.AddWithValue("?", rdr_1.Item(iParam))
                Next
                rdr_2 = cmd1.ExecuteReader

                While rdr_2.Read
                    ' A comma goes before each value, so values 1, 2, 3 give ",1,2,3" with a
                    ' leading comma.
                    str_Coord = str_Coord & "," & rdr_2.Item(0)
                    all_Площадь = all_Площадь + rdr_2.Item(1)
                End While

                rdr_2.Close()

            End While

            rdr_1.Close()
            conn1.Close()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Module
