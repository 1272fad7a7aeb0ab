' Creates the Jet 4.0 database named like the given Jet SQL script (.mdb for .sql), with no password,
' and runs the script's statements, each ending in ";" at the end of a line. Jet is 32-bit:
'   %SystemRoot%\SysWOW64\cscript.exe СоздатьБД.vbs БД_6_ГЛР_2.6.sql
Dim sqlFile, stream, catalog, statement
sqlFile = CreateObject("Scripting.FileSystemObject").GetAbsolutePathName(WScript.Arguments(0))
Set stream = CreateObject("ADODB.Stream")
stream.Charset = "utf-8"
stream.Open
stream.LoadFromFile sqlFile
Set catalog = CreateObject("ADOX.Catalog")
catalog.Create "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Left(sqlFile, Len(sqlFile) - 4) & ".mdb"
For Each statement In Split(Replace(stream.ReadText, vbCr, ""), ";" & vbLf)
    statement = Trim(Replace(statement, vbLf, " "))
    If statement <> "" Then catalog.ActiveConnection.Execute statement
Next
