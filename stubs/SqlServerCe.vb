' Stand-in for System.Data.SqlServerCe (SQL Server Compact), which no registry serves and which
' runs only on Windows. It hands every call on to SQLite through Microsoft.Data.Sqlite, so the
' catalog SessionsData.sdf is a SQLite file. Only the members that the viewer's windows call.
Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Inherits SqliteConnection

        Public Sub New(ByVal connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class

    Public Class SqlCeCommand
        Inherits SqliteCommand
    End Class

    Public Class SqlCeDataAdapter
        Public Property SelectCommand As SqlCeCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As SqlCeConnection)
            SelectCommand = New SqlCeCommand With {.CommandText = selectCommandText, .Connection = selectConnection}
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return Fill(dataSet, "Table")
        End Function

        ' Opens and closes the connection when it finds it closed. A column declared bit comes
        ' back as Boolean, as SQL Server Compact gives it; the others keep SQLite's values.
        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Dim connection = SelectCommand.Connection
            Dim wasClosed = connection.State = ConnectionState.Closed
            If wasClosed Then connection.Open()
            Try
                Using reader = SelectCommand.ExecuteReader()
                    Dim table = dataSet.Tables.Add(srcTable)
                    For i = 0 To reader.FieldCount - 1
                        Dim isBit = String.Equals(reader.GetDataTypeName(i), "bit", StringComparison.OrdinalIgnoreCase)
                        table.Columns.Add(reader.GetName(i), If(isBit, GetType(Boolean), GetType(Object)))
                    Next
                    Dim values(reader.FieldCount - 1) As Object
                    While reader.Read()
                        reader.GetValues(values)
                        table.Rows.Add(values)
                    End While
                    Return table.Rows.Count
                End Using
            Finally
                If wasClosed Then connection.Close()
            End Try
        End Function
    End Class

End Namespace
