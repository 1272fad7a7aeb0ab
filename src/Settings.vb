' Holds the program's shared state as module-level globals: title and version text, OLE DB
' connection string templates, folder and protocol-file paths under the working directory, the
' shared DataSet with its dictionary table names and SQL, and workbook template names.
' Window_Settings reads ds, connect and the title fields from here.
Imports System
Imports System.Data
Imports System.Windows
Imports System.Data.OleDb
Imports System.Windows.Controls


Module Settings
    Public appTitle As String = "АРМ 6 ГЛР"
    ''' <summary>
    ''' Also concatenated into strНадписьОбОрганизации when the module initializes, so changing it
    ''' later does not update that string.
    ''' </summary>
    Public appVersison As String = "2.6"
    Public cdApp As String = ""
    Public strComment As String = "Сведения об особо защитных участках лесов (ОЗУ)"
    Public appCodeBD As String = "62"
    Public strНадписьОбОрганизации As String = "© ФГБУ «Brinevik», 2025 (версия " & appVersison & ") " & vbNewLine & "Инф. поддержка (000) 000-00-00 доб. 0000"

    Public nameBD As String = "БД_6_ГЛР_2.6.mdb"
    ''' <summary>
    ''' {0} takes the database path; the Jet template wraps it in quotes while the ACE template does
    ''' not.
    ''' </summary>
    Public conStrACE As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0}; Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;"
    Public conStrJET As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='{0}';Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;"
    ''' <summary>
    ''' Formatted once at initialization with the bare file name, so a later change to nameBD does
    ''' not reach either connection string.
    ''' </summary>
    Public connectionStringACE As String = String.Format(conStrACE, nameBD)
    Public connectionStringJET As String = String.Format(conStrJET, nameBD)

    Public connect As OleDbConnection
    Public connectionString_ As String
    Public codeSubj As String = "", codeLesn As String = "", nameSubj As String = "", nameLesn As String = "", nameUcLn As String = ""
    Public codeYear As String = ""

    ''' <summary>
    ''' CurrentDirectory is read when the module initializes, so every path below follows the
    ''' working directory at that moment, which need not be the executable's folder.
    ''' </summary>
    Public appPath As String = System.Environment.CurrentDirectory
    Public pathЗагрузки As String = appPath & "\Загрузка"
    Public pathАрхивыДляПересылки As String = appPath & "\АрхивыДляПересылки"
    Public pathВыходныеДокументы As String = appPath & "\Выходные_документы"
    Public pathШаблоны As String = appPath & "\Шаблоны"
    Public fileProcolErrors As String = appPath & "\Ошибки.txt"
    Public fileProcolLoad As String = appPath & "\ПротоколЗагрузки.txt"
    Public fileErrors As String = appPath & "\ПротоколОшибок.txt"

    Public listTablesMain As New List(Of String) From {"Данные_6ГЛР_1_ОЗУ", "Данные_6ГЛР_2_ЦНЛесов", "Данные_6ГЛР_3_Местоположение"}
    Public ds As New DataSet
    Public isDirty As Boolean 'Changes

    ''' <summary>
    ''' Eight names for tables in ds, one per query in listDictQuer at the same position;
    ''' Window_Settings looks up several of them by these exact names.
    ''' </summary>
    Public listDictName As New List(Of String) From {
        "Словарь_Лесничеств",
        "Словарь_ЛесничествВсе",
        "Словарь_СубъектовРФ",
        "Словарь_УчастковыхЛесничеств",
        "Словарь_УчастковыхЛесничествВсе",
        "Сп_КатегорииЗемель",
        "Сл_ОЗУ",
        "Сл_Год"
    }

    ''' <summary>
    ''' The second query unions each subject's forestries with one extra row per subject whose code
    ''' is '*' and name 'Все', so subject 10 yields its forestries plus (10, '*', 'Все'); UNION also
    ''' drops duplicate rows.
    ''' </summary>
    Public listDictQuer As New List(Of String) From {
        "SELECT КодСубъектаРФ, КодЛесничества, НаименованиеЛесничества FROM Словарь_Лесничеств ORDER BY НаименованиеЛесничества;",
        "SELECT СловарьЛесничеств.КодСубъектаРФ, СловарьЛесничеств.КодЛесничества, СловарьЛесничеств.НаименованиеЛесничества FROM (SELECT СловарьЛесничеств.КодСубъектаРФ, СловарьЛесничеств.КодЛесничества, СловарьЛесничеств.НаименованиеЛесничества, * FROM (SELECT КодСубъектаРФ, КодЛесничества, НаименованиеЛесничества FROM Словарь_Лесничеств UNION SELECT КодСубъектаРФ, '*' AS КодЛесничества, 'Все' AS НаименованиеЛесничества FROM Словарь_СубъектовРФ)  AS СловарьЛесничеств ORDER BY СловарьЛесничеств.КодСубъектаРФ, СловарьЛесничеств.КодЛесничества) AS СловарьЛесничеств;",
        "SELECT КодСубъектаРФ, НаименованиеСубъектаРФ FROM Словарь_СубъектовРФ ORDER BY НаименованиеСубъектаРФ;",
        "SELECT КодСубъектаРФ, КодЛесничества, НаименованиеУчЛесничества FROM Словарь_УчастковыхЛесничеств ORDER BY НаименованиеУчЛесничества;",
        "SELECT КодСубъектаРФ, КодЛесничества, НаименованиеУчЛесничества FROM _СловарьУчЛесничеств;",
        "SELECT КодКЗ, НаименованиеКЗ FROM Сп_КатегорииЗемель;",
        "SELECT КодОЗУ, НаименованиеОЗУ FROM Сл_ОЗУ ORDER BY КодОЗУ;",
        "SELECT Год FROM Сл_Год;"
    }

    Public Shablon_GLR_sub As String = "6-ГЛР_шаблон_суб.xlsx"
    Public Shablon_GLR_lesn As String = "6-ГЛР_шаблон_лесн.xlsx"

    Public myWB As Object = New Object() 'Новая рабочая книга
    Public myWS As Object = New Object() 'Рабочий лист
End Module
