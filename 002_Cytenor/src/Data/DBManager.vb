Imports Cytenor.Data.Dialects
Imports CarlosAg.ExcelXmlWriter
Namespace Data
    ''' <summary>
    ''' Abstract base that ties one QueryBuilder, DBCentinel, DBTransaction and DBFormatter to this
    ''' instance. Each of them receives Me. Subclasses supply the connection string, the engine and
    ''' the sequence table name that the shared query, import and sequence code depends on.
    ''' </summary>
    Public MustInherit Class DBManager


#Region "Propiedades"

        ''' <summary>
        ''' Maps transaction ids to their connection (DarConexion) and their transaction object
        ''' (DarTransaccion). Every Get/Execute method below passes its id to it.
        ''' </summary>
        Public ReadOnly Property Transaction() As DBTransaction
            Get
                Return _Transaction
            End Get
        End Property

        ''' <summary>
        ''' Shared builder whose current text is consumed by the parameterless GetDataset,
        ''' GetDatatable, GetString and ExecuteNonQuery.
        ''' </summary>
        Public ReadOnly Property Query() As QueryBuilder
            Get
                Return _Query
            End Get
        End Property
        ''' <summary>
        ''' Source of connections, commands, data adapters, command builders and the SQL dialect for
        ''' this instance.
        ''' </summary>
        Public ReadOnly Property Factory() As DBCentinel
            Get
                Return _Factory
            End Get
        End Property
        Public ReadOnly Property Formatter() As DBFormatter
            Get
                Return _DBFormatter
            End Get
        End Property

        Private _Query As QueryBuilder
        Private _Factory As DBCentinel
        Private _Transaction As DBTransaction
        ''' <summary>
        ''' Returned by the default indexer for id -1. This class sets it only to Nothing in the
        ''' constructor. While it is Nothing, each method creates its own connection for id -1 and
        ''' disposes it afterwards.
        ''' </summary>
        Friend _ActiveConnection As IDbConnection

        ''' <summary>
        ''' Every query is passed through its Transform before execution. It also supplies the date
        ''' and time formats exposed below.
        ''' </summary>
        Friend SQLDialect As IDialect

        Friend _DBFormatter As DBFormatter
