''' <summary>
''' Part 002's DBManager.import_file through the eSFA DBManager: an Excel 2003 XML workbook (first
''' sheet, a header row, the table's columns then a delete flag) into t_user, against the SQL
''' Server stand-in.
''' </summary>
Public Class ImportFileTests

    Private ReadOnly db As New Cytenor.Application.eSFA.Data.DBManager
    ''' <summary>
    ''' User ids are prefixed with this id, so each test's rows are matched by LIKE id%.
    ''' </summary>
    Private ReadOnly id As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 10)

    Private Sub AddUser(ByVal userId As String, ByVal firstName As String)
        db.ExecuteNonQuery("INSERT INTO t_user (user_id, first_name, last_name, password, user_type) VALUES ('" & id & userId & "', '" & firstName & "', 'Apellido', 'x', 'V')")
    End Sub

    ' A SpreadsheetML workbook whose first sheet holds the rows given (cells split on "|").
    Private Function Workbook(ByVal ParamArray rows As String()) As String
        ' Every cell is written as a String and placed on the first sheet, which is named t_user.
        Dim xml As New System.Text.StringBuilder("<?xml version=""1.0""?><?mso-application progid=""Excel.Sheet""?>" &
            "<Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""t_user""><Table>")
        For Each row As String In rows
            xml.Append("<Row>")
            For Each cell As String In row.Split("|"c)
                xml.Append("<Cell><Data ss:Type=""String"">" & cell & "</Data></Cell>")
            Next
            xml.Append("</Row>")
        Next
        ' A second sheet follows the first, so the workbook always has more than one sheet.
        xml.Append("</Table></Worksheet><Worksheet ss:Name=""otra""><Table><Row><Cell><Data ss:Type=""String"">x</Data></Cell></Row></Table></Worksheet></Workbook>")
        ' The file is named after the id, so tests never write to the same path.
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), id & ".xml")
        System.IO.File.WriteAllText(path, xml.ToString())
        Return path
    End Function

    <Fact>
    Public Sub import_file_inserts_updates_and_deletes_the_sheets_rows()
        AddUser("1", "Ana")
        AddUser("2", "Beto")
        AddUser("3", "Carla")
        Dim file As String = Workbook("USER_ID|EMAIL_ADDRESS|FIRST_NAME|LAST_NAME|LOCKED|MMT_CODE|PASSWORD|USER_TYPE|VENDEDOR_ID|BORRAR",
                                      id & "1|a@x.com|Anita|Perez|N|M1|clave1|V|V1|0",
                                      id & "2|b@x.com|Beto|Lopez|N|M2|clave2|V|V2|1",
                                      id & "4|d@x.com|Dora|Diaz|N|M4|clave4|S|V4|0")
        ' Flag 0 on user 1 updates it, flag 1 on user 2 deletes it, and user 4 is new. User 3 is
        ' not in the sheet.
        Assert.Equal("MSG|Proceso Exitoso", db.import_file(file, "t_user"))
        Dim rows As String = db.GetResultsJoined("SELECT user_id + ':' + first_name + ':' + password + ':' + ISNULL(vendedor_id, '-') FROM t_user WHERE user_id LIKE '" & id & "%' ORDER BY user_id", ",")
        Dim key As String = Cytenor.cls_helper.encrypt_key
        ' Imported passwords are stored encrypted with cls_helper.encrypt_key. Carla keeps her
        ' plain x, and her NULL vendedor_id shows as "-".
        Assert.Equal(id & "1:Anita:" & Cytenor.cls_helper.Encrypt("clave1", key) & ":V1," & id & "3:Carla:x:-," & id & "4:Dora:" & Cytenor.cls_helper.Encrypt("clave4", key) & ":V4", rows)
    End Sub

    <Fact>
    Public Sub import_file_of_a_stored_row_without_its_delete_flag_answers_ERR_and_changes_nothing()
        AddUser("1", "Ana")
        ' The row has nine cells under ten headers, so its BORRAR cell is missing.
        Dim file As String = Workbook("USER_ID|EMAIL_ADDRESS|FIRST_NAME|LAST_NAME|LOCKED|MMT_CODE|PASSWORD|USER_TYPE|VENDEDOR_ID|BORRAR",
                                      id & "1|a@x.com|Anita|Perez|N|M1|clave1|V|V1")
        Assert.StartsWith("ERR|", db.import_file(file, "t_user"))
        Assert.Equal(id & "1:Ana", db.GetResultsJoined("SELECT user_id + ':' + first_name FROM t_user WHERE user_id LIKE '" & id & "%'", ","))
    End Sub

    <Fact>
    Public Sub import_file_of_a_missing_file_answers_ERR()
        ' The reply is ERR| followed by the opening of the missing-file message, and the assertion
        ' fixes its exact length.
        Assert.Equal("ERR|Could not find f", db.import_file(System.IO.Path.Combine(System.IO.Path.GetTempPath(), id & "-none.xml"), "t_user"))
    End Sub

End Class
