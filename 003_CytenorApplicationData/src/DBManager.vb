' Abstract base that adds two query helpers to the inherited data manager: one joins the first
' column of a query's rows into one string, the other hands out the next number of a series by
' reading it and then advancing it.
Imports Cytenor.Data

Public MustInherit Class DBManager
    Inherits Cytenor.Data.DBManager

    Public Function GetResultsJoined(ByVal qry As String, ByVal separator As String) As String
        Try
            Dim builder As New System.Text.StringBuilder, table As DataTable
            table = GetDatatable(qry, -1)

            ' The separator goes only between items, so rows A, B, C with "," give "A,B,C", and no
            ' rows give an empty string.
            For i As Integer = 0 To table.Rows.Count - 1
                builder.Append(table.Rows(i).Item(0))
                If i < table.Rows.Count - 1 Then
                    builder.Append(separator)
                End If
            Next i

            GetResultsJoined = builder.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function obtieneValorSerie(ByVal serieid As String, ByVal serieType As String, ByVal system_company_id As String) As String
        Dim v As Object
        Dim str As String
        ' Quotes are doubled in every value, and a series whose next number has passed its last
        ' number returns no row, which leads to the throw below.
        str = "SELECT next_number value FROM t_serie WHERE serie_id = '" & Replace(serieid, "'", "''") & "' and serie_type = '" & Replace(serieType, "'", "''") & "' and system_company_id = '" & Replace(system_company_id, "'", "''") & "' and LAST_NUMBER >= NEXT_NUMBER "
        v = GetString(str, -1)
        If v Is Nothing OrElse v Is DBNull.Value OrElse CStr(v) = "" Then Throw New StrongTypingException("No existe la serie para este deposito")
        ' For example, reading 41 sets next_number to 42 only while it is still 41.
        str = "UPDATE t_serie SET next_number = " & (CInt(v) + 1).ToString() & " WHERE serie_id = '" & Replace(serieid, "'", "''") & "' and serie_type = '" & Replace(serieType, "'", "''") & "' and system_company_id = '" & Replace(system_company_id, "'", "''") & "' and next_number = " & CInt(v).ToString()
        ' The update takes the number only if no other user took it since it was read.
        If ExecuteSQLString(str, -1) <> 1 Then Throw New StrongTypingException("El numero de la serie ya fue tomado, intente de nuevo")
        ' The number returned is the one read, 41 in the example.
        Return v.ToString()
    End Function

End Class