#End Region


        ''' <summary>
        ''' Factory must be assigned before SQLDialect is read from it. The formatter is created
        ''' last, after the dialect is in place.
        ''' </summary>
        Public Sub New()
            _Query = New QueryBuilder(Me)
            _Factory = New DBCentinel(Me)
            _Transaction = New DBTransaction(Me)
            _ActiveConnection = Nothing
            SQLDialect = Factory.GetSQLDialect()
            _DBFormatter = New DBFormatter(Me)
        End Sub
        Protected Friend ReadOnly Property DateSystemFormat() As String
            Get
                Return SQLDialect.DateSystemFormat
            End Get
        End Property
        Protected Friend ReadOnly Property TimeSystemFormat() As String
            Get
                Return SQLDialect.TimeSystemFormat
            End Get
        End Property
        ''' <summary>
        ''' Per-instance record of the last value handed out for each sequence name. The MSSQL
        ''' branch of GetSequenceValue uses it to refuse a value this instance has already returned.
        ''' </summary>
        Dim lsSecuencias As SortedList(Of String, Int64) = New SortedList(Of String, Int64)
        ''' <summary>
        ''' On MSSQL, reads value+1 for the named row of SequenceTableName on a private connection.
        ''' It checks that value against lsSecuencias, then runs an UPDATE that adds one to the
        ''' stored value. Example: the row holds 41, so 42 is read; if the cache holds 42 or more
        ''' the whole method is called again, otherwise 42 is cached, the row becomes 42 and "42" is
        ''' returned. On Oracle it returns sequence.nextval as text, or "" on any error. Other
        ''' engines return Nothing.
        ''' </summary>
        Public Function GetSequenceValue(ByVal sequenceName As String) As String
            Dim strsql As String
            Select Case Me.DatabaseEngine
                Case DatabaseEngine.MSSQL
                    Dim sql As New Text.StringBuilder
                    ' This connection is not tied to any DBTransaction, so the read and the
                    ' increment run outside any transaction the caller may hold.
                    Dim conn As IDbConnection = Factory.GetConnection
                    Dim intinicial As Int64
                    conn.Open()
                    Try

                        sql.Append("SELECT value+1 FROM ")
                        sql.Append(SequenceTableName)
                        sql.Append(" WHERE name = '")
                        ' Doubling single quotes keeps the name a single SQL string literal.
                        sql.Append(sequenceName.Replace("'", "''"))
                        sql.Append("'")

                        ' Any failure here, including a name with no row or a non-numeric result,
                        ' closes the connection and restarts the method from the beginning.
                        intinicial = Convert.ToInt64(GetStringWithoutTransaction(sql.ToString, conn))

                    Catch ex As Exception

                        conn.Close()
                        conn.Dispose()

                        Return GetSequenceValue(sequenceName)
                    End Try
                    ' Si el valor de secuencia obtenido ya existe repetir proceso
                    Try
                        ' A value counts as new only if it is greater than the one last cached for
                        ' this name; otherwise the connection is dropped and the method retries.
                        If lsSecuencias.ContainsKey(sequenceName) Then
                            ' Guardar el nuevo valor de secuencia
                            If intinicial <= lsSecuencias(sequenceName) Then
                                conn.Close()
                                conn.Dispose()
                                Return GetSequenceValue(sequenceName)
                            End If
                            If intinicial <= lsSecuencias(sequenceName) Then
                                conn.Close()
                                conn.Dispose()
                                Return GetSequenceValue(sequenceName)
                            End If
                            If intinicial = lsSecuencias(sequenceName) Then
                                conn.Close()
                                conn.Dispose()
                                Return GetSequenceValue(sequenceName)
                            End If
                            ' The accepted value becomes the new mark for this name.
                            lsSecuencias(sequenceName) = intinicial
                        Else
                            Try
                                ' The ContainsKey guard keeps Add from throwing on a duplicate
                                ' key. Any exception in this block also leads to a retry.
                                If Not lsSecuencias.ContainsKey(sequenceName) Then
                                    lsSecuencias.Add(sequenceName, intinicial)
                                End If
                            Catch ex As Exception
                                conn.Close()
                                conn.Dispose()
                                Return GetSequenceValue(sequenceName)
                            End Try

                        End If
                    Catch ex As Exception
                        conn.Close()
                        conn.Dispose()
                        Return GetSequenceValue(sequenceName)
                    End Try
                    ' Reuses the builder. The UPDATE moves the stored value up to the number just
                    ' read, so the next call reads one higher.
                    sql.Length = 0
                    sql.Append("UPDATE ")
                    sql.Append(SequenceTableName)
                    sql.Append(" SET value = value+1  WHERE name = '")
                    sql.Append(sequenceName.Replace("'", "''"))
                    sql.Append("'")
                    ExecuteWithoutTransaction(sql.ToString, conn)
                    conn.Close()
                    conn.Dispose()
                    Return intinicial.ToString
                Case DatabaseEngine.Oracle
                    ' The name is concatenated unquoted, so it must be a plain Oracle sequence
                    ' identifier.
                    strsql = "Select " & sequenceName & ".nextval from dual"

                    Dim cmd As IDbCommand = Factory.GetCommand()
                    cmd.Connection = Factory.GetConnection()
                    Dim intRet As String = ""
                    Try
                        cmd.Connection.Open()
                        cmd.CommandText = strsql
                        Dim reader As IDataReader = cmd.ExecuteReader()
                        If reader.Read Then
                            intRet = reader.GetValue(0).ToString
                        End If
                        reader.Close()
                        reader.Dispose()
                    Catch ex As Exception
                        ' Errors are swallowed; callers receive "" instead of an exception.
                        intRet = ""
                    Finally
                        ' The connection is closed whether or not the read succeeded.
                        cmd.Connection.Close()
                    End Try
                    Return intRet
            End Select
            ' Reached only for engines other than MSSQL and Oracle.
            Return Nothing
        End Function
