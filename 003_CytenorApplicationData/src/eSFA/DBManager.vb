Imports System.Configuration

Namespace Global.Cytenor.Application.eSFA.Data

    ''' <summary>
    ''' The eSFA database: SQL Server at the appSetting "ConnectionString". Gives the services
    ''' the public forms of the queries and statements of Cytenor.Data.DBManager.
    ''' </summary>
    Public Class DBManager
        Inherits Cytenor.Application.Data.DBManager

        ''' <summary>
        ''' DBManagerTests seeds rows (name, value) in T_SEQUENCE for GetSequenceValue.
        ''' </summary>
        Public Overrides ReadOnly Property SequenceTableName() As String
            Get
                Return "T_SEQUENCE"
            End Get
        End Property

        Protected Overrides ReadOnly Property ConnectionString() As String
            Get
                ' The setting is read on every access. A missing key gives Nothing, as AppSettings
                ' does.
                Return ConfigurationManager.AppSettings("ConnectionString")
            End Get
        End Property

        Protected Overrides ReadOnly Property DatabaseEngine() As Cytenor.Data.DatabaseEngine
            Get
                Return Cytenor.Data.DatabaseEngine.MSSQL
            End Get
        End Property

        ''' <summary>The query's rows as a table named tableName; with blnCrearComandos the update commands are built too (the table needs a key).</summary>
        Public Overloads Function GetDatatable(ByVal sql As String, ByVal blnCrearComandos As Boolean, ByVal tableName As String, Optional ByVal intIdTransaccion As Integer = -1) As DataTable
            Dim adap As IDbDataAdapter = Nothing
            Dim ds As DataSet = GetDataset(sql, blnCrearComandos, adap, intIdTransaccion)
            ' Only the first table of the result is kept. If the DataSet has no table, Tables(0)
            ' throws.
            Dim dt As DataTable = ds.Tables(0)
            ' A DataTable may belong to only one DataSet, so it is removed first, which lets the
            ' GetDataset overload below add it to a new one.
            ds.Tables.Remove(dt)
            dt.TableName = tableName
            Return dt
        End Function

        ''' <summary>
        ''' Both shorter overloads name the table "Table" and pass no transaction id, so the default
        ''' -1 applies.
        ''' </summary>
        Public Overloads Function GetDatatable(ByVal sql As String, ByVal blnCrearComandos As Boolean) As DataTable
            Return GetDatatable(sql, blnCrearComandos, "Table")
        End Function

        Public Overloads Function GetDatatable(ByVal sql As String) As DataTable
            Return GetDatatable(sql, False, "Table")
        End Function

        ''' <summary>
        ''' ExecuteInsert, ExecuteUpdate, ExecuteDelete and ExecuteNonQuery all pass the text
        ''' unchanged to ExecuteSQLString and return its count. Only the name tells the statements
        ''' apart.
        ''' </summary>
        Public Function ExecuteInsert(ByVal sql As String, Optional ByVal intIdTransaccion As Integer = -1) As Long
            Return ExecuteSQLString(sql, intIdTransaccion)
        End Function

        Public Function ExecuteUpdate(ByVal sql As String, Optional ByVal intIdTransaccion As Integer = -1) As Long
            Return ExecuteSQLString(sql, intIdTransaccion)
        End Function

        Public Function ExecuteDelete(ByVal sql As String, Optional ByVal intIdTransaccion As Integer = -1) As Long
            Return ExecuteSQLString(sql, intIdTransaccion)
        End Function

        Public Overloads Function ExecuteNonQuery(ByVal sql As String, Optional ByVal intIdTransaccion As Integer = -1) As Long
            Return ExecuteSQLString(sql, intIdTransaccion)
        End Function

        ''' <summary>
        ''' This passes straight to the base GetString, with intIdTransaccion optional and
        ''' defaulting to -1.
        ''' </summary>
        Public Overloads Function GetString(ByVal sql As String, Optional ByVal intIdTransaccion As Integer = -1) As String
            Return MyBase.GetString(sql, intIdTransaccion)
        End Function

        ''' <summary>The query built on Query, as a DataSet named dataSetName in namespace ns with one table named tableName.</summary>
        Public Overloads Function GetDataset(ByRef dataSetName As String, ByRef ns As String, ByRef tableName As String, Optional ByVal intIdTransaccion As Integer = -1) As DataSet
            ' This runs whatever has been built on Query so far. The ByRef arguments are only read
            ' here and in the overload below.
            Return GetDataset(Query.GetQueryString(), dataSetName, ns, tableName, intIdTransaccion)
        End Function

        Public Overloads Function GetDataset(ByVal sql As String, ByRef dataSetName As String, ByRef ns As String, ByRef tableName As String, Optional ByVal intIdTransaccion As Integer = -1) As DataSet
            ' The DataSet takes the name and namespace given, and its only table comes from
            ' GetDatatable without update commands.
            Dim ds As New DataSet(dataSetName)
            ds.Namespace = ns
            ds.Tables.Add(GetDatatable(sql, False, tableName, intIdTransaccion))
            Return ds
        End Function

        ''' <summary>The prefix (database.schema) that qualifies the company's ERP tables: T_SYSTEM_COMPANY.USER_DB.</summary>
        Public Function GetUserDB(ByVal companyId As String, Optional ByVal intIdTransaccion As Integer = -1) As String
            ' Me(intIdTransaccion) gives the connection of an open transaction. When there is
            ' none, a connection is opened here and disposed in Finally, while a transaction's
            ' connection is left open for it to use.
            Dim connection As IDbConnection = Me(intIdTransaccion)
            Dim own As Boolean = connection Is Nothing
            If own Then
                connection = Factory.GetConnection()
                connection.Open()
            End If
            Try
                Dim cmd As IDbCommand = Factory.GetCommand("SELECT USER_DB FROM T_SYSTEM_COMPANY WHERE SYSTEM_COMPANY_ID = @company", connection)
                ' The command must join the transaction that owns its connection, so
                ' DarTransaccion gets the same id.
                cmd.Transaction = Transaction.DarTransaccion(intIdTransaccion)
                ' companyId goes in as a parameter rather than into the text, so quotes in it need
                ' no doubling.
                Dim p As IDataParameter = Factory.GetParameter()
                p.ParameterName = "@company"
                p.Value = companyId
                cmd.Parameters.Add(p)
                Dim value As Object = cmd.ExecuteScalar()
                ' A missing row and a NULL USER_DB both give "". Otherwise the value is trimmed,
                ' so "ERP.dbo  " becomes "ERP.dbo".
                If value Is Nothing OrElse value Is DBNull.Value Then Return ""
                Return Convert.ToString(value).Trim()
            Finally
                If own Then connection.Dispose()
            End Try
        End Function

    End Class

End Namespace
