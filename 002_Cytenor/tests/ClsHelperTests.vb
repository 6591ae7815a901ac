''' <summary>
''' Checks cls_helper against fixed expected text: Encrypt gives text unlike its input that Decrypt
''' turns back with the same key, fix_string_param quotes text for a LIKE, get_custom_error joins
''' its parts, and each page helper registers a script under a given key, read back through
''' HelperTests.Registered.
''' </summary>
Public Class ClsHelperTests

    <Fact>
    Public Sub Encrypt_then_Decrypt_gives_back_the_text()
        Dim cipher As String = Cytenor.cls_helper.Encrypt("Clave#2026 ñ", "k3y-0001")
        Assert.NotEqual("Clave#2026 ñ", cipher)
        Assert.Equal("Clave#2026 ñ", Cytenor.cls_helper.Decrypt(cipher, "k3y-0001"))
    End Sub

    <Fact>
    Public Sub fix_string_param_wraps_the_text_for_a_like()
        ' Empty text gives '%%%', while text gets its single quote doubled and is wrapped in % and
        ' quotes, so O'Neil becomes '%O''Neil%'.
        Assert.Equal("'%%%'", Cytenor.cls_helper.fix_string_param(""))
        Assert.Equal("'%O''Neil%'", Cytenor.cls_helper.fix_string_param("O'Neil"))
    End Sub

    <Fact>
    Public Sub get_custom_error_joins_the_parts_without_quotes_or_line_breaks()
        ' The parts are joined with hyphens, and the double quotes, single quotes and the trailing
        ' CR and LF are dropped from the message.
        Assert.Equal("import-13-Fila 2 no valida", Cytenor.cls_helper.get_custom_error("import", "13", "Fila ""2"" no 'valida'" & vbCr & vbLf))
    End Sub

    <Fact>
    Public Sub Page_helpers_register_their_scripts()
        ' RefreshSession, both CloseWindow overloads and AfxMsgBox share the key AfxMsgBox, while
        ' CallFunction and the argument-less CloseWindow register under their own names.
        Assert.Contains("alert(""Sesion vencida"");" & vbCrLf & "window.parent.parent.parent.parent.location.reload();" & vbCrLf, HelperTests.Registered("AfxMsgBox", Sub(p) Cytenor.cls_helper.RefreshSession("Sesion vencida", p)))
        Assert.Contains("alert(""Adios"");" & vbCrLf & "window.close();" & vbCrLf, HelperTests.Registered("AfxMsgBox", Sub(p) Cytenor.cls_helper.CloseWindow("Adios", p)))
        Assert.Contains("alert(""Guardado"");", HelperTests.Registered("AfxMsgBox", Sub(p) Cytenor.cls_helper.AfxMsgBox("Guardado", p)))
        Assert.Contains("<script language='javascript'>avisar(""Hecho"");</script>", HelperTests.Registered("CallFunction", Sub(p) Cytenor.cls_helper.CallFunction("Hecho", "avisar", p)))
        Assert.Contains("<script language='javascript'>window.close();</script>", HelperTests.Registered("CloseWindow", Sub(p) Cytenor.cls_helper.CloseWindow(p)))
    End Sub

End Class