#Region "Get... Execute...."

        ''' <summary>
        ''' Runs whatever Query currently holds. An id of -1 means no transaction: the default
        ''' connection, or a fresh one if that is Nothing.
        ''' </summary>
        Public Function GetDataset(Optional ByVal intIdTransaccion As Integer = -1) As System.Data.DataSet
            Return GetDataset(Query.GetQueryString(), intIdTransaccion)
        End Function
        Public Function GetDatatable(Optional ByVal intIdTransaccion As Integer = -1) As System.Data.DataTable
            Return GetDatatable(Query.GetQueryString(), intIdTransaccion)
        End Function
        Public Function GetString(Optional ByVal intIdTransaccion As Integer = -1) As String
            Return GetString(Query.GetQueryString(), intIdTransaccion)
        End Function
        ''' <summary>
        ''' Adds From(tableName) and the condition 1 = 0 to the shared Query, so the result has the
        ''' table's columns but no rows.
        ''' </summary>
        Public Function GetTableSchema(ByVal tableName As String, Optional ByVal intIdTransaccion As Integer = -1) As DataTable
            Query.From(tableName)
            Query.Where("1", QueryBuilder.RelOps.Equals, "0")
            Return GetDatatable(intIdTransaccion)
        End Function
        ''' <summary>
        ''' Returns the affected-row count reported by ExecuteSQLString.
        ''' </summary>
        Public Function ExecuteNonQuery(Optional ByVal intIdTransaccion As Integer = -1) As Long
            Return ExecuteSQLString(Query.GetQueryString(), intIdTransaccion)
        End Function


#End Region
#Region "Internal methods to support ""public"" querying and statement execution "

        ''' <summary>
        ''' Wraps the single table from GetDatatable in a new DataSet. This works only because
        ''' GetDatatable detaches its table from the temporary DataSet. It also switches the calling
        ''' thread's culture to es-GT for everything that runs afterwards on that thread.
        ''' </summary>
        Protected Function GetDataset(ByVal qry As String, Optional ByVal intIdTransaccion As Integer = -1) As DataSet
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")
            Dim ds As New DataSet
            ds.Tables.Add(GetDatatable(qry, intIdTransaccion))
            Return ds
        End Function


        ''' <summary>
        ''' Picks the connection: if Me(id) is Nothing, it uses a new unopened connection from
        ''' Factory, which Fill opens and closes itself; otherwise it uses the transaction's
        ''' connection. The command is bound to the transaction for the same id. The filled table is
        ''' removed from its temporary DataSet so callers can add it to another DataSet.
        ''' </summary>
        Protected Function GetDatatable(ByVal qry As String, Optional ByVal intIdTransaccion As Integer = -1) As DataTable
            Dim adap As IDbDataAdapter = Nothing
            Dim connection As IDbConnection = Nothing
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")
            Try
                qry = SQLDialect.Transform(qry)

                If Me(intIdTransaccion) Is Nothing Then
                    connection = Factory.GetConnection
                Else
                    connection = Me(intIdTransaccion)
                End If
                adap = Factory.GetDataAdapter(qry, connection)
                adap.SelectCommand.Transaction = Transaction.DarTransaccion(intIdTransaccion)
                Dim ds As New DataSet
                adap.MissingSchemaAction = MissingSchemaAction.Add
                adap.Fill(ds)
                Dim dt As DataTable = ds.Tables(0)
                ds.Tables.Remove(ds.Tables(0))
                Return dt
            Catch ex As Exception
                ' Err.Raise throws, replacing the original exception with a VB error whose source
                ' is "GetDataTable" and whose description is the original message.
                Err.Raise(Err.Number, "GetDataTable", ex.Message)
            Finally
                ' Only a connection this method created is disposed. Transaction connections
                ' remain owned by DBTransaction.
                If Me(intIdTransaccion) Is Nothing Then
                    connection.Dispose()
                End If
                adap = Nothing

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Like the command-building GetDataset, but it maps the adapter's default "Table" to
        ''' tableName. It also returns the adapter and connection ByRef with no cleanup, so the
        ''' caller can later call Update on them and must dispose the connection. import_file
        ''' depends on this.
        ''' </summary>
        Protected Function GetDatasetParaImportXML(ByVal qry As String, ByVal blnCrearComandos As Boolean, ByRef adap As IDbDataAdapter, ByVal intIdTransaccion As Integer,
           ByRef connection As IDbConnection, _
           ByVal tableName As String) As DataSet
            adap = Nothing

            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")
            Try
                qry = SQLDialect.Transform(qry)

                If Me(intIdTransaccion) Is Nothing Then
                    connection = Factory.GetConnection
                Else
                    connection = Me(intIdTransaccion)
                End If


                adap = Factory.GetDataAdapter(qry, connection)
                ' The mapping names the filled table tableName, and adap.Update later maps that
                ' table back to the source.
                adap.TableMappings.Add("Table", tableName)

                ' The command builder derives INSERT, UPDATE and DELETE statements from the
                ' SELECT. Those commands are generated only when blnCrearComandos is True.
                Dim cb As System.Data.Common.DbCommandBuilder = Factory.GetCommandBuilder(adap)
                Dim ds As New DataSet

                adap.MissingSchemaAction = MissingSchemaAction.Add
                adap.Fill(ds)
                If blnCrearComandos = True Then
                    adap.UpdateCommand = cb.GetUpdateCommand
                    adap.InsertCommand = cb.GetInsertCommand
                    adap.DeleteCommand = cb.GetDeleteCommand
                End If


                Return ds
            Catch ex As Exception

                Err.Raise(Err.Number, "GetDataTable", ex.Message)

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Fills a DataSet from qry on the transaction's connection, or on a new one that is
        ''' disposed in Finally. When blnCrearComandos is True, it generates update, insert and
        ''' delete commands on the adapter.
        ''' </summary>
        Protected Function GetDataset(ByVal qry As String, ByVal blnCrearComandos As Boolean, ByRef adap As IDbDataAdapter, ByVal intIdTransaccion As Integer) As DataSet
            adap = Nothing
            Dim connection As IDbConnection = Nothing
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")
            Try
                qry = SQLDialect.Transform(qry)

                If Me(intIdTransaccion) Is Nothing Then
                    connection = Factory.GetConnection
                Else
                    connection = Me(intIdTransaccion)
                End If


                adap = Factory.GetDataAdapter(qry, connection)

                Dim cb As System.Data.Common.DbCommandBuilder = Factory.GetCommandBuilder(adap)
                Dim ds As New DataSet

                adap.MissingSchemaAction = MissingSchemaAction.Add
                adap.Fill(ds)
                If blnCrearComandos = True Then
                    adap.UpdateCommand = cb.GetUpdateCommand
                    adap.InsertCommand = cb.GetInsertCommand
                    adap.DeleteCommand = cb.GetDeleteCommand
                End If


                Return ds
            Catch ex As Exception

                Err.Raise(Err.Number, "GetDataTable", ex.Message)

            Finally
                If Me(intIdTransaccion) Is Nothing Then
                    connection.Dispose()
                End If
                adap = Nothing

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the first column of the first row as text. A NULL value or no rows gives "". A
        ''' new connection is opened explicitly here because ExecuteScalar needs an open connection;
        ''' it is closed and disposed in Finally only when this method created it.
        ''' </summary>
        Protected Function GetString(ByVal qry As String, Optional ByVal intIdTransaccion As Integer = -1) As String
            Dim cmd As IDbCommand = Nothing
            Dim connection As IDbConnection = Nothing

            Try
                qry = SQLDialect.Transform(qry)

                If Me(intIdTransaccion) Is Nothing Then
                    connection = Factory.GetConnection
                    connection.Open()
                Else
                    connection = Me(intIdTransaccion)
                End If


                cmd = Factory.GetCommand(qry, connection)
                cmd.Transaction = Transaction.DarTransaccion(intIdTransaccion)
                Dim value As Object = cmd.ExecuteScalar()

                If value Is DBNull.Value OrElse value Is Nothing Then
                    Return ""
                End If
                Return Convert.ToString(value)

            Catch ex As Exception
                Err.Raise(Err.Number, "GetString", ex.Message)
            Finally
                If Me(intIdTransaccion) Is Nothing Then
                    If Not connection Is Nothing Then
                        connection.Close()
                        connection.Dispose()
                    End If
                End If
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Runs a scalar query on a connection the caller has already opened and still owns; it is
        ''' neither closed nor bound to a transaction here. DBNull gives "". GetSequenceValue uses
        ''' it.
        ''' </summary>
        Protected Function GetStringWithoutTransaction(ByVal qry As String, ByVal conn As IDbConnection) As String
            Dim cmd As IDbCommand = Nothing

            Try
                qry = SQLDialect.Transform(qry)


                cmd = Factory.GetCommand(qry, conn)
                Dim value As Object = cmd.ExecuteScalar()

                If value Is DBNull.Value Then
                    Return ""
                End If
                Return value.ToString
            Catch ex As Exception
                Err.Raise(Err.Number, "GetString", ex.Message)
            Finally

                cmd.Dispose()

            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Runs a non-query on the caller's open connection without a transaction and returns the
        ''' affected-row count. The caller closes the connection.
        ''' </summary>
        Protected Function ExecuteWithoutTransaction(ByVal qry As String, ByVal conn As IDbConnection) As Long
            Dim cmd As IDbCommand = Nothing

            Try
                qry = SQLDialect.Transform(qry)

                cmd = Factory.GetCommand(qry, conn)
                Return cmd.ExecuteNonQuery()
            Catch ex As Exception
                Err.Raise(Err.Number, "ExecuteSQLString", ex.Message)
            Finally
                cmd.Dispose()
            End Try
            Return -1
        End Function
        ''' <summary>
        ''' Same ownership rule as GetString: it opens and later closes its own connection only when
        ''' Me(id) is Nothing. The command is bound to that id's transaction. It returns the number
        ''' of affected rows.
        ''' </summary>
        Protected Function ExecuteSQLString(ByVal qry As String, Optional ByVal intIdTransaccion As Integer = -1) As Long
            Dim cmd As IDbCommand = Nothing
            Dim connection As IDbConnection = Nothing

            Try
                qry = SQLDialect.Transform(qry)

                If Me(intIdTransaccion) Is Nothing Then
                    connection = Factory.GetConnection
                    connection.Open()
                Else
                    connection = Me(intIdTransaccion)
                End If

                cmd = Factory.GetCommand(qry, connection)
                cmd.Transaction = Transaction.DarTransaccion(intIdTransaccion)
                Return cmd.ExecuteNonQuery()
            Catch ex As Exception
                Err.Raise(Err.Number, "ExecuteSQLString", ex.Message)
            Finally
                If Me(intIdTransaccion) Is Nothing Then
                    connection.Close()
                    connection.Dispose()
                End If
                cmd.Dispose()
            End Try
            Return -1
        End Function

        ''' <summary>
        ''' Saves the changes in dt back to the table behind selectQuery. The command builder
        ''' generates delete, insert and update commands, and each is bound to the transaction for
        ''' the id. Returns the number of rows the adapter wrote. Because dt is added to a new
        ''' DataSet, dt must not already belong to another DataSet, or Tables.Add throws.
        ''' </summary>
        Public Function Update(ByVal selectQuery As String, ByVal dt As DataTable, _
                                Optional ByVal intIdTransaccion As Integer = -1) As Integer
            Dim adap As IDbDataAdapter = Nothing
            Dim cb As System.Data.Common.DbCommandBuilder = Nothing
            Dim connection As IDbConnection = Nothing

            Try
                selectQuery = SQLDialect.Transform(selectQuery)
                System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")
                If Me(intIdTransaccion) Is Nothing Then
                    connection = Factory.GetConnection
                Else
                    connection = Me(intIdTransaccion)
                End If

                adap = Factory.GetDataAdapter(selectQuery, connection)
                cb = Factory.GetCommandBuilder(adap)
                adap.DeleteCommand = cb.GetDeleteCommand()
                adap.DeleteCommand.Transaction = Transaction.DarTransaccion(intIdTransaccion)
                adap.InsertCommand = cb.GetInsertCommand()
                adap.InsertCommand.Transaction = Transaction.DarTransaccion(intIdTransaccion)
                adap.UpdateCommand = cb.GetUpdateCommand()
                adap.UpdateCommand.Transaction = Transaction.DarTransaccion(intIdTransaccion)

                Dim ds = New DataSet
                ds.Tables.Add(dt)

                Dim rval As Integer
                Dim strTableName As String = dt.TableName
                ' Update(DataSet) without table mappings works on the table named "Table". For
                ' example, a table named "Clientes" is renamed "Table" for the update, then its
                ' name is restored.
                dt.TableName = "Table"
                rval = adap.Update(ds)
                dt.TableName = strTableName
                Return rval

            Catch ex As Exception
                Err.Raise(Err.Number, "Update", ex.Message)

            Finally
                If Me(intIdTransaccion) Is Nothing Then connection.Dispose()
                adap = Nothing
                cb.Dispose()
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Reads column metadata with a query that returns no rows (where 1=2), using its own
        ''' connection regardless of any transaction. GetSchemaTable yields one row per column with
        ''' ColumnName, DataType and more. Two string flags, PrimaryKey and NotNull, are added with
        ''' default "0", and get_table_rows fills them in.
        ''' </summary>
        Private Function get_schema_table(ByVal str_table_name As String) As DataTable
            Dim cmd As IDbCommand = Factory.GetCommand
            cmd.Connection = _Factory.GetConnection()
            cmd.Connection.Open()
            cmd.CommandText = "Select * from " & str_table_name & " where 1=2 "
            Dim dr As IDataReader = cmd.ExecuteReader
            Dim dt As DataTable = dr.GetSchemaTable()
            cmd.Connection.Close()
            Dim tcolumn As DataColumn
            tcolumn = New DataColumn("PrimaryKey", Type.GetType("System.String"))
            tcolumn.AllowDBNull = False
            tcolumn.DefaultValue = "0"
            dt.Columns.Add(tcolumn)
            tcolumn = New DataColumn("NotNull", Type.GetType("System.String"))
            tcolumn.AllowDBNull = False
            tcolumn.DefaultValue = "0"
            dt.Columns.Add(tcolumn)
            Return dt
        End Function
        ''' <summary>
        ''' Uses FillSchema with SchemaType.Source to learn the table's key and nullability, then
        ''' copies both onto the metadata rows. NotNull is set by position (ncolumn), which assumes
        ''' the adapter's columns come in the same order as the schema-table rows. Returns all
        ''' metadata rows as an array.
        ''' </summary>
        Private Function get_table_rows(ByVal str_table_name As String, ByVal intIdTransaccion As Integer) As DataRow()
            Dim adap_schema As IDbDataAdapter
            Dim connection As IDbConnection
            If Me(intIdTransaccion) Is Nothing Then
                connection = Factory.GetConnection
            Else
                connection = Me(intIdTransaccion)
            End If
            adap_schema = Factory.GetDataAdapter(" Select * from " & str_table_name & " where 1=2 ", connection)
            Dim ds As DataSet = New DataSet(str_table_name)
            Dim dt As DataTable = get_schema_table(str_table_name)
            Dim dr As DataRow
            Dim ncolumn As Integer
            connection.Open()
            adap_schema.FillSchema(ds, SchemaType.Source)
            adap_schema.Fill(ds)

            Dim column As DataColumn
            For Each column In ds.Tables(0).PrimaryKey
                For Each dr In dt.Rows
                    If dr("ColumnName").ToString = column.ColumnName Then
                        dr("PrimaryKey") = "1"
                    End If
                Next
            Next
            ncolumn = 0
            For Each column In ds.Tables(0).Columns
                If column.AllowDBNull Then
                    ' A nullable column with no default gets "0". A nullable column with a
                    ' default, or any non-nullable column, gets "1".
                    If IsDBNull(column.DefaultValue) Then
                        dt.Rows(ncolumn)("NotNull") = "0"
                    Else
                        dt.Rows(ncolumn)("NotNull") = "1"
                    End If
                Else
                    dt.Rows(ncolumn)("NotNull") = "1"
                End If
                ncolumn = ncolumn + 1
            Next
            Return dt.Select()
        End Function
        Private Function AutoInc(ByVal str_colum_name As String, ByVal str_table_name As String) As String
            Return "0"
        End Function
        ''' <summary>
        ''' Imports the first worksheet of an Excel XML workbook into strTableName. Row 0 is treated
        ''' as a header. Cells are matched to table columns by position. The method builds an OR of
        ''' per-row primary-key conditions for one SELECT, plus a per-row filter for
        ''' DataTable.Select, then inserts, updates or deletes rows and saves everything with one
        ''' adapter Update. It returns "MSG|Proceso Exitoso" on success or "ERR|" followed by a
        ''' shortened error message.
        ''' </summary>
        Public Overridable Function import_file(ByVal strFileName As String, ByVal strTableName As String) As String
            Dim Result As String

            Dim wb As Workbook = New Workbook
            Dim str_select As String = ""
            Dim ncolumn_campo As Integer = 0
            Dim srt_where As String = " where ( 1=1 "
            Dim nfila As Integer = 0
            Dim adap As IDbDataAdapter
            Dim connection As IDbConnection = Nothing

            Try
                System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")
                Dim dr As DataRow
                Dim drNuevo As DataRow
                Dim dr_set() As DataRow
                wb.Load(strFileName)
                Dim afields() As DataRow
                afields = get_table_rows(strTableName, -1)
                ' The array has Rows.Count + 1 slots, indexed by worksheet row number; slot 0 (the
                ' header) stays unused.
                Dim astr_where() As String = New String(wb.Worksheets(0).Table.Rows.Count) {}

                For Each fila As WorksheetRow In wb.Worksheets(0).Table.Rows
                    If nfila > 0 Then
                        ' Each data row adds one OR group, with its key conditions joined by " and
                        ' ". With a text key Codigo and rows "A" and "B", the result is " where (
                        ' 1=1  ) or ( Codigo = 'A' ) or ( Codigo = 'B' ) ".
                        srt_where = srt_where & " or ( "
                        For Each dr In afields
                            If dr("PrimaryKey").ToString = "1" Then
                                ' Chosen by the column's .NET type name. Decimal and DateTime
                                ' cells are first parsed only to validate them, so bad text throws
                                ' and ends in the ERR result. The DataTable.Select filter wraps
                                ' dates in # marks.
                                Select Case CType(dr("DataType"), System.Type).Name
                                    Case "Decimal"
                                        Dim str_numero As String = checked_numeric(fila.Cells.Item(ncolumn_campo).Data.Text)
                                        srt_where = srt_where & str_select & Formatter.FormatNumeric(dr("ColumnName").ToString) & "=" & Formatter.FormatNumeric(str_numero)
                                        astr_where(nfila) = astr_where(nfila) & str_select & dr("ColumnName").ToString & " = " & str_numero & ""
                                    Case "DateTime"
                                        Dim str_fecha As String = checked_date(fila.Cells.Item(ncolumn_campo).Data.Text)
                                        srt_where = srt_where & str_select & Formatter.FormatDate(dr("ColumnName").ToString) & "=" & Formatter.FormatDate(str_fecha)
                                        astr_where(nfila) = astr_where(nfila) & str_select & dr("ColumnName").ToString & " = '#" & str_fecha & "#'"
                                    Case Else
                                        srt_where = srt_where & str_select & dr("ColumnName").ToString & " = '" & fila.Cells.Item(ncolumn_campo).Data.Text.Replace("'", "''") & "'"
                                        astr_where(nfila) = astr_where(nfila) & str_select & dr("ColumnName").ToString & " = '" & fila.Cells.Item(ncolumn_campo).Data.Text.Replace("'", "''") & "'"
                                End Select
                                str_select = " and "
                            End If
                            ' The counter advances for every field, not only key fields, so the
                            ' cell index always equals the column's position in the schema.
                            ncolumn_campo = ncolumn_campo + 1
                        Next
                    End If
                    nfila = nfila + 1
                    ncolumn_campo = 0
                    srt_where = srt_where & " ) "
                    str_select = ""
                Next

                Dim ds As DataSet
                adap = Nothing

                ds = GetDatasetParaImportXML("Select *  from " & strTableName & srt_where, True, adap, -1, connection, strTableName)
                ds.Tables(0).TableName = strTableName
                nfila = 0
                ncolumn_campo = 0
                Dim ncolumnas As Integer = ds.Tables(0).Columns.Count
                Dim esnuevo As Boolean
                For Each fila As WorksheetRow In wb.Worksheets(0).Table.Rows
                    If nfila > 0 Then
                        ' Matches the row against rows already loaded, using its key filter. No
                        ' match means the row is new and will be inserted.
                        dr_set = ds.Tables(0).Select(astr_where(nfila))
                        drNuevo = ds.Tables(0).NewRow
                        esnuevo = dr_set.Length = 0
                        For Each dr In afields
                            ' Any column named PASSWORD, in any letter case, has its cell text
                            ' replaced with the encrypted value before use. The workbook cell
                            ' itself is changed.
                            If CType(dr("ColumnName"), String).ToUpper = "PASSWORD" Then
                                fila.Cells.Item(ncolumn_campo).Data.Text = Cytenor.cls_helper.Encrypt(fila.Cells.Item(ncolumn_campo).Data.Text, Cytenor.cls_helper.encrypt_key)
                            End If
                            If esnuevo Then
                                If AutoInc(dr("ColumnName").ToString, strTableName) = "1" Then
                                    drNuevo(dr("ColumnName").ToString) = Me.GetSequenceValue("S_" & strTableName.Substring(2))
                                Else
                                    drNuevo(dr("ColumnName").ToString) = Me.convert_dbvalue(fila.Cells.Item(ncolumn_campo).Data.Text)
                                End If
                            Else
                                ' The cell right after the last table column acts as an action
                                ' flag. For a three-column table, cell 3 holding "0" overwrites
                                ' the matched row field by field; any other value deletes the row
                                ' and skips its remaining fields.
                                If fila.Cells.Item(ncolumnas).Data.Text = "0" Then
                                    dr_set(0).Item(dr("ColumnName").ToString) = Me.convert_dbvalue(fila.Cells.Item(ncolumn_campo).Data.Text)
                                Else
                                    dr_set(0).Delete()
                                    Exit For
                                End If
                            End If
                            ncolumn_campo = ncolumn_campo + 1
                        Next
                        If esnuevo Then
                            ds.Tables(0).Rows.Add(drNuevo)
                        End If
                    End If

                    ncolumn_campo = 0
                    nfila = nfila + 1

                Next
                ' The adapter still holds the generated commands and connection from
                ' GetDatasetParaImportXML. This single call writes all inserts, updates and
                ' deletes.
                adap.Update(ds)
                ds.Tables(0).AcceptChanges()

                Result = "MSG|Proceso Exitoso"
                Return Result

            Catch MyError As Exception
                ' Waits two seconds, then returns the first 16 characters of the error message
                ' with the colons removed.
                System.Threading.Thread.Sleep(2000)

                Result = "ERR|" & MyError.Message.Replace(":", "").Substring(0, 16)
                Return Result
            Finally
                ' The connection is disposed only when no default active connection is set,
                ' matching the ownership rule the other methods follow.
                If Me(-1) Is Nothing AndAlso connection IsNot Nothing Then
                    connection.Dispose()
                End If

            End Try
        End Function
        ''' <summary>
        ''' Parsing only validates the text with the invariant culture. The original string is
        ''' returned unchanged; a FormatException propagates to the caller.
        ''' </summary>
        Private Function checked_numeric(ByVal str_value As String) As String
            Decimal.Parse(str_value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
            Return str_value
        End Function
        ''' <summary>
        ''' Validates the text as a date in the thread's current culture (es-GT by this point in
        ''' import_file) and returns it unchanged.
        ''' </summary>
        Private Function checked_date(ByVal str_value As String) As String
            DateTime.Parse(str_value, System.Globalization.CultureInfo.CurrentCulture)
            Return str_value
        End Function
        ''' <summary>
        ''' Nothing, or text that trims to exactly "NULL" in uppercase, becomes DBNull. For example,
        ''' " NULL " becomes DBNull, while "null" is returned as the string itself, which the
        ''' DataRow then converts to the column's type.
        ''' </summary>
        Private Function convert_dbvalue(ByRef str_value As String) As Object
            If str_value Is Nothing Then
                Return DBNull.Value
            End If
            If str_value.Trim.Equals("NULL") Then
                Return DBNull.Value
            End If
            Return str_value
        End Function
#End Region
        ''' <summary>
        ''' Default indexer used as Me(id) throughout. Id -1 gives _ActiveConnection; any other id
        ''' gives that transaction's connection. A result of Nothing tells each method to create,
        ''' and later dispose, its own connection.
        ''' </summary>
        Default Public ReadOnly Property ActiveConnection(ByVal intIdTransaccion As Integer) As IDbConnection
            Get
                If intIdTransaccion = -1 Then
                    Return _ActiveConnection
                Else
                    Return Transaction.DarConexion(intIdTransaccion)
                End If
            End Get
        End Property

#Region "MethodsToOverride"
        ''' <summary>
        ''' Name of the MSSQL table whose rows have name and value columns; GetSequenceValue reads
        ''' and increments them.
        ''' </summary>
        Public MustOverride ReadOnly Property SequenceTableName() As String
        Protected Friend MustOverride ReadOnly Property ConnectionString() As String
        ''' <summary>
        ''' Selects the branch GetSequenceValue takes.
        ''' </summary>
        Protected Friend MustOverride ReadOnly Property DatabaseEngine() As DatabaseEngine
#End Region

    End Class


End Namespace
