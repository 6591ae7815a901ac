Imports System.Threading
Imports System.Resources.ResourceManager
Imports System.Globalization
Public Class cls_common
    ''' <summary>
    ''' Every data access in the class goes through this manager: GetDatatable loads tables, Update
    ''' writes changed rows, ExecuteDelete runs deletes, and FormatD uses its Formatter.
    ''' </summary>
    Protected dbManager As Cytenor.Application.eSFA.Data.DBManager
    ''' <summary>
    ''' Holds the table loaded by the most recent update_record or add_new_record call, and each
    ''' call replaces it.
    ''' </summary>
    Protected dt_data As DataTable
    ''' <summary>
    ''' Loaded from str_schema_path on the first update_record call, then reused by later calls on
    ''' the same instance. It needs a "TABLES" table with TableName and Id columns and a "COLUMNS"
    ''' table with TABLEID and NotNull columns.
    ''' </summary>
    Private ds_schema As DataSet 'Creo que no es viable sin estar dentro de session
    ''' <summary>
    ''' Must hold a readable XML path before update_record first runs, because ReadXml reads from it
    ''' then.
    ''' </summary>
    Protected str_schema_path As String

    ''' <summary>
    ''' Joins source, code and message with "-" after removing double quotes, single quotes and CR
    ''' or CRLF breaks from the message. For example, source "update_record", code "5" and message
    ''' "Can't find" give "update_record-5-Cant find".
    ''' </summary>
    Protected Function get_custom_error(ByVal str_source As String, ByVal str_code As String, ByVal str_error As String) As String
        str_error = str_error.Replace("""", "")
        str_error = str_error.Replace("'", "")
        str_error = str_error.Replace(vbCrLf, "")
        str_error = str_error.Replace(vbCr, "")
        str_error = str_error.Replace(Chr(13), "")
        Return str_source & "-" & str_code & "-" & str_error
    End Function

    ''' <summary>
    ''' DBNull becomes the replacement text, an empty string by default. Any other value, including
    ''' Nothing, is returned unchanged.
    ''' </summary>
    Protected Function check_db_null(ByVal value As Object, Optional ByVal str_replace_for As String = "") As Object
        If IsDBNull(value) = True Then
            Return str_replace_for
        Else
            Return value
        End If
    End Function

    Protected Enum data_type
        [String] = 1
        [Integer] = 2
        [Decimal] = 3
        [DateTime] = 4
    End Enum

    ''' <summary>
    ''' Nothing or DBNull returns reemplazo, which defaults to the text NULL. Chr turns the enum
    ''' value back into its letter to pick a Formatter method, so enu_format.Date (Asc("F")) reaches
    ''' FormatDate. Any other code returns "".
    ''' </summary>
    Protected Function FormatD(ByVal Dato As Object, ByVal Formato As enu_format, Optional ByVal reemplazo As String = "NULL") As String
        If Dato Is Nothing OrElse Dato Is DBNull.Value Then Return reemplazo
        Dim res As String
        Select Case Chr(Formato)
            Case "N" 'numeric
                res = Me.dbManager.Formatter.FormatNumeric(Dato)
            Case "S" 'String
                res = Me.dbManager.Formatter.FormatString(Dato)
            Case "F" 'Date
                res = Me.dbManager.Formatter.FormatDate(Dato)
            Case "H" 'time
                res = Me.dbManager.Formatter.FormatTime(Dato)
            Case Else
                res = "" 'no format
        End Select
        Return res
    End Function
    ''' <summary>
    ''' Each value is the character code of a letter that FormatD turns back with Chr, so changing a
    ''' value means changing the matching Case letter.
    ''' </summary>
    Protected Enum enu_format
        ' Formato numerico
        numeric = Asc("N")
        '     Formato caracter
        [String] = Asc("S")
        ' Formato fecha (Sin hora)
        [Date] = Asc("F")
        '     Formato hora (sin fecha)
        time = Asc("H")
    End Enum

    ''' <summary>
    ''' str_values, str_pks and str_pks_values are "|"-separated lists. Keys and key values pair by
    ''' position. The result is "MSG|Proceso Exitoso" or "ERR|" followed by the get_custom_error
    ''' text.
    ''' </summary>
    Protected Overridable Function update_record(ByVal str_values As String, ByVal str_pks As String, ByVal str_pks_values As String, ByVal str_table_name As String) As String
        'AU =================================================================================================================
        'AU FUNCTION update_record( str_values, str_pks, str_pks_values,str_table_name as string  ) as string
        'AU =================================================================================================================
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-GT")
        Dim my_row As DataRow
        Dim row_schema As DataRow
        Dim aux_sqlString As String
        Dim i As Integer
        Dim pks_values() As String
        Dim pks() As String
        Dim values() As String
        Dim resp As String
        ' The schema file is read only once per instance.
        If Me.ds_schema Is Nothing Then
            Me.ds_schema = New DataSet
            Me.ds_schema.ReadXml(str_schema_path)
        End If
        ' Takes the first TABLES row with this name. An unknown table makes (0) throw here,
        ' outside the Try, so the exception reaches the caller instead of an "ERR|" string.
        row_schema = Me.ds_schema.Tables("TABLES").Select(" TableName ='" & str_table_name & "'")(0)
        ' sch(i) is later read at the same position as values(i), so the COLUMNS rows must follow
        ' the table's column order.
        Dim sch As DataRow() = ds_schema.Tables("COLUMNS").Select(" TABLEID ='" & row_schema("Id") & "'")
        aux_sqlString = "select *  " & _
          " from  " & str_table_name & _
          "  where 1=1 "
        pks = str_pks.Split("|")
        values = str_values.Split("|")
        pks_values = str_pks_values.Split("|")
        Try
            ' For pks "ID|SERIE" and values "12|A", the loop builds "where 1=1 and ID = '12' and
            ' SERIE = 'A'", with single quotes doubled. Fewer key values than keys throws, and the
            ' Catch turns that into an ERR result.
            For i = 0 To pks.Length - 1
                aux_sqlString += " and " & pks(i) & " = '" & pks_values(i).Replace("'", "''") & "'"
            Next i
            'FC =================================================================================================================
            'FC '    REF : 	0001
            'FC '    DESC: 	Se obtiene la informacion de una facrura
            'FC =================================================================================================================
            Me.dt_data = Me.dbManager.GetDatatable(aux_sqlString, True, str_table_name)
            ' Only the first matching row is changed. No match throws, which returns ERR.
            my_row = dt_data.Rows(0)
            ' Value i goes to column i. A blank value sets DBNull only where the schema NotNull is
            ' "0", and otherwise the loaded value stays. For "A||3" with column 1 NotNull "1",
            ' column 1 keeps its value.
            For i = 0 To values.Length - 1
                If values(i) Is Nothing = True Or values(i).Trim.Equals("") = True Then
                    If sch(i)("NotNull") = "0" Then
                        my_row.Item(i) = DBNull.Value
                    End If
                Else
                    my_row.Item(i) = values(i)
                End If
            Next i
            'FC =================================================================================================================
            'FC '    REF : 	0001
            'FC '    DESC: 	Actualiza la informacion de una factura con metodos auxiliares de la clase DBManager
            'FC =================================================================================================================
            Me.dbManager.Update(aux_sqlString, dt_data)
            ' Marks the rows unchanged after the write, so dt_data matches what was saved.
            dt_data.AcceptChanges()
            resp = "MSG|Proceso Exitoso"
        Catch ex As Exception
            ' Err.Number fills the code part of the message.
            resp = "ERR|" & get_custom_error("update_record", Err.Number, ex.Message)
        End Try
        Return resp
    End Function
    ''' <summary>
    ''' Blank or whitespace-only text becomes DBNull. Other text is returned untrimmed.
    ''' </summary>
    Private Function get_value(ByVal str_value As String) As Object
        If str_value.Trim.Equals("") = True Then
            Return DBNull.Value
        Else
            Return str_value
        End If
    End Function
    ''' <summary>
    ''' "where 1=0" returns no rows but gives the table's columns, so NewRow gets the right shape.
    ''' Values fill columns by position, and only the first character of str_split separates them.
    ''' The load and the column filling are outside the Try, so their exceptions reach the caller.
    ''' </summary>
    Protected Overridable Function add_new_record(ByVal str_values As String, ByVal str_table_name As String, Optional ByVal str_split As String = "|") As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-GT")

        Dim my_row As DataRow
        Dim resp As String

        Dim aux_sql As String = "Select *  from " & str_table_name & " where 1=0 "

        Me.dt_data = Me.dbManager.GetDatatable(aux_sql, True, str_table_name)
        'AU =================================================================================================================
        'AU      se crea una fila
        'AU =================================================================================================================
        my_row = dt_data.NewRow()

        Dim values() As String = str_values.Split(CChar(str_split))
        Dim i As Integer = 0
        For i = 0 To (values.Length - 1)
            my_row.Item(i) = get_value(values(i))
        Next

        dt_data.Rows.Add(my_row)

        Try
            Me.dbManager.Update(aux_sql, dt_data)
            dt_data.AcceptChanges()
            resp = "MSG|Proceso Exitoso"
        Catch ex As Exception
            resp = "ERR|" & get_custom_error("add_new_record", Err.Number, ex.Message)
        End Try
        Return resp
    End Function

    Protected Overridable Function delete_records(ByVal str_records As String, ByVal str_table_name As String, ByVal str_pks As String) As String
        Dim resp As String
        Dim sqlaux As String
        Dim ex As Exception
        ' Text after the last comma is dropped, so "1,2," gives "1" and "2". Input with no comma
        ' makes Substring throw outside the Try.
        Dim records() As String = str_records.Substring(0, str_records.LastIndexOf(",")).Split(","c)
        Dim j As Integer
        For j = 0 To records.Length - 1
            records(j) = quote_record(records(j))
        Next j
        ' With str_pks "ID" and records "1,2,", this builds "delete tbl where ID in ('1','2')".
        ' str_pks names a single column.
        sqlaux = " delete  " & str_table_name & _
            "  where " & str_pks & " in (" & String.Join(",", records) & ") "
        'FC =================================================================================================================
        'FC '    REF : 	0001
        'FC '    DESC: 	Borra la informacion de una factura
        'FC =================================================================================================================
        Try
            Me.dbManager.ExecuteDelete(sqlaux)
            resp = "MSG|Proceso Exitoso!"
        Catch ex
            ' Unlike the other methods, Err.Source fills the source part here.
            resp = "ERR|" & Me.get_custom_error(Err.Source, Err.Number, ex.Message)
        Finally
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Trims the value, removes one pair of surrounding quotes (undoubling quotes inside), then
    ''' wraps it in quotes with inner quotes doubled. So "'O''Neil'" and "O'Neil" both give
    ''' 'O''Neil', and nothing gets quoted twice.
    ''' </summary>
    Private Function quote_record(ByVal str_record As String) As String
        Dim str_value As String = str_record.Trim()
        If str_value.Length >= 2 AndAlso str_value.StartsWith("'") AndAlso str_value.EndsWith("'") Then
            str_value = str_value.Substring(1, str_value.Length - 2).Replace("''", "'")
        End If
        Return "'" & str_value.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Only the exact, case-sensitive text "NULL", after trimming, becomes DBNull. The ByRef
    ''' argument is not changed.
    ''' </summary>
    Private Function convert_dbvalue(ByRef str_value As String) As Object
        If str_value.Trim.Equals("NULL") = True Then
            Return DBNull.Value
        Else
            Return str_value
        End If
    End Function


    ''' <summary>
    ''' "where 1=2" returns the column structure without rows. A non-null "PrimaryKey" text column
    ''' with default "0" is then added to it.
    ''' </summary>
    Private Function get_schema_table(ByVal str_table_name As String) As DataTable
        Dim schm As DataTable
        schm = Me.dbManager.GetDatatable("Select * from " & str_table_name & " where 1=2 ", True, "my_table")

        Dim tmp As DataColumn
        tmp = New DataColumn("PrimaryKey", System.Type.GetType("System.String"))
        tmp.AllowDBNull = False
        tmp.DefaultValue = "0"
        schm.Columns.Add(tmp)
        Return schm
    End Function
    ''' <summary>
    ''' Loads every row of the table only to read its PrimaryKey columns. Each schm row whose
    ''' ColumnName matches a key column is set to "1", and Select() with no filter returns all schm
    ''' rows.
    ''' </summary>
    Private Function get_table_rows(ByVal str_table_name As String) As DataRow()
        Dim prim_key As DataColumn
        Dim row As DataRow
        Dim schm, data As DataTable

        data = New DataTable(str_table_name)
        schm = Me.get_schema_table(str_table_name)
        data = Me.dbManager.GetDatatable("SELECT * FROM " & str_table_name, True, "my_table")

        For Each prim_key In data.PrimaryKey
            For Each row In schm.Rows
                If row("ColumnName") = prim_key.ColumnName Then
                    row("PrimaryKey") = "1"
                End If
            Next row
        Next prim_key
        Return schm.Select
    End Function
    Private Function AutoInc(ByVal str_colum_name As String, ByVal str_table_name As String) As String
        Return "0"
    End Function


    ''' <summary>
    ''' Each instance creates its own DBManager, so instances share no connection state through this
    ''' field.
    ''' </summary>
    Public Sub New()
        Me.dbManager = New Cytenor.Application.eSFA.Data.DBManager
    End Sub
End Class
