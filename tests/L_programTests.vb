Imports System.IO
Imports Xunit

<Collection("Program folder")>
Public Class L_programTests

    <Fact>
    Public Sub ReportFileNameLosesQuotesAndPeriods()
        ' Both quote pairs and the period are removed, leaving single spaces between the words.
        Assert.Equal("ООО Лес Север", L_program.Кавычки("ООО ""Лес"". Север"))
    End Sub

    <Fact>
    Public Sub OutputSubfolderIsMadeUnderTodaysFolderOnceAndThenReused()
        ' Month and day are unpadded numbers joined by underscores.
        Dim today As String = Path.Combine(Directory.GetCurrentDirectory(), "Выходные_документы", Now.Year & "_" & Now.Month & "_" & Now.Day)
        ' Removing today's folder makes the first call create it and the second run against an
        ' existing one.
        If Directory.Exists(today) Then Directory.Delete(today, True)

        L_program.L_СозданиеПодпапки("Отчёт")
        L_program.L_СозданиеПодпапки("Отчёт")

        Assert.True(Directory.Exists(Path.Combine(today, "Отчёт")))
    End Sub

    <Fact>
    Public Sub OpeningAFolderReportsAMissingFolderAndAnIndexOutsideTheList()
        ProgramFolder.Without("АрхивыДляПересылки",
            Sub() Assert.Equal("Не существует папки " & Directory.GetCurrentDirectory() & "\АрхивыДляПересылки. Это не правильно!",
                               L_program.n_OpenFolder(0)))

        ' Index 3 is past the list; the test requires only a non-empty message other than the
        ' missing-folder one.
        Dim outside As String = L_program.n_OpenFolder(3)
        Assert.NotEqual("", outside)
        Assert.DoesNotContain("Не существует папки", outside)
    End Sub
End Class
