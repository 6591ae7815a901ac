Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OracleClient



Namespace Data

    ''' <summary>
    ''' Turns .NET values into SQL literal text, using the dialect and date/time formats of the
    ''' DBManager passed to the constructor.
    ''' </summary>
    Public Class DBFormatter
        Dim m_DBManager As DBManager


        Public Sub New(ByVal dbManager As DBManager)
            Me.m_DBManager = dbManager
        End Sub

        Public Function FormatString(ByVal value As Object) As String
            ' Trims the text, doubles single quotes and wraps it in quotes, e.g. " it's " becomes
            ' 'it''s'.
            Return "'" & CType(value, String).Trim.Replace("'", "''") & "'"
        End Function


        Public Function FormatByteArray(ByVal value As Object) As String
            ' BitConverter yields text like 0A-FF. Removing the hyphens gives 0x0AFF, and CONVERT
            ' style 1 reads that 0x-prefixed hex text back as binary.
            Dim hexString As String = "0x" & (BitConverter.ToString(CType(value, Byte()))).Replace("-", String.Empty)
            Return "CONVERT(VARBINARY(MAX),'" & hexString & "',1)"
        End Function

        Public Function FormatNumeric(ByVal value As Object) As String
            ' Invariant culture keeps a period as the decimal separator whatever the server
            ' culture, e.g. 1.5 stays 1.5.
            Return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture).Trim
        End Function

        Public Function FormatDate(ByVal value As Object) As String
            ' The date is rendered with DateSystemFormat and quoted, then wrapped in the dialect's
            ' conversion function, so that format and function must agree.
            Return Me.m_DBManager.SQLDialect.FunctionConvertToDate("'" & CDate(value).ToString(Me.m_DBManager.DateSystemFormat) & "'")
        End Function

        Public Function FormatTime(ByVal value As Object) As String
            Return Me.m_DBManager.SQLDialect.FunctionConvertToTime("'" & CDate(value).ToString(Me.m_DBManager.TimeSystemFormat) & "'")
        End Function
        Public Function SQL_Trim(ByVal value As Object) As String
            ' Passes the raw text to the dialect's trim function without quoting, so the value
            ' must already be a column name or formatted literal.
            Return Me.m_DBManager.SQLDialect.FunctionTrim(value.ToString)
        End Function

    End Class

End Namespace
