Option Explicit On
Option Strict On

Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI.Page
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

''' <summary>
''' Shared utilities for ASP.NET pages: building LIKE patterns, registering alert and close scripts,
''' DES string encryption, mapping DBNull to Nothing, and flattening error text.
''' </summary>
Public Class Helper

#Region "Miembro"

    ''' <summary>
    ''' Encrypt uses only the first eight characters of this value, as UTF-8 bytes, for its DES key.
    ''' </summary>
    Private Shared encrypt_key As String = "ENCRYPTION_KEY"
    Private Shared bol_debug As Boolean = True

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Builds a quoted LIKE pattern with apostrophes doubled, so ab'c becomes '%ab''c%'. Nothing,
    ''' empty or blank input gives '%%%', which matches any text. In VB, comparing a String to
    ''' Nothing also catches "", and OrElse keeps Trim from being called on Nothing.
    ''' </summary>
    Public Shared Function fix_string_param(ByVal str_value As String) As String
        If str_value = Nothing OrElse str_value.Trim.Equals("") Then Return "'%%%'"

        Return "'%" & str_value.Replace("'", "''") & "%'"
    End Function

    Private Shared Function js_string(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty

        Dim sb As StringBuilder = New StringBuilder(value.Length)
        For Each c As Char In value
            Dim code As Integer = AscW(c)
            If c = "\"c Then
                sb.Append("\\")
            ElseIf code < 32 OrElse code = &H2028 OrElse code = &H2029 OrElse c = """"c OrElse c = "'"c OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c Then
                sb.Append(String.Format("\u{0:x4}", code))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Shows an alert and then reloads the window four parent levels up. This method,
    ''' CloseWindow(strMsg, page) and AfxMsgBox share the key "AfxMsgBox". Only the first of them
    ''' registered on a page in a request is emitted, because RegisterStartupScript ignores a
    ''' repeated type and key.
    ''' </summary>
    Public Shared Sub RefreshSession(ByVal strMsg As String, ByRef frmParent As System.Web.UI.Page)
        Dim sb As StringBuilder = New StringBuilder

        sb.Append("alert(""" & js_string(strMsg) & """);" & vbNewLine)
        sb.Append("window.parent.parent.parent.parent.location.reload();" + vbNewLine)

        ' Passing True makes ASP.NET add the script tags around the text.
        frmParent.ClientScript.RegisterStartupScript(frmParent.GetType(), "AfxMsgBox", sb.ToString, True)
    End Sub

    Public Shared Sub CloseWindow(ByVal strMsg As String, ByRef frmParent As System.Web.UI.Page)
        Dim sb As StringBuilder = New StringBuilder

        sb.Append("alert(""" & js_string(strMsg) & """);" & vbNewLine)
        sb.Append("window.close();" + vbNewLine)

        frmParent.ClientScript.RegisterStartupScript(frmParent.GetType(), "AfxMsgBox", sb.ToString, True)
    End Sub

    Public Shared Sub AfxMsgBox(ByVal strMsg As String, ByRef frmParent As System.Web.UI.Page)
        Dim sb As StringBuilder = New StringBuilder

        sb.Append("alert(""" & js_string(strMsg) & """);")

        frmParent.ClientScript.RegisterStartupScript(frmParent.GetType(), "AfxMsgBox", sb.ToString, True)
    End Sub

    ''' <summary>
    ''' The function name is inserted unescaped, and only the message goes through js_string. The
    ''' script tags are written here, so the tag-adding overload is not used.
    ''' </summary>
    Public Shared Sub CallFunction(ByVal strMsg As String, ByVal strFunctionName As String, ByRef frmParent As System.Web.UI.Page)
        Dim sb As StringBuilder = New StringBuilder

        sb.Append("<script language='javascript'>")
        sb.Append("" & strFunctionName & "(""" & js_string(strMsg) & """);")
        sb.Append("</script>")

        frmParent.ClientScript.RegisterStartupScript(frmParent.GetType(), "CallFunction", sb.ToString())
    End Sub

    ''' <summary>
    ''' Uses its own key "CloseWindow", so it can be registered together with one of the "AfxMsgBox"
    ''' scripts.
    ''' </summary>
    Public Shared Sub CloseWindow(ByRef frmParent As System.Web.UI.Page)
        Dim sb As StringBuilder = New StringBuilder

        sb.Append("<script language='javascript'>")
        sb.Append("window.close();")
        sb.Append("</script>")
        frmParent.ClientScript.RegisterStartupScript(frmParent.GetType(), "CloseWindow", sb.ToString)
    End Sub

    ''' <summary>
    ''' Encrypts UTF-8 text with DES, using the first eight characters of encrypt_key and a fixed
    ''' IV, and returns Base64. Any exception gives Nothing, for example a Nothing input, or key
    ''' characters whose UTF-8 form is not exactly eight bytes.
    ''' </summary>
    Public Shared Function Encrypt(ByVal strText As String) As String
        Dim dby_key() As Byte
        Dim dby_IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        Try
            dby_key = System.Text.Encoding.UTF8.GetBytes(Strings.Left(encrypt_key, 8))
            Dim inputByteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(strText)
            Dim objDESCryptoServiceProvider As New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim memoryStream As MemoryStream = New MemoryStream
            Dim cryptoStream As New CryptoStream(memoryStream, objDESCryptoServiceProvider.CreateEncryptor(dby_key, dby_IV), CryptoStreamMode.Write)
            cryptoStream.Write(inputByteArray, 0, inputByteArray.Length)
            ' Writes the final padded block. Without it, memoryStream would lack the last block.
            cryptoStream.FlushFinalBlock()
            Encrypt = Convert.ToBase64String(memoryStream.ToArray())
        Catch exc As System.Exception
            Encrypt = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reverses Encrypt only when the first eight characters of sDecrKey match those of the
    ''' encrypting key, because the IV is the same fixed value. Bad Base64 or a wrong key (seen as a
    ''' padding error) gives Nothing. A Nothing strText throws before the Try, because the array is
    ''' sized from its length.
    ''' </summary>
    Public Shared Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String
        Dim byKey() As Byte
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        Dim inputByteArray(strText.Length) As Byte

        Try
            byKey = System.Text.Encoding.UTF8.GetBytes(Strings.Left(sDecrKey, 8))
            Dim objDESCryptoServiceProvider As New System.Security.Cryptography.DESCryptoServiceProvider()
            ' Replaces the array allocated above with the decoded bytes.
            inputByteArray = Convert.FromBase64String(strText)
            Dim memoryStream As New MemoryStream()
            Dim cryptoStream As New CryptoStream(memoryStream, objDESCryptoServiceProvider.CreateDecryptor(byKey, IV), _
            CryptoStreamMode.Write)
            cryptoStream.Write(inputByteArray, 0, inputByteArray.Length)
            cryptoStream.FlushFinalBlock()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Decrypt = encoding.GetString(memoryStream.ToArray())
        Catch exc As Exception
            Decrypt = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps DBNull to Nothing and returns every other value unchanged, so values read from the
    ''' database can be tested with Is Nothing.
    ''' </summary>
    Public Shared Function get_value(ByVal obj As Object) As Object
        If (Information.IsDBNull(obj)) Then Return Nothing

        Return obj

    End Function


    ''' <summary>
    ''' Removes both quote characters and all line breaks from the message, then joins the three
    ''' parts with hyphens. ("Login", "E01", "Can't connect") gives "Login-E01-Cant connect", a
    ''' single line with no quotes.
    ''' </summary>
    Public Shared Function get_custom_error(ByVal str_source As String, ByVal str_code As String, ByVal str_error As String) As String

        str_error = str_error.Replace("""", "").Replace("'", "").Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "")
        Return str_source + "-" + str_code + "-" + str_error

    End Function


#End Region

End Class
