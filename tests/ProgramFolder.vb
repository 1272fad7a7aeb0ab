Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' Settings takes its paths from the current folder when the module starts, and the modules share
''' that state, so every test runs in this one collection, one at a time, in the folder where the
''' build puts 61.exe, as users start it.
''' </summary>
<CollectionDefinition("Program folder")>
Public Class ProgramFolderCollection
    Implements ICollectionFixture(Of ProgramFolder)
End Class

Public Class ProgramFolder
    Public Sub New()
        Environment.CurrentDirectory = GetType(ProgramFolder).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().
            First(Function(a) a.Key = "ProgramFolder").Value
    End Sub

    ''' <summary>
    ''' Runs check while the file or folder at relativePath of the program folder is moved aside.
    ''' </summary>
    Public Shared Sub Without(relativePath As String, check As Action)
        Dim item As String = Path.Combine(Directory.GetCurrentDirectory(), relativePath)
        Dim aside As String = item & ".aside"
        If Directory.Exists(item) Then Directory.Move(item, aside) Else File.Move(item, aside)
        Try
            check()
        Finally
            If Directory.Exists(aside) Then Directory.Move(aside, item) Else File.Move(aside, item)
        End Try
    End Sub
End Class
