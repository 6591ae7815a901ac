' Manages the invoice-number series of the T_SERIE table and reports the invoices and credit notes
' issued from them. Searches build SQL text by hand from optional filters, and every query goes
' through the dbManager inherited from cls_common. add_new runs a fixed chain of checks before
' inserting: a valid number range, a resolution number not yet used, a start number equal to what
' get_range computes, and a recent resolution date. update_data rewrites the whole row only while
' in_use reports no invoices and no route assignment; otherwise only the four SAP-related columns
' change. Each method that parses dates first sets the thread culture to es-GT, so CDate reads
' input strings under that culture.
Imports Cytenor.Application.eSFA.Data
Imports System.Globalization

Public Class cls_invoicing
    Inherits cls_common

    Private str_ajuste As String = "**************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************************"

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal: d'a becomes
    ''' d''a. Nothing is returned unchanged, and the string concatenations that use it then treat it
    ''' as empty.
    ''' </summary>
    Private Function sql_text(ByVal str_value As String) As String
        If str_value Is Nothing Then Return str_value
        Return str_value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Filters vw_resoluciones with one clause per argument, joined by AND. An empty or Nothing
    ''' argument becomes a comparison of the column with itself, which drops that filter. Any other
    ''' text becomes a substring LIKE match. The #...# tokens are left in the text for dbManager.
    ''' </summary>
    Public Function select_data(ByVal SERIE_ID As String, ByVal SERIE_TYPE As String, ByVal SYSTEM_COMPANY_ID As String, ByVal NAME As String, ByVal INITIAL_NUMBER As String, ByVal NEXT_NUMBER As String, ByVal LAST_NUMBER As String, ByVal PREFIX_STRING As String, ByVal SUFFIX_STRING As String, ByVal REMARK As String, ByVal LOCKED As String, ByVal YEAR_END_CLOSING As String, ByVal COMPANY_NAME1 As String, ByVal COMPANY_NAME2 As String, ByVal ADDRESS As String, ByVal PHONES As String, ByVal NIT As String, ByVal RESOLUTION_NUMBER As String, ByVal RESOLUTION_DATE As String, ByVal PATENTE As String, ByVal START_DATE As String, ByVal END_DATE As String, ByVal DUE_DATE As String) As DataSet
        Dim ds_result As DataSet = Nothing
        Dim q As New System.Text.StringBuilder

        Try

            ' Set before the date branches below, because CDate parses the date arguments under
            ' the current culture.
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")
            ' Example: an empty SERIE_ID gives "a.serie_id=a.SERIE_ID", which any non-null id
            ' passes; "7" gives "a.serie_id like '%7%'", which also matches 17 or 70. For columns
            ' compared without #NVL#, such as SERIE_ID, NAME and YEAR_END_CLOSING, a null value
            ' fails the self-comparison, so the row is excluded.
            If SERIE_ID = Nothing OrElse SERIE_ID.Trim.Equals("") Then
                SERIE_ID = "=a.SERIE_ID"
            Else
                SERIE_ID = " like '%" & sql_text(SERIE_ID) & "%'"
            End If
            If SERIE_TYPE = Nothing OrElse SERIE_TYPE.Trim.Equals("") Then
                SERIE_TYPE = "=a.SERIE_TYPE"
            Else
                SERIE_TYPE = " like '%" & sql_text(SERIE_TYPE) & "%'"
            End If
            If SYSTEM_COMPANY_ID = Nothing OrElse SYSTEM_COMPANY_ID.Trim.Equals("") Then
                SYSTEM_COMPANY_ID = "=a.SYSTEM_COMPANY_ID"
            Else
                SYSTEM_COMPANY_ID = " like '%" & sql_text(SYSTEM_COMPANY_ID) & "%'"
            End If
            If NAME = Nothing OrElse NAME.Trim.Equals("") Then
                NAME = "=a.NAME"
            Else
                NAME = " like '%" & sql_text(NAME) & "%'"
            End If
            If INITIAL_NUMBER = Nothing OrElse INITIAL_NUMBER.Trim.Equals("") Then
                ' Numeric columns are compared as text on both sides, so a typed number matches by
                ' substring: "10" matches 10, 110 and 1000.
                INITIAL_NUMBER = "=#to_char#(a.INITIAL_NUMBER)"
            Else
                INITIAL_NUMBER = " like '%" & sql_text(INITIAL_NUMBER) & "%'"
            End If
            If NEXT_NUMBER = Nothing OrElse NEXT_NUMBER.Trim.Equals("") Then
                NEXT_NUMBER = "=#to_char#(a.NEXT_NUMBER)"
            Else
                NEXT_NUMBER = " like '%" & sql_text(NEXT_NUMBER) & "%'"
            End If
            If LAST_NUMBER = Nothing OrElse LAST_NUMBER.Trim.Equals("") Then
                LAST_NUMBER = "=#to_char#(a.LAST_NUMBER)"
            Else
                LAST_NUMBER = " like '%" & sql_text(LAST_NUMBER) & "%'"
            End If


            If PREFIX_STRING = Nothing OrElse PREFIX_STRING.Trim.Equals("") Then
                ' The same #NVL#(col,'--') expression appears on the left side of the WHERE
                ' clause, so a null column is compared as '--' = '--' and the row stays in the
                ' result when no filter is given.
                PREFIX_STRING = "=#NVL#(a.PREFIX_STRING,'--')"
            Else
                PREFIX_STRING = " like '%" & sql_text(PREFIX_STRING) & "%'"
            End If
            If SUFFIX_STRING = Nothing OrElse SUFFIX_STRING.Trim.Equals("") Then
                SUFFIX_STRING = "=#NVL#(a.SUFFIX_STRING,'--')"
            Else
                SUFFIX_STRING = " like '%" & sql_text(SUFFIX_STRING) & "%'"
            End If
            If REMARK = Nothing OrElse REMARK.Trim.Equals("") Then
                REMARK = "=#NVL#(a.REMARK,'--')"
            Else
                REMARK = " like '%" & sql_text(REMARK) & "%'"
            End If
            If LOCKED = Nothing OrElse LOCKED.Trim.Equals("") Then
                LOCKED = "=#NVL#(a.LOCKED,'--')"
            Else
                LOCKED = " like '%" & sql_text(LOCKED) & "%'"
            End If
            If YEAR_END_CLOSING = Nothing OrElse YEAR_END_CLOSING.Trim.Equals("") Then
                YEAR_END_CLOSING = "=a.YEAR_END_CLOSING"
            Else
                YEAR_END_CLOSING = " like '%" & sql_text(YEAR_END_CLOSING) & "%'"
            End If

            If COMPANY_NAME1 = Nothing OrElse COMPANY_NAME1.Trim.Equals("") Then
                COMPANY_NAME1 = "=#NVL#(a.COMPANY_NAME1,'--')"
            Else
                COMPANY_NAME1 = " like '%" & sql_text(COMPANY_NAME1) & "%'"
            End If
            If COMPANY_NAME2 = Nothing OrElse COMPANY_NAME2.Trim.Equals("") Then
                COMPANY_NAME2 = "=#NVL#(a.COMPANY_NAME2,'--')"
            Else
                COMPANY_NAME2 = " like '%" & sql_text(COMPANY_NAME2) & "%'"
            End If
            If ADDRESS = Nothing OrElse ADDRESS.Trim.Equals("") Then
                ADDRESS = "=#NVL#(a.ADDRESS,'--')"
            Else
                ADDRESS = " like '%" & sql_text(ADDRESS) & "%'"
            End If
            If PHONES = Nothing OrElse PHONES.Trim.Equals("") Then
                PHONES = "=#NVL#(a.PHONES,'--')"
            Else
                PHONES = " like '%" & sql_text(PHONES) & "%'"
            End If
            If NIT = Nothing OrElse NIT.Trim.Equals("") Then
                NIT = "=#NVL#(a.NIT,'--')"
            Else
                NIT = " like '%" & sql_text(NIT) & "%'"
            End If
            If RESOLUTION_NUMBER = Nothing OrElse RESOLUTION_NUMBER.Trim.Equals("") Then
                ' The default is numeric 0, which matches the left side
                ' #NVL#(a.resolution_number,0). A filter value still becomes a text LIKE.
                RESOLUTION_NUMBER = "=#NVL#(a.RESOLUTION_NUMBER,0)"
            Else
                RESOLUTION_NUMBER = " like '%" & sql_text(RESOLUTION_NUMBER) & "%'"
            End If
            If RESOLUTION_DATE = Nothing OrElse RESOLUTION_DATE.Trim.Equals("") Then
                ' When empty, the left side parses a.resolution_date through #string_to_date#,
                ' while this right side truncates the raw column.
                RESOLUTION_DATE = "=#TRUNC_TO_DATE#(#NVL#(a.RESOLUTION_DATE,#MIN_DATE#))"
            Else
                ' The resolution date filter is an exact-day equality. It is reformatted to
                ' dd-MM-yyyy whatever form it was typed in, so CDate must be able to parse it
                ' under es-GT or the Catch below is reached.
                RESOLUTION_DATE = " = #STRING_TO_DATE#('" & Format(CDate(RESOLUTION_DATE), "dd-MM-yyyy") & "',#STRING_TO_DATE_FORMAT# ) "
            End If
            If PATENTE = Nothing OrElse PATENTE.Trim.Equals("") Then
                PATENTE = "=#NVL#(a.PATENTE,'--')"
            Else
                PATENTE = " like '%" & sql_text(PATENTE) & "%'"
            End If
            If START_DATE = Nothing OrElse START_DATE.Trim.Equals("") Then
                ' START_DATE and END_DATE together form one "between X and Y" clause after
                ' #TRUNC_TO_DATE#(a.create_date). Either bound left empty falls back to the row's
                ' own truncated create_date, so that side of the range always passes.
                START_DATE = " between #TRUNC_TO_DATE#(#NVL#(a.create_date,#MIN_DATE#))"
            Else
                START_DATE = " between #string_to_date#('" & Format(CDate(START_DATE), "dd-MM-yyyy") & "',#DATE_TO_STRING_FORMAT# ) "
            End If
            If END_DATE = Nothing OrElse END_DATE.Trim.Equals("") Then
                END_DATE = "and #TRUNC_TO_DATE#(#NVL#(a.create_date,#MIN_DATE#))"
            Else
                ' END_DATE's text begins with "and", which completes the between started by
                ' START_DATE. The two must stay appended in this order.
                END_DATE = " and #string_to_date#('" & Format(CDate(END_DATE), "dd-MM-yyyy") & "',#DATE_TO_STRING_FORMAT#) "
            End If


            If DUE_DATE = Nothing OrElse DUE_DATE.Trim.Equals("") Then
                ' Same self-comparison pattern as the other fields. Rows with no DUE_DATE are
                ' compared as #MIN_DATE# on both sides.
                DUE_DATE = "=#TRUNC_TO_DATE#(#NVL#(a.DUE_DATE,#MIN_DATE#))"

            Else

                DUE_DATE = " = #STRING_TO_DATE#('" & Format(CDate(DUE_DATE), "dd-MM-yyyy") & "',#STRING_TO_DATE_FORMAT# ) "
            End If

            ' Select list order defines the columns of the returned table. CREATE_DATE, SERIE and
            ' the SAP fields are returned but have no filter.
            q.Append(" Select  ")
            q.Append(" SERIE_ID")
            q.Append(" ,SERIE_TYPE")
            q.Append(" ,SERIE_TYPE_DESCRIPTION")
            q.Append(" ,SYSTEM_COMPANY_ID")
            q.Append(" ,SYSTEM_COMPANY_DESCRIPTION")
            q.Append(" ,NAME")
            q.Append(" ,INITIAL_NUMBER")
            q.Append(" ,NEXT_NUMBER")
            q.Append(" ,LAST_NUMBER")
            q.Append(" ,PREFIX_STRING")
            q.Append(" ,SUFFIX_STRING")
            q.Append(" ,REMARK")
            q.Append(" ,LOCKED")
            q.Append(" ,YEAR_END_CLOSING")
            q.Append(" ,COMPANY_NAME1")
            q.Append(" ,COMPANY_NAME2")
            q.Append(" ,ADDRESS")
            q.Append(" ,PHONES")
            q.Append(" ,NIT")
            q.Append(" ,RESOLUTION_NUMBER")
            q.Append(" ,RESOLUTION_DATE")
            q.Append(" ,PATENTE")
            q.Append(" ,CREATE_DATE")
            q.Append(" ,SERIE")
            q.Append(" ,SERIE_SAP_ID")
            q.Append(" ,WAREHOUSE_SAP_ID")
            q.Append(" ,GLACCOUNT_PAYMENT")
            q.Append(" ,COST_CENTER")
            q.Append(" , DUE_DATE")
            ' Each filter fragment above is appended directly after its column expression, so
            ' every fragment must start with an operator ("=", " like", " between").
            q.Append("  from vw_resoluciones a where a.serie_id" & SERIE_ID & " AND a.serie_type" & SERIE_TYPE & " AND a.system_company_id" & SYSTEM_COMPANY_ID & " AND a.name" & NAME & " AND #to_char#(a.initial_number) " & INITIAL_NUMBER & " AND #to_char#(a.next_number) " & NEXT_NUMBER & " AND #to_char#(a.last_number) " & LAST_NUMBER & " AND #NVL#(a.prefix_string,'--')  " & PREFIX_STRING & " AND #NVL#(a.suffix_string,'--')  " & SUFFIX_STRING & " AND #NVL#(a.remark,'--')  " & REMARK & " AND #NVL#(a.locked,'--')  " & LOCKED & " AND a.year_end_closing" & YEAR_END_CLOSING & " AND #NVL#(a.company_name1,'--')  " & COMPANY_NAME1 & " AND #NVL#(a.company_name2,'--')  " & COMPANY_NAME2 & " AND #NVL#(a.address,'--')  " & ADDRESS & " AND #NVL#(a.phones,'--')  " & PHONES & " AND #NVL#(a.nit,'--')  " & NIT & " AND #NVL#(a.resolution_number,0) " & RESOLUTION_NUMBER & " AND #NVL#(#string_to_date#(a.resolution_date,#string_to_date_format#),#min_date#)  " & RESOLUTION_DATE & " AND #NVL#(a.patente,'--')  " & PATENTE & " and #TRUNC_TO_DATE#(a.create_date)   ")
            q.Append(START_DATE)
            q.Append(END_DATE)
            q.Append(" AND #TRUNC_TO_DATE#(#NVL#(a.DUE_DATE,#MIN_DATE#)) " & DUE_DATE)


            ' The result comes back as dataset ds_serie holding table t_serie. The other two names
            ' are passed as given.
            ds_result = dbManager.GetDataset(q.ToString, "ds_serie", "sfa_ixdenex", "t_serie")

        Catch ex As Exception
            ' Any failure, including CDate on an unparsable date, is raised again with text from
            ' get_custom_error. ds_result is therefore only returned when the query succeeded.
            Err.Raise(Err.Number, "select_data", get_custom_error("select_data", CStr(Err.Number), ex.Message))
        End Try

        Return ds_result
    End Function

    ''' <summary>
    ''' Accepts a range only when 1 &lt;= initial &lt; last and initial &lt;= next &lt;= last.
    ''' Example: (1,1,100) passes, (5,5,5) fails because initial equals last, and (10,9,100) fails
    ''' because next is below initial. msg is reset first, so the result is True exactly when no
    ''' error text was set.
    ''' </summary>
    Private Function check_values(ByVal int_ini As Integer, ByVal int_next As Integer, ByVal int_last As Integer, ByRef msg As String) As Boolean
        msg = ""
        If int_ini < 1 Or int_last < 1 Or int_ini >= int_last Or int_next > int_last Or _
        int_next < int_ini Then
            msg = "ERR|Los valores deben ser positivos y Definir un Rango"
        End If
        Return msg.Trim.Equals("")
    End Function


    ''' <summary>
    ''' Returns True when no T_SERIE row of the same company already has this resolution number,
    ''' i.e. when GetString does not return "1". The check is by exact, case-sensitive text match of
    ''' the trimmed number.
    ''' </summary>
    Private Function check_resolution_num(ByVal str_resulution_num As String, ByVal str_system_company_id As String) As Boolean

        Dim q As New System.Text.StringBuilder
        q.Append("Select 1 from t_serie where RESOLUTION_NUMBER = '")
        q.Append(sql_text(str_resulution_num))
        q.Append("' and system_company_id ='")
        q.Append(sql_text(str_system_company_id))
        q.Append("'")
        Return Not dbManager.GetString(q.ToString()) = "1"
    End Function


    ''' <summary>
    ''' Inserts a new series row after a chain of checks, each returning an "ERR|..." message at the
    ''' first failure. CInt on the three numbers throws on non-numeric input before any check
    ''' message is built.
    ''' </summary>
    Public Function add_new(ByVal SERIE_ID As String, ByVal SERIE_TYPE As String, ByVal SYSTEM_COMPANY_ID As String, ByVal NAME As String, ByVal INITIAL_NUMBER As String, ByVal NEXT_NUMBER As String, ByVal LAST_NUMBER As String, ByVal PREFIX_STRING As String, ByVal SUFFIX_STRING As String, ByVal REMARK As String, ByVal LOCKED As String, ByVal YEAR_END_CLOSING As String, ByVal COMPANY_NAME1 As String, ByVal COMPANY_NAME2 As String, ByVal ADDRESS As String, ByVal PHONES As String, ByVal NIT As String, ByVal RESOLUTION_NUMBER As String, ByVal RESOLUTION_DATE As String, ByVal PATENTE As String, ByVal SERIE As String, ByVal SERIE_SAP_ID As String, ByVal WAREHOUSE_SAP_ID As String, ByVal GLACCOUNT_PAYMENT As String, ByVal COST_CENTER As String, ByVal DUE_DATE As String) As String
        Dim tmp_values() As String
        Dim tmp_resolution_date As Date
        Dim msg As String = ""
        If Not check_values(CInt(INITIAL_NUMBER), CInt(NEXT_NUMBER), CInt(LAST_NUMBER), msg) Then
            Return msg
        End If
        ' Trimmed before the uniqueness check so that " 123" and "123" count as the same
        ' resolution.
        RESOLUTION_NUMBER = RESOLUTION_NUMBER.Trim
        If Not check_resolution_num(RESOLUTION_NUMBER, SYSTEM_COMPANY_ID) Then
            Return "ERR|Este Numero de resolucion ya fue utilizado!"
        End If
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")
        If Not RESOLUTION_DATE.Trim.Equals("") Then
            ' Normalized to dd-MM-yyyy, the same text written into the insert below.
            RESOLUTION_DATE = Format(CDate(RESOLUTION_DATE), "dd-MM-yyyy")
        End If

        ' The new range must continue the serie. get_range returns "MSG|n|n", where n is one more
        ' than the largest LAST_NUMBER of this SERIE and company. If the largest is 500, both
        ' INITIAL_NUMBER and NEXT_NUMBER must be exactly "501". The comparison is textual, so
        ' "0501" fails. A serie with no rows yet gives 1.
        Dim tmp_range As String = get_range(SERIE, SYSTEM_COMPANY_ID)
        tmp_values = tmp_range.Split("|"c)
        If tmp_values(0) = "ERR" Then
            Return "ERR|" & tmp_values(1)
        End If
        If tmp_values(1) <> INITIAL_NUMBER OrElse tmp_values(2) <> NEXT_NUMBER Then
            Return "ERR|El Valor inicial y/o siguiente de esta serie ya no es válido"
        End If


        tmp_resolution_date = CDate(RESOLUTION_DATE)

        ' Counts whole days from the resolution date to now. A resolution dated 11 days ago is
        ' rejected, while one from today or the future gives 0 or a negative count and passes.
        If DateDiff(DateInterval.Day, tmp_resolution_date, Now) > 10 Then
            Return "ERR|Fecha de resolucion mayor a 10 días"
        End If
        If SERIE.Trim.Equals("") Then
            Return "ERR|Ingrese la serie de la resolución"
        End If
        ' Values are joined with "|" in the column order of T_SERIE, and the base class splits
        ' them by that separator. CREATE_DATE is filled with today's date in dd-MM-yyyy. Any "|"
        ' inside a value would shift every later column.
        Return MyBase.add_new_record(SERIE_ID & "|" & SERIE_TYPE & "|" & SYSTEM_COMPANY_ID & "|" & NAME & "|" & INITIAL_NUMBER & "|" & NEXT_NUMBER & "|" & LAST_NUMBER & "|" & PREFIX_STRING & "|" & SUFFIX_STRING & "|" & REMARK & "|" & LOCKED & "|" & YEAR_END_CLOSING & "|" & COMPANY_NAME1 & "|" & COMPANY_NAME2 & "|" & ADDRESS & "|" & PHONES & "|" & NIT & "|" & RESOLUTION_NUMBER.Trim & "|" & RESOLUTION_DATE & "|" & PATENTE & "|" & Format(Now, "dd-MM-yyyy") & "|" & SERIE & "|" & SERIE_SAP_ID & "|" & WAREHOUSE_SAP_ID & "|" & GLACCOUNT_PAYMENT & "|" & COST_CENTER & "|" & DUE_DATE, "T_SERIE", "|")
    End Function

    ''' <summary>
    ''' True when a T_SERIE_X_T_ROUTE row of type 'IN' links this serie id and company to a route.
    ''' The SERIE_TYPE argument is not used in the query.
    ''' </summary>
    Private Function is_asigned(ByVal SERIE_ID As String, ByVal SYSTEM_COMPANY_ID As String, ByVal SERIE_TYPE As String) As Boolean
        Dim q As New System.Text.StringBuilder
        q.Append("SELECT  1 FROM T_SERIE_X_T_ROUTE  SXR  WHERE  SXR.SERIE_TYPE ='IN'  AND SXR.SERIE_ID  ='")
        q.Append(sql_text(SERIE_ID))
        q.Append("' ")
        q.Append("AND SXR.SYSTEM_COMPANY_ID= '")
        q.Append(sql_text(SYSTEM_COMPANY_ID))
        q.Append("' ")
        Return dbManager.GetString(q.ToString()) = "1"
    End Function

    ''' <summary>
    ''' Counts invoices whose SERIES equals this serie id in the same company, with the serie type
    ''' matching. Any count above zero answers True without a second query. At zero, the
    ''' route-assignment check decides. The Boolean is returned boxed as Object and read with CBool
    ''' by update_data.
    ''' </summary>
    Private Function in_use(ByVal SERIE_ID As String, ByVal SYSTEM_COMPANY_ID As String, ByVal SERIE_TYPE As String) As Object
        Dim q As New System.Text.StringBuilder
        q.Append(" Select count(1) from t_invoice fac , t_serie ser where  fac.series = ser.serie_id and fac.system_company_id = ser.system_company_id  and  ser.serie_id ='")
        q.Append(sql_text(SERIE_ID))
        q.Append("' and ser.system_company_id = '")
        q.Append(sql_text(SYSTEM_COMPANY_ID))
        q.Append("'")
        q.Append(" and ser.serie_type ='")
        q.Append(sql_text(SERIE_TYPE))
        q.Append("'")

        Dim asigned As Object = False
        If CInt(dbManager.GetString(q.ToString)) > 0 Then
            asigned = True
        Else
            asigned = is_asigned(SERIE_ID, SYSTEM_COMPANY_ID, SERIE_TYPE)
        End If
        Return asigned
    End Function


    ''' <summary>
    ''' Edits a series. Once the serie has invoices or a route assignment, only the SAP linkage
    ''' columns may change. Before that, every column can be rewritten.
    ''' </summary>
    Public Function update_data(ByVal SERIE_ID As String, ByVal SERIE_TYPE As String, ByVal SYSTEM_COMPANY_ID As String, ByVal NAME As String, ByVal INITIAL_NUMBER As String, ByVal NEXT_NUMBER As String, ByVal LAST_NUMBER As String, ByVal PREFIX_STRING As String, ByVal SUFFIX_STRING As String, ByVal REMARK As String, ByVal LOCKED As String, ByVal YEAR_END_CLOSING As String, ByVal COMPANY_NAME1 As String, ByVal COMPANY_NAME2 As String, ByVal ADDRESS As String, ByVal PHONES As String, ByVal NIT As String, ByVal RESOLUTION_NUMBER As String, ByVal RESOLUTION_DATE As String, ByVal PATENTE As String, ByVal SERIE_SAP_ID As String, ByVal WAREHOUSE_SAP_ID As String, ByVal GLACCOUNT_PAYMENT As String, ByVal COST_CENTER As String, ByVal DUE_DATE As String) As String
        Dim str_msg, tmp_values() As String
        Dim msg As String = ""
        ' The range rule is checked even on the SAP-only path, so the number arguments must still
        ' form a valid range.
        If Not check_values(CInt(INITIAL_NUMBER), CInt(NEXT_NUMBER), CInt(LAST_NUMBER), msg) Then
            Return msg
        End If

        If CBool(in_use(SERIE_ID, SYSTEM_COMPANY_ID, SERIE_TYPE)) Then

            ' A separate DBManager builds this UPDATE through its query builder, with the three
            ' key columns as equality filters. The values are passed as parameters rather than
            ' concatenated.
            Dim oData As New DBManager
            Try
                With oData
                    .Query.Update("SERIE_SAP_ID", SERIE_SAP_ID)
                    .Query.Update("WAREHOUSE_SAP_ID", WAREHOUSE_SAP_ID)
                    .Query.Update("GLACCOUNT_PAYMENT", GLACCOUNT_PAYMENT)
                    .Query.Update("COST_CENTER", COST_CENTER)

                    .Query.From("T_SERIE")

                    .Query.Where("SERIE_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, SERIE_ID)
                    .Query.Where("SERIE_TYPE", Cytenor.Data.QueryBuilder.RelOps.Equals, SERIE_TYPE)
                    .Query.Where("SYSTEM_COMPANY_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, SYSTEM_COMPANY_ID)

                    .ExecuteNonQuery()
                End With
            Catch ex As Exception
                ' Err.Raise throws, so the failure leaves the method as an error.
                Err.Raise(1, "update_data", ex.Message)
                Return "ERR|Error al vincular series de SAP"
            End Try

            Return "MSG|Proceso Exitoso!"

        Else
            ' From here the full row is rewritten. The culture is set before CDate parses the
            ' resolution date.
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")
            If Not RESOLUTION_DATE.Trim.Equals("") Then
                RESOLUTION_DATE = Format(CDate(RESOLUTION_DATE), "dd-MM-yyyy")
            End If
            ' Values go by column position: CREATE_DATE and SERIE are left empty (kept as stored,
            ' both NotNull in the schema file), DUE_DATE is the last column.
            str_msg = MyBase.update_record(SERIE_ID & "|" & SERIE_TYPE & "|" & SYSTEM_COMPANY_ID & "|" & NAME & "|" & INITIAL_NUMBER & "|" & NEXT_NUMBER & "|" & LAST_NUMBER & "|" & PREFIX_STRING & "|" & SUFFIX_STRING & "|" & REMARK & "|" & LOCKED & "|" & YEAR_END_CLOSING & "|" & COMPANY_NAME1 & "|" & COMPANY_NAME2 & "|" & ADDRESS & "|" & PHONES & "|" & NIT & "|" & RESOLUTION_NUMBER.Trim & "|" & RESOLUTION_DATE & "|" & PATENTE & "|||" & SERIE_SAP_ID & "|" & WAREHOUSE_SAP_ID & "|" & GLACCOUNT_PAYMENT & "|" & COST_CENTER & "|" & DUE_DATE, "SERIE_ID|SERIE_TYPE|SYSTEM_COMPANY_ID", SERIE_ID & "|" & SERIE_TYPE & "|" & SYSTEM_COMPANY_ID, "T_SERIE")

            ' A base-class reply starting with "ERR" is turned into a raised error carrying the
            ' text after the first "|". Any other reply is returned to the caller as is.
            tmp_values = str_msg.Split("|"c)
            If tmp_values(0) = "ERR" Then
                Err.Raise(1, "update_data", tmp_values(1))
            End If
        End If
        Return str_msg
    End Function

    ''' <summary>
    ''' Delegates to the base class with T_SERIE and a key expression that joins SERIE_ID,
    ''' SERIE_TYPE and SYSTEM_COMPANY_ID with '$' through the #||# token. For serie A, type IN and
    ''' company 1 that key reads A$IN$1.
    ''' </summary>
    Public Function delete_rows(ByVal str_records As String) As String
        Return MyBase.delete_records(str_records, "T_SERIE", "SERIE_ID #||# '$' #||# SERIE_TYPE #||# '$' #||# SYSTEM_COMPANY_ID ")
    End Function


    ''' <summary>
    ''' Stores the schema path in the field inherited from cls_common, which the base-class record
    ''' methods use.
    ''' </summary>
    Public Sub New(ByVal str_schema_path As String)
        Me.str_schema_path = str_schema_path
    End Sub


    ''' <summary>
    ''' Returns the hh_id currently stored for the route of the given company. The company argument
    ''' is ByRef but is not modified.
    ''' </summary>
    Public Function get_curren_hh_id(ByRef str_system_company_id As String, ByVal str_route_id As String) As String
        Dim q As New System.Text.StringBuilder
        q.Append(" Select hh_id from t_route  where system_company_id = '" & sql_text(str_system_company_id) & "' and route_id = '" & sql_text(str_route_id) & "'")
        Return dbManager.GetString(q.ToString)
    End Function

    ''' <summary>
    ''' True when the given hh_id equals the route's stored hh_id. The comparison is case-sensitive
    ''' text equality.
    ''' </summary>
    Public Function validate_curr_hh(ByVal hh_id As String, ByVal str_system_company_id As String, ByVal str_route_id As String) As Boolean
        Return hh_id = get_curren_hh_id(str_system_company_id, str_route_id)
    End Function

    ''' <summary>
    ''' Computes the next free number of a serie as #NVL#(max(LAST_NUMBER),0)+1 over all its rows in
    ''' the company. The result is returned twice, "MSG|n|n", for the initial and the next number. A
    ''' database failure becomes an "ERR|" string instead of an exception, and add_new reads it that
    ''' way.
    ''' </summary>
    Public Function get_range(ByVal str_serie As String, ByVal str_system_company_id As String) As String
        Dim q As New System.Text.StringBuilder
        Dim str_res As String

        Try

            q.Append(" SELECT #NVL#(max(LAST_NUMBER),0)+1 FROM T_SERIE where  SERIE = '")
            q.Append(sql_text(str_serie))
            q.Append("'")
            q.Append(" and system_company_id ='")
            q.Append(sql_text(str_system_company_id))
            q.Append("'")
            Dim max_number As String = dbManager.GetString(q.ToString)
            str_res = "MSG|" & max_number & "|" & max_number

        Catch ex As Exception
            str_res = "ERR|No se pudo obtener el rango inicial de esta serie: " & ex.Message
        End Try
        Return str_res

    End Function

    ''' <summary>
    ''' Lists the invoices of T_INVOICE joined to their serie row, with CANCELED = 'Y' shown as
    ''' ANULADO and anything else as EMITIDO. Filters follow the same self-comparison or LIKE
    ''' pattern as select_data.
    ''' </summary>
    Public Function get_inv_log(ByVal SERIE_ID As String, ByVal SYSTEM_COMPANY_ID As String, ByVal ROUTE_ID As String, ByVal START_DATE As String, ByVal END_DATE As String) As DataSet
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")

        If SYSTEM_COMPANY_ID = Nothing OrElse SYSTEM_COMPANY_ID.Trim.Equals("") Then
            SYSTEM_COMPANY_ID = "=FAC.SYSTEM_COMPANY_ID"
        Else
            SYSTEM_COMPANY_ID = " like '%" & sql_text(SYSTEM_COMPANY_ID) & "%'"
        End If

        If SERIE_ID = Nothing OrElse SERIE_ID.Trim.Equals("") Then
            SERIE_ID = "=SER.SERIE_ID"
        Else
            SERIE_ID = " like '%" & sql_text(SERIE_ID) & "%'"
        End If

        If ROUTE_ID = Nothing OrElse ROUTE_ID.Trim.Equals("") Then
            ROUTE_ID = "=fac.ROUTE_ID"
        Else
            ROUTE_ID = " like '%" & sql_text(ROUTE_ID) & "%'"
        End If
        If START_DATE = Nothing OrElse START_DATE.Trim.Equals("") Then
            START_DATE = " between #TRUNC_TO_DATE#(#NVL#(fac.doc_date,#min_date#))"
        Else
            ' Dates here are written as MM-dd-yyyy inside #DATE_TO_STRING#, unlike the dd-MM-yyyy
            ' used in select_data. The two bounds again form one between clause on
            ' #trunc_to_date#(fac.doc_date).
            START_DATE = " between #DATE_TO_STRING#('" & Format(CDate(START_DATE), "MM-dd-yyyy") & "',#DATE_TO_STRING_FORMAT#) "
        End If
        If END_DATE = Nothing OrElse END_DATE.Trim.Equals("") Then
            END_DATE = " and #TRUNC_TO_DATE#(#NVL#(fac.doc_date,#min_date#))"
        Else
            END_DATE = " and #DATE_TO_STRING#('" & Format(CDate(END_DATE), "MM-dd-yyyy") & "',#DATE_TO_STRING_FORMAT#) "
        End If

        Dim q As New System.Text.StringBuilder
        q.Append("SELECT " & _
                                  " SER.SERIE SERIE " & _
                                  ", FAC.DOC_NUM NUMERO " & _
                                  ", FAC.CARD_NAME NOMBRE " & _
                                  ", FAC.DOC_DATE FECHA " & _
                                  ", FAC.DOC_TOTAL MONTO " & _
                                  ", CASE FAC.CANCELED " & _
                                  " WHEN 'Y'  THEN 'ANULADO' " & _
                                  "  ELSE 'EMITIDO' " & _
                                  " END ESTADO" & _
                                  " FROM T_INVOICE  FAC , T_SERIE  SER" & _
                                  " WHERE SER.SERIE_ID = FAC.SERIES " & _
                                  " and  ser.serie_id ")
        q.Append(SERIE_ID)
        q.Append(" and fac.route_id ")
        q.Append(ROUTE_ID)
        q.Append(" and fac.system_company_id ")
        q.Append(SYSTEM_COMPANY_ID)
        q.Append(" and #trunc_to_date#(fac.doc_date)   ")
        q.Append(START_DATE)
        q.Append(END_DATE)

        ' The result is returned as dataset hola with table Table1.
        Return dbManager.GetDataset(q.ToString, "hola", "hola", "Table1")
    End Function

    ''' <summary>
    ''' Same report as get_inv_log, read from T_CREDIT_NOTE instead of T_INVOICE. A change to the
    ''' filters or columns of one should be mirrored in the other.
    ''' </summary>
    Public Function get_nc_log(ByVal SERIE_ID As String, ByVal SYSTEM_COMPANY_ID As String, ByVal ROUTE_ID As String, ByVal START_DATE As String, ByVal END_DATE As String) As DataSet
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-GT")

        If SYSTEM_COMPANY_ID = Nothing OrElse SYSTEM_COMPANY_ID.Trim.Equals("") Then
            SYSTEM_COMPANY_ID = "=FAC.SYSTEM_COMPANY_ID"
        Else
            SYSTEM_COMPANY_ID = " like '%" & sql_text(SYSTEM_COMPANY_ID) & "%'"
        End If

        If SERIE_ID = Nothing OrElse SERIE_ID.Trim.Equals("") Then
            SERIE_ID = "=SER.SERIE_ID"
        Else
            SERIE_ID = " like '%" & sql_text(SERIE_ID) & "%'"
        End If

        If ROUTE_ID = Nothing OrElse ROUTE_ID.Trim.Equals("") Then
            ROUTE_ID = "=fac.ROUTE_ID"
        Else
            ROUTE_ID = " like '%" & sql_text(ROUTE_ID) & "%'"
        End If
        If START_DATE = Nothing OrElse START_DATE.Trim.Equals("") Then
            START_DATE = " between #TRUNC_TO_DATE#(#NVL#(fac.doc_date,#min_date#))"
        Else
            ' Same MM-dd-yyyy date text as in get_inv_log. An empty bound compares doc_date with
            ' itself, so that side of the range always passes for non-null dates.
            START_DATE = " between #DATE_TO_STRING#('" & Format(CDate(START_DATE), "MM-dd-yyyy") & "',#DATE_TO_STRING_FORMAT#) "
        End If
        If END_DATE = Nothing OrElse END_DATE.Trim.Equals("") Then
            END_DATE = " and #TRUNC_TO_DATE#(#NVL#(fac.doc_date,#min_date#))"
        Else
            END_DATE = " and #DATE_TO_STRING#('" & Format(CDate(END_DATE), "MM-dd-yyyy") & "',#DATE_TO_STRING_FORMAT#) "
        End If

        Dim q As New System.Text.StringBuilder
        q.Append("SELECT " & _
                                  " SER.SERIE SERIE " & _
                                  ", FAC.DOC_NUM NUMERO " & _
                                  ", FAC.CARD_NAME NOMBRE " & _
                                  ", FAC.DOC_DATE FECHA " & _
                                  ", FAC.DOC_TOTAL MONTO " & _
                                  ", CASE FAC.CANCELED " & _
                                  " WHEN 'Y'  THEN 'ANULADO' " & _
                                  "  ELSE 'EMITIDO' " & _
                                  " END ESTADO" & _
                                  " FROM T_CREDIT_NOTE  FAC , T_SERIE  SER" & _
                                  " WHERE SER.SERIE_ID = FAC.SERIES " & _
                                  " and  ser.serie_id ")
        q.Append(SERIE_ID)
        q.Append(" and fac.route_id ")
        q.Append(ROUTE_ID)
        q.Append(" and fac.system_company_id ")
        q.Append(SYSTEM_COMPANY_ID)
        q.Append(" and #trunc_to_date#(fac.doc_date)   ")
        q.Append(START_DATE)
        q.Append(END_DATE)

        ' Returns dataset hola with table Table1, the same shape as the invoice log.
        Return dbManager.GetDataset(q.ToString, "hola", "hola", "Table1")
    End Function


End Class
