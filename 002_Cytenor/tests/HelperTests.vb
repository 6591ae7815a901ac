''' <summary>
''' Part 002's Helper: LIKE parameters, error text, encryption with its own key, and the scripts
''' its page helpers register on a System.Web.UI.Page.
''' </summary>
Public Class HelperTests

    ' The page's registered startup scripts as the page writes them out. ClientScriptManager writes
    ' them only while a page renders under a web host, so its own writer is called (Mono's name).
    Friend Shared Function StartupScripts(ByVal page As System.Web.UI.Page) As String
        Dim sw As New System.IO.StringWriter()
        GetType(System.Web.UI.ClientScriptManager).GetMethod("WriteStartupScriptBlocks", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance) _
            .Invoke(page.ClientScript, New Object() {New System.Web.UI.HtmlTextWriter(sw)})
        Return sw.ToString()
    End Function

    ' Calls the helper on a new page; checks the key is registered and gives the page's scripts.
    Friend Shared Function Registered(ByVal key As String, ByVal helper As Action(Of System.Web.UI.Page)) As String
        Dim page As New System.Web.UI.Page()
        helper(page)
        Assert.True(page.ClientScript.IsStartupScriptRegistered(page.GetType(), key))
        Return StartupScripts(page)
    End Function

    <Fact>
    Public Sub fix_string_param_wraps_the_text_for_a_like()
        Assert.Equal("'%%%'", Cytenor.Helper.fix_string_param(Nothing))
        Assert.Equal("'%%%'", Cytenor.Helper.fix_string_param("  "))
        Assert.Equal("'%l''x%'", Cytenor.Helper.fix_string_param("l'x"))
    End Sub

    <Fact>
    Public Sub get_custom_error_joins_the_parts_without_quotes_or_line_breaks()
        Assert.Equal("update-5-No se pudo", Cytenor.Helper.get_custom_error("update", "5", "No ""se"" 'pudo'" & vbCrLf & vbLf))
    End Sub

    <Fact>
    Public Sub Encrypt_uses_the_helpers_key_and_Decrypt_gives_back_the_text()
        Dim cipher As String = Cytenor.Helper.Encrypt("Clave#2026")
        Assert.Equal(Cytenor.cls_helper.Encrypt("Clave#2026", "ENCRYPTION_KEY"), cipher)
        Assert.Equal("Clave#2026", Cytenor.Helper.Decrypt(cipher, "ENCRYPTION_KEY"))
    End Sub

    <Fact>
    Public Sub Page_helpers_register_their_scripts_with_the_message_escaped()
        Dim msg As String = "Listo ""ya""</script>"
        Dim esc As String = "Listo \u0022ya\u0022\u003c/script\u003e"
        Assert.Contains("alert(""" & esc & """);" & vbCrLf & "window.parent.parent.parent.parent.location.reload();" & vbCrLf, Registered("AfxMsgBox", Sub(p) Cytenor.Helper.RefreshSession(msg, p)))
        Assert.Contains("alert(""" & esc & """);" & vbCrLf & "window.close();" & vbCrLf, Registered("AfxMsgBox", Sub(p) Cytenor.Helper.CloseWindow(msg, p)))
        Assert.Contains("alert(""" & esc & """);", Registered("AfxMsgBox", Sub(p) Cytenor.Helper.AfxMsgBox(msg, p)))
        Assert.Contains("<script language='javascript'>avisar(""" & esc & """);</script>", Registered("CallFunction", Sub(p) Cytenor.Helper.CallFunction(msg, "avisar", p)))
        Assert.Contains("<script language='javascript'>window.close();</script>", Registered("CloseWindow", Sub(p) Cytenor.Helper.CloseWindow(p)))
    End Sub

End Class
