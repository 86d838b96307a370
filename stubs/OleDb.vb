' Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0), which Mono lacks. It serves the
' members that modXMLSpiegeln calls: the file that the connection string's Data Source names is read
' as DataSet XML, and Fill copies the table that the query names after FROM. A missing file or
' table throws, as Jet would.
Imports System.Data.Common

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend ReadOnly DataSource As String

        Public Sub New(ByVal connectionString As String)
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            DataSource = builder("Data Source")
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly selectCommand As String
        Private ReadOnly connection As OleDbConnection
        Public Property AcceptChangesDuringUpdate As Boolean
        Public Property AcceptChangesDuringFill As Boolean = True

        Public Sub New(ByVal selectCommand As String, ByVal connection As OleDbConnection)
            Me.selectCommand = selectCommand
            Me.connection = connection
        End Sub

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Dim database As New DataSet
            database.ReadXml(connection.DataSource)
            Dim tableName As String = Split(selectCommand, " from ", , CompareMethod.Text)(1).Trim()
            If Not database.Tables.Contains(tableName) Then
                Throw New DataException("The table " & tableName & " is not in " & connection.DataSource)
            End If
            Dim table As DataTable = database.Tables(tableName).Copy()
            table.TableName = srcTable
            If AcceptChangesDuringFill Then table.AcceptChanges()
            dataSet.Tables.Add(table)
            Return table.Rows.Count
        End Function
    End Class
End Namespace
