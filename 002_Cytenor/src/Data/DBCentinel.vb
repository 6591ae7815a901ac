Imports System.Data
Imports System.Data.Common
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.OracleClient

Namespace Data

    Public Class DBCentinel
#Region "Atributos"
        Dim DBManager As DBManager
#End Region

        Public Sub New(ByVal manager As DBManager)
            Me.DBManager = manager
        End Sub

#Region "Propiedades"

        ' ------------------------------------------------------------- '
        ' ------------------------------------------------------------- '
        '  Propiedades                                                  '
        ' ------------------------------------------------------------- '
        ' ------------------------------------------------------------- '

        ''' <summary>
        ''' Simbolo de escape al realizar parametrizacion de la BDD
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetParameteScape() As String
            Get
                Select Case Me.DBManager.DatabaseEngine

                    Case DatabaseEngine.Oracle
                        Return ":"

                    Case DatabaseEngine.MSSQL
                        Return "@"

                End Select
            End Get
        End Property

        ''' <summary>
        ''' Clausula que puede ser obligatoria en la definicion de Consultas SELECT
        ''' dependiendo del lenguaje de la BDD
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FromDommyTable() As String
            Get
                Select Case Me.DBManager.DatabaseEngine

                    Case DatabaseEngine.Oracle
                        Return " FROM DUAL"

                    Case DatabaseEngine.MSSQL
                        Return ""

                End Select
            End Get
        End Property
#End Region

#Region "Metodos Publicos"

        ' ------------------------------------------------------------- '
        ' ------------------------------------------------------------- '
        '  Metodos Publicos                                             '
        ' ------------------------------------------------------------- '
        ' ------------------------------------------------------------- '


        ''' <summary>
        ''' Retorna un Instancia del DataAdaptarer compatible con la BDD
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetCommand(ByVal qry As String, ByVal connection As IDbConnection) As IDbCommand

            Select Case Me.DBManager.DatabaseEngine

                Case DatabaseEngine.Oracle
                    Return New OracleCommand(qry, connection)

                Case DatabaseEngine.MSSQL
                    Return New SqlCommand(qry, connection)

            End Select

        End Function

        ''' <summary>
        ''' Retorna un Instancia del DataAdaptarer compatible con la BDD
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetParameter() As IDataParameter

            Select Case Me.DBManager.DatabaseEngine

                Case DatabaseEngine.Oracle
                    Return New OracleParameter

                Case DatabaseEngine.MSSQL
                    Return New SqlParameter

            End Select

        End Function

        ''' <summary>
        ''' Retorna un Instancia del DataAdaptarer compatible con la BDD
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetCommand() As IDbCommand

            Select Case Me.DBManager.DatabaseEngine

                Case DatabaseEngine.Oracle
                    Return New OracleCommand

                Case DatabaseEngine.MSSQL
                    Return New SqlCommand

            End Select

        End Function


        ''' <summary>
        ''' Retorna una Instancia de la conexion con la BDD 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetConnection() As IDbConnection

            Select Case Me.DBManager.DatabaseEngine

                Case DatabaseEngine.Oracle
                    Return New OracleConnection(Me.DBManager.ConnectionString)

                Case DatabaseEngine.MSSQL
                    Return New SqlConnection(Me.DBManager.ConnectionString)

            End Select

        End Function

        ''' <summary>
        ''' Retorna un Instancia del DataAdaptarer compatible con la BDD
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDataAdapter(ByVal selectQuery As String, _
                                       ByVal connection As IDbConnection) As IDbDataAdapter
            Select Case Me.DBManager.DatabaseEngine

                Case DatabaseEngine.Oracle
                    Return New OracleDataAdapter(selectQuery, CType(connection, OracleConnection))

                Case DatabaseEngine.MSSQL
                    Return New SqlDataAdapter(selectQuery, CType(connection, SqlConnection))

            End Select
        End Function

        ''' <summary>
        ''' Retorna un Instancia del CommandBuilder compatible con la BDD
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetCommandBuilder(ByVal adapter As IDbDataAdapter) As DbCommandBuilder

            Select Case Me.DBManager.DatabaseEngine

                Case DatabaseEngine.Oracle
                    Return New OracleCommandBuilder(adapter)


                Case DatabaseEngine.MSSQL
                    Return New SqlCommandBuilder(adapter)

            End Select
        End Function

        ''' <summary>
        ''' Retorna un Instancia del objeto que maneja las normas sintacticas del SQL
        ''' de acuerdo al motor de BDD seleccionado
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSQLDialect() As Cytenor.Data.Dialects.IDialect

            Select Case Me.DBManager.DatabaseEngine

                Case DatabaseEngine.Oracle
                    Return New Cytenor.Data.Dialects.Oracle
                Case DatabaseEngine.MSSQL
                    Return New Cytenor.Data.Dialects.MSSQL

            End Select

        End Function

        ''' <summary>
        ''' Retorna el motor de BDD utilizado por la aplicación
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetDataBaseEngine() As DatabaseEngine
            Get
                Return Me.DBManager.DatabaseEngine
            End Get
        End Property

        Friend Function DbTypeToOracleDbType(ByVal dbType1 As System.Data.DbType) As System.Data.OracleClient.OracleType

            Select Case dbType1

                Case DbType.AnsiString, DbType.String
                    Return OracleType.VarChar

                Case DbType.AnsiStringFixedLength, DbType.StringFixedLength
                    Return OracleType.Char

                Case DbType.Byte, DbType.Int16, DbType.Int32, DbType.SByte, DbType.UInt16
                    Return OracleType.Number

                Case DbType.Single
                    Return OracleType.Float

                Case DbType.Double
                    Return OracleType.Double

                Case DbType.Date
                    Return OracleType.DateTime

                Case DbType.DateTime
                    Return OracleType.DateTime

                Case DbType.Time
                    Return OracleType.DateTime

                Case DbType.Binary
                    Return OracleType.Blob

                Case DbType.Boolean
                    Return OracleType.Byte

                Case DbType.Currency, DbType.Decimal, DbType.Int64, DbType.UInt64, DbType.VarNumeric
                    Return OracleType.Number

                Case DbType.Object
                    Return OracleType.Blob

                Case DbType.Guid
                    Return OracleType.Raw

                Case Else
                    Throw New NotSupportedException
            End Select

        End Function

        Friend Function DbTypeToSqlDbType(ByVal dbType1 As System.Data.DbType) As SqlDbType

            Select Case dbType1

                Case DbType.AnsiString
                    Return SqlDbType.VarChar

                Case DbType.String
                    Return SqlDbType.NVarChar

                Case DbType.AnsiStringFixedLength
                    Return SqlDbType.Char

                Case DbType.StringFixedLength
                    Return SqlDbType.NChar

                Case DbType.Byte, DbType.Int16
                    Return SqlDbType.SmallInt

                Case DbType.Int32
                    Return SqlDbType.Int

                Case DbType.Single
                    Return SqlDbType.Float

                Case DbType.Double
                    Return SqlDbType.Float

                Case DbType.Date
                    Return SqlDbType.Date

                Case DbType.DateTime
                    Return SqlDbType.DateTime

                Case DbType.Time
                    Return SqlDbType.Time

                Case DbType.Binary
                    Return SqlDbType.Image

                Case DbType.Boolean
                    Return SqlDbType.Bit

                Case DbType.Int64, DbType.UInt64, DbType.VarNumeric
                    Return SqlDbType.BigInt

                Case DbType.Decimal
                    Return SqlDbType.Decimal

                Case DbType.Currency
                    Return SqlDbType.Money

                Case DbType.Object
                    Return SqlDbType.Variant

                Case DbType.Guid
                    Return SqlDbType.UniqueIdentifier

                Case Else
                    Throw New NotSupportedException

            End Select

        End Function

        ''' <summary>
        ''' Establece el valor del tipo DbType del objeto especifico que implemente la interface IDBParameter 
        ''' de acuerdo con el motor de BDD seleccionado.
        ''' </summary>
        ''' <param name="parameter">Instancia de IDBParameter a asignarle el tipo de datos</param>
        ''' <param name="value">Tipo de Datos segun System.Data.DbType</param>
        ''' <remarks></remarks>
        Public Sub SetDbType(ByRef parameter As IDataParameter, ByVal value As System.Data.DbType)
            Select Case Me.DBManager.DatabaseEngine

                Case DatabaseEngine.Oracle
                    CType(parameter, OracleParameter).OracleType = Me.DbTypeToOracleDbType(value)

                Case DatabaseEngine.MSSQL
                    CType(parameter, SqlParameter).SqlDbType = Me.DbTypeToSqlDbType(value)

            End Select
        End Sub

#End Region

    End Class


End Namespace
