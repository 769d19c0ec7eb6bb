''' <summary>
''' One of the program's two Access databases, opened through OLE DB with the connection string
''' that DatabaseOk puts into My.Settings.
''' </summary>
Public Class AccessDatabase
    Private ReadOnly ConnectionSetting As String

    Public Sub New(ConnectionSetting As String)
        Me.ConnectionSetting = ConnectionSetting
    End Sub

    ' Runs a query, or a statement that returns no rows, and gives its rows.
    Public Function DT(Sql As String) As DataTable
        Dim Table As New DataTable
        Using Connection As New OleDbConnection(My.Settings(ConnectionSetting))
            Connection.Open()
            Call New OleDbDataAdapter(Sql, Connection).Fill(Table)
        End Using
        Return Table
    End Function

    Public Sub Update(Sql As String)
        Using Connection As New OleDbConnection(My.Settings(ConnectionSetting))
            Connection.Open()
            Call New OleDbCommand(Sql, Connection).ExecuteNonQuery()
        End Using
    End Sub
End Class

Public Module Databases
    Public SDSdb As New AccessDatabase("MideDexShipConnection")
    Public ManifestDB As New AccessDatabase("ManifestConnection")
End Module
