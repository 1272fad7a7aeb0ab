' Stand-in for Microsoft ActiveX Data Objects (ADODB), a Windows COM library that the .NET SDK's
' MSBuild cannot reference (MSB4803). It holds only the members that L_program.CFRXLOut calls and
' does their work through System.Data.OleDb on the same connection string. Visual Studio's MSBuild
' builds 61.vbproj against the real library instead, which Excel's CopyFromRecordset needs.
Imports System.Data.OleDb

Public Class Connection
    Public Property ConnectionString As String
    Friend Property oleDbConnection As OleDbConnection

    Public Sub Open()
        oleDbConnection = New OleDbConnection(ConnectionString)
        oleDbConnection.Open()
    End Sub

    Public Sub Close()
        If oleDbConnection IsNot Nothing Then oleDbConnection.Close()
    End Sub

    Public ReadOnly Property State As Integer
        Get
            Return If(oleDbConnection IsNot Nothing AndAlso oleDbConnection.State = ConnectionState.Open, 1, 0)
        End Get
    End Property
End Class

Public Class Recordset
    Private rows As DataTable

    Public Sub Open(source As Object, activeConnection As Object)
        rows = New DataTable()
        Using adapter As New OleDbDataAdapter(CStr(source), CType(activeConnection, Connection).oleDbConnection)
            adapter.Fill(rows)
        End Using
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            Return rows.Rows.Count
        End Get
    End Property

    Public Sub Close()
        rows = Nothing
    End Sub
End Class
