Imports System
Imports System.Web.UI
Imports System.Web
Imports System.Data
Imports System.IO
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports System.Text
Imports System.Security.Cryptography


''' <summary>
''' Shared helpers for building SQL LIKE literals, registering client-side script on ASP.NET pages,
''' DES string encryption and shaping error text.
''' </summary>
Public Class cls_helper
    Public Shared ds_schema As DataSet

    Public Shared encrypt_key As String = "YOUR_ENCRYPTION_KEY"
    Public Shared bol_debug As Boolean = False

#Region "FUNCS"

    ''' <summary>
    ''' Builds a quoted LIKE pattern. Nothing, empty or whitespace-only input gives '%%%', which
    ''' matches any non-null string. Otherwise single quotes are doubled so the text stays one SQL
    ''' literal, e.g. O'Brien becomes '%O''Brien%'.
    ''' </summary>
    Public Shared Function fix_string_param(ByVal str_value As String) As String

        Dim str_rtn As String

        ' In VB a string compared with Nothing is also equal when it is empty, and OrElse stops
        ' before Trim when the value is Nothing.
        If str_value = Nothing OrElse str_value.Trim.Equals("") Then
            str_rtn = "'%%%'"
        Else
            str_rtn = "'%" & str_value.Replace("'", "''") & "%'"
        End If

        Return str_rtn
    End Function

    ''' <summary>
    ''' Shows an alert, then reloads the window four parent levels up. The key AfxMsgBox is shared
    ''' with CloseWindow(msg, page) and AfxMsgBox, and RegisterStartupScript ignores a repeated
    ''' type/key pair, so only the first of these registered on a page is emitted.
    ''' </summary>
    Public Shared Sub RefreshSession(ByVal strMsg As String, ByRef frmParent As Page)

        Dim strBuilder As New StringBuilder()

        strBuilder.Append("alert(""" + strMsg + """);" & vbCrLf)
        strBuilder.Append("window.parent.parent.parent.parent.location.reload();" & vbCrLf)

        ' The True argument makes ASP.NET wrap the script text in script tags.
        frmParent.ClientScript.RegisterStartupScript(frmParent.GetType(), "AfxMsgBox", strBuilder.ToString, True)

    End Sub

    Public Shared Sub CloseWindow(ByVal strMsg As String, ByRef frmParent As Page)

        Dim strBuilder As New StringBuilder()

        strBuilder.Append("alert(""" + strMsg + """);" & vbCrLf)
        strBuilder.Append("window.close();" & vbCrLf)


        frmParent.ClientScript.RegisterStartupScript(frmParent.GetType(), "AfxMsgBox", strBuilder.ToString, True)

    End Sub

    Public Shared Sub AfxMsgBox(ByVal strMsg As String, ByRef frmParent As Page)

        Dim strBuilder As New StringBuilder()

        ' The message is JavaScript-encoded, so quotes or line breaks in it cannot end the string
        ' literal.
        strBuilder.Append("alert(""" + HttpUtility.JavaScriptStringEncode(strMsg) + """);")

        frmParent.ClientScript.RegisterStartupScript(frmParent.GetType(), "AfxMsgBox", strBuilder.ToString, True)

    End Sub

    ''' <summary>
    ''' Calls the named client function with the encoded message as its one argument. The function
    ''' name is inserted as given, and the script tags are added by hand, so no addScriptTags flag
    ''' is passed.
    ''' </summary>
    Public Shared Sub CallFunction(ByVal strMsg As String, ByVal strFunctionName As String, ByRef frmParent As Page)

        Dim strBuilder As New StringBuilder()
        strBuilder.Append("<script language='javascript'>")
        strBuilder.Append("" + strFunctionName + "(""" + HttpUtility.JavaScriptStringEncode(strMsg) + """);")
        strBuilder.Append("</script>")
        frmParent.ClientScript.RegisterStartupScript(frmParent.GetType(), "CallFunction", strBuilder.ToString)

    End Sub

    ''' <summary>
    ''' Registers under its own key, so it can be emitted alongside one of the AfxMsgBox-keyed
    ''' alerts.
    ''' </summary>
    Public Shared Sub CloseWindow(ByRef frmParent As Page)

        Dim strBuilder As New StringBuilder()
        strBuilder.Append("<script language='javascript'>")
        strBuilder.Append("window.close();")
        strBuilder.Append("</script>")
        frmParent.ClientScript.RegisterStartupScript(frmParent.GetType(), "CloseWindow", strBuilder.ToString)

    End Sub

    ''' <summary>
    ''' DES-encrypts the UTF-8 bytes of the text and returns Base64. Only the first 8 characters of
    ''' the key are used, and DES needs exactly 8 key bytes, so a key prefix that encodes to any
    ''' other length makes CreateEncryptor throw. With the IV fixed, the same text and key give the
    ''' same output on every call.
    ''' </summary>
    Public Shared Function Encrypt(ByVal strText As String, ByVal strEncrKey As String) As String

        Dim byKey() As Byte
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        Try

            byKey = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, 8))
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(strText)
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(byKey, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' Writes the final padded block; without it the output would lack its last bytes and
            ' Decrypt would fail.
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray)

        Catch ex As Exception

            ' Bare Throw rethrows with the original stack trace.
            Throw


        End Try

    End Function

    ''' <summary>
    ''' Reverses Encrypt, which requires the same first 8 key characters and the same IV. Bad Base64
    ''' raises a FormatException and a wrong key usually a padding CryptographicException, and both
    ''' are rethrown.
    ''' </summary>
    Public Shared Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String

        Dim byKey() As Byte
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        ' This sizing is discarded when FromBase64String replaces the array.
        Dim inputByteArray(strText.Length) As Byte

        Try

            byKey = System.Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 8))
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            inputByteArray = Convert.FromBase64String(strText)
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(byKey, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Dim textEncoding As Encoding = Encoding.UTF8
            Return textEncoding.GetString(ms.ToArray)

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Turns DBNull.Value from a row or reader into Nothing; any other value is returned unchanged.
    ''' </summary>
    Public Shared Function get_value(ByVal obj As Object) As Object

        If IsDBNull(obj) Then
            Return Nothing
        Else
            Return obj
        End If

    End Function

    ''' <summary>
    ''' Joins source, code and message with hyphens after stripping double quotes, single quotes, CR
    ''' and LF from the message. For example, DB, 42 and Can't "x" give DB-42-Cant x, which can sit
    ''' inside a quoted script string without ending it.
    ''' </summary>
    Public Shared Function get_custom_error(ByVal str_source As String, _
                                            ByVal str_code As String, _
                                            ByVal str_error As String) As String

        str_error = str_error.Replace(Chr(34), "") _
                            .Replace(Chr(39), "") _
                            .Replace(Chr(13) & Chr(10), "") _
                            .Replace(Chr(13), "") _
                            .Replace(Chr(10), "")
        Return str_source & "-" & str_code & "-" & str_error

    End Function

#End Region


End Class
