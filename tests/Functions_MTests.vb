Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Joins the one serial collection whose fixture makes the build's program folder the current
''' directory, which the startup check reads.
''' </summary>
<Collection("Program folder")>
Public Class Functions_MTests

    <Fact>
    Public Sub StartupCheckPassesTheShippedFoldersAndTemplatesAndCreatesTheLogs()
        ' Both logs are deleted first so the later asserts prove the check creates them;
        ' File.Delete does nothing when the file is absent.
        Dim folder As String = Directory.GetCurrentDirectory()
        File.Delete(Path.Combine(folder, "Ошибки.txt"))
        File.Delete(Path.Combine(folder, "ПротоколЗагрузки.txt"))

        ' The database can't be made on this machine, so the check stops there and only there.
        Assert.Equal("В корневой папке нет базы данных!", Functions_M.m_CheckImportantThings())
        ' The test passes only if both logs are made before the check stops at the database.
        Assert.True(File.Exists(Path.Combine(folder, "Ошибки.txt")))
        Assert.True(File.Exists(Path.Combine(folder, "ПротоколЗагрузки.txt")))
    End Sub

    <Fact>
    Public Sub StartupCheckNamesAMissingFolder()
        ' The expected text joins the current folder and the name with a backslash, so the message
        ' path is Windows-style.
        ProgramFolder.Without("Загрузка",
            Sub() Assert.Equal("В папке с программой нет папки " & Directory.GetCurrentDirectory() & "\Загрузка! Программа не может корректно работать без нее.",
                               Functions_M.m_CheckImportantThings()))
    End Sub

    <Fact>
    Public Sub StartupCheckNamesAMissingTemplate()
        ProgramFolder.Without(Path.Combine("Шаблоны", "6-ГЛР_шаблон_суб.xlsx"),
            Sub() Assert.Equal("В корневой папке шаблона 6-ГЛР_шаблон_суб.xlsx", Functions_M.m_CheckImportantThings()))
        ' Each template is restored before the next is moved, so each call sees exactly one
        ' missing template and must name it without its folder.
        ProgramFolder.Without(Path.Combine("Шаблоны", "6-ГЛР_шаблон_лесн.xlsx"),
            Sub() Assert.Equal("В корневой папке шаблона 6-ГЛР_шаблон_лесн.xlsx", Functions_M.m_CheckImportantThings()))
    End Sub

    <Fact>
    Public Sub TransferFileNameLosesTheCharactersAFileNameCantHold()
        ' Only the slash goes; the spaces and the period stay.
        Assert.Equal("БД 6 ГЛР 2.6 ОбластьКрай 2025", Functions_M.GetValidFileName("БД 6 ГЛР 2.6 Область/Край 2025"))
    End Sub

    <Fact>
    Public Sub ImportLogIsOverwrittenOrAppendedInCodePage1251()
        ' A fresh name in the temp folder keeps the log out of the program folder.
        Dim log As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        Dim cp1251 As Encoding = Encoding.GetEncoding(1251)
        Try
            ' False overwrites and True appends, and each write ends its text with a newline.
            Functions_M.WriterTXT(log, "Импорт", False)
            Functions_M.WriterTXT(log, "Успешно", True)
            Assert.Equal(cp1251.GetBytes("Импорт" & Environment.NewLine & "Успешно" & Environment.NewLine), File.ReadAllBytes(log))

            ' False truncates, so only this line remains.
            Functions_M.WriterTXT(log, "Ошибка!", False)
            Assert.Equal(cp1251.GetBytes("Ошибка!" & Environment.NewLine), File.ReadAllBytes(log))
        Finally
            File.Delete(log)
        End Try
    End Sub
End Class
