Imports System.Text

Namespace Data.Dialects
	''' <summary>
	''' Dialecto Oracle para la construcción de las consultas de Oracle.  Implementa los métodos para convertir las expresiones
	''' a las consultas con este dialecto.
	''' Soporta la mayor parte de las funcionalidades disponibles de oracle, a excepción de:
	'''		Common Table Expressions
	'''		
	''' </summary>
	Public Class Oracle
		Inherits BaseDialect
		Implements IDialect


#Region "Fromulas de agregación"

		''' <summary>
		''' Devuelve el valor máximo de la expresión pasada
		''' </summary>
		''' <param name="expression">Expresión del campo a tratar</param>
		''' <example>
		''' <code>
		'''	AggMax(New ExpressionBuilder("PRECIO",DBManager))
		''' </code>
		''' </example>
		Public Function AggMax(ByVal expression As String) As String Implements IDialect.AggMax
			Return "MAX(" & expression & ")"
		End Function

		''' <summary>
		''' Devuelve el recuento de filas 
		''' </summary>
		''' <param name="expression">Expresión del campo a tratar</param>
		''' <example>
		''' <code>
		'''	AggCount(New ExpressionBuilder("PRECIO",DBManager))
		''' </code>
		''' </example>
		Public Function AggCount(ByVal expression As String) As String Implements IDialect.AggCount
			Return "COUNT(" & expression & ")"
		End Function


		''' <summary>
		''' Devuelve el valor mínimo de la expresión pasada
		''' </summary>
		''' <param name="expression">Expresión del campo a tratar</param>
		''' <example>
		'''	AggMin(New ExpressionBuilder("PRECIO",DBManager))
		''' </example>
		Public Function AggMin(ByVal expression As String) As String Implements IDialect.AggMin
			Return "MIN(" & expression & ")"
		End Function

		''' <summary>
		''' Devuelve la suma de la expresión pasada
		''' </summary>
		''' <param name="expression">Expresión del campo a tratar</param>
		''' <example>
		'''	AggSum(New ExpressionBuilder("PRECIO",DBManager))
		''' </example>
		Public Function AggSum(ByVal expression As String) As String Implements IDialect.AggSum
			Return "SUM(" & expression & ")"
		End Function

#End Region


#Region "Update Statement"

		''' <summary>
		''' Devuelve la construccción de la instrucción a emplear para actualizar un campo
		''' </summary>
		''' <param name="field">Campo a actualizar</param>
		''' <param name="value">Valor que tomará el campo</param>
		''' <example>
		''' Si se desea actualizar el precio de un determinado campo a "33.5" se puede 
		''' emplear la siguiente sentencia:
		''' <code>
		''' UpdateField(NEW ExpressionBuilder("PRECIO";DBManager),33.5)
		''' </code>
		'''	</example>
		Public Function UpdateField(ByVal field As ExpressionBuilder, ByVal value As Object) As String Implements IDialect.UpdateField
			Return _UpdateField(field, value)
		End Function

#End Region

#Region "FROM Statement"

		''' <summary>
		''' Devuelve la construcción de la instrucción FROM correspondiente a la tabla
		''' </summary>
		''' <param name="tableName">Tabla a consultar</param>
		''' <param name="alias">Alias para la tabla</param>
		''' <example>
		''' Para declarar la tabla de titulos se puede empelar la siguiente sentencia
		''' <code>
		''' FromTable("titulos","T") 
		'''	</code>
		''' </example>
		Public Function FromTable(ByVal tableName As String, ByVal [alias] As String) As String Implements IDialect.FromTable
			Dim sbSQL As New System.Text.StringBuilder
			sbSQL.Append(tableName)
			If [alias] <> String.Empty Then
				sbSQL.Append(" " & [alias])

			End If
			Return sbSQL.ToString
		End Function

#End Region

#Region "SELECT Statement"
		''' <summary>
		''' Devuelve la construcción de la instrucción necesaria para solicitar el valor del campo 
		''' </summary>
		''' <param name="tableName">Tabla a la que hace referencia la columna</param>
		''' <param name="field">Nombre de la columna 
		''' <example>
		''' La expresión para seleccionar la columna ID de la tabla demo sería:
		''' <code>
		''' SelectField("demo",New ExpressionBuilder("id"),"")
		''' </code>
		''' </example>
		''' </param>
		''' <param name="alias">Alias al que se va a hacer referencia de la columna</param>
		Public Function SelectField(ByVal tableName As String, ByVal field As ExpressionBuilder, ByVal [alias] As String) As String Implements IDialect.SelectField
			Dim sbSelect As New System.Text.StringBuilder

			If tableName <> String.Empty Then
				sbSelect.Append(tableName & ".")
			End If

			sbSelect.Append(field.expression)

			If [alias] <> String.Empty Then
				sbSelect.Append(" AS " & """" & [alias] & """")
			End If

			Return sbSelect.ToString
		End Function
#End Region

#Region "WHERE Statement"

		''' <summary>
		''' Construye la cláusula de condición, para filtrar, que corresponda al filtrado 
		''' de un registro o campo
		''' </summary>
		''' <param name="field">Definición del campo</param>
		''' <param name="relationalOperator">Operador a emplearse</param>
		''' <param name="value">Valor que se buscará en el campo</param>
		''' <example>
		''' Para filtrar los productos cuyo código se empieza a construir del siguiente modo:
		''' <code>
		''' WhereExpression(New ExpressionBuilder("IDPRODUCTO";DBManager),RelOps.StartsWith, 
		''' </code>
		''' </example>
		Public Function WhereExpression(ByVal field As ExpressionBuilder, ByVal relationalOperator As RelOps, ByVal value As ExpressionBuilder, ByVal addQoutesToValue As Boolean) As String Implements IDialect.WhereExpression
			Return _WhereExpression(field, relationalOperator, value, addQoutesToValue)
		End Function

		''' <summary>
		''' Constructor de la cláusula denominada WHERE BETWEEN.
		''' </summary>
		''' <param name="field">Campo que se quiere filtrar</param>
		''' <param name="value1">Valor desde </param>
		''' <param name="value2">Valor hasta</param>
		''' <example>
		''' Para buscar los registros cuya  fecha de entrada se encuentra entre 2 fechas
		''' <code>
		''' WhereExpressionBetween(	New ExpressionBuilder("FECHAENTRADA";DBManager),
		'''							new ExpressionBuilder("#09/01/2008#";DBManager),
		'''							new ExpressionBuilder("#09/30/2008#";DBManager))
		'''	</code>
		''' </example>
		Public Function WhereExpressionBetween(ByVal field As ExpressionBuilder, ByVal value1 As ExpressionBuilder, ByVal value2 As ExpressionBuilder) As String Implements IDialect.WhereExpressionBetween
			Return _WhereExpressionBetween(field, value1, value2)
		End Function

#End Region

#Region "Funciones"
		''' <summary>
		''' <p>
		''' Devuelve la construcción de la fórmula necesaria para convertir una columna de fecha a una cadena
		''' a emplearse con el formato estándar de Oracle
		''' </p>
		''' </summary>
		''' <param name="expression">Expresión a convertir a formato estándar(Depende del manager de oracle)</param>
		''' <example>
		''' Para construir la expresión que convierte la fecha de registro, almacenada en la columna FECHAREGISTRO a cadena, 
		''' empleando el formato de Oracle:
		''' <code>
		''' FunctionDateToString(New ExpressionBuilder("FECHAREGISTRO";DBManager))
		''' </code>
		''' </example>
		Public Function FunctionDateToString(ByVal [expression] As String) As String Implements IDialect.FunctionDateToString
			Return String.Format("TO_CHAR({0}, '{1}') ", [expression], DateDBFormat)
		End Function

		''' <summary>
		''' Devuelve la expresión de quitado de espacios en blanco del carácter principio como final del campo
		''' </summary>
		''' <param name="expression">Expresión del campo a tratar</param>
		''' <example>
		''' Para quitar los espacios en blanco del campo Código de producto,Principio(IDENTIFICADOR may limpiar expresión
		''' <code>
		''' FunctionTrim(New ExpressionBuilder("IDENTIFICADOR";DBManager))
		''' </code>
		''' </example>
		Public Function FunctionTrim(ByVal [expression] As String) As String Implements IDialect.FunctionTrim
			Return "TRIM(" & [expression] & ")"
		End Function

		''' <summary>
		''' Devuelve la conversión de una columna de cadena a fecha
		''' </summary>
		''' <param name="value">columna a convertir</param>
		''' <example>
		''' Convierte la cadena almacenada en la columna de fecha entrada a una fecha
		''' <code>
		''' FunctionConvertToDate(new ExpressionBuilder("FECHAENTRADA";DBManager))
		''' </code>
		''' </example>
		Public Function FunctionConvertToDate(ByVal value As String) As String Implements IDialect.FunctionConvertToDate
			Return " TO_DATE(" & value & ",'" & DateDBFormat & "') "
		End Function

		''' <summary>
		''' Devuelve la conversión de una columna de cadena a hora
		''' </summary>
		''' <param name="value">columna a convertir</param>
		''' <example>
		''' Convierte la cadena almacenada en la columna de entrada a hora
		''' <code>
		''' FunctionConvertToTime(new ExpressionBuilder("HORAENTRADA";DBManager))
		''' </code>
		''' </example>
		Public Function FunctionConvertToTime(ByVal value As String) As String Implements IDialect.FunctionConvertToTime
			Return " TO_DATE(" & value & ",'" & TimeDBFormat & "') "
		End Function

		''' <summary>
		''' Devuelve la expresión necesaria para sumar un número entero a una columna
		''' </summary>
		''' <param name="expression">Expresión sobre la que hay que sumar</param>
		''' <param name="number">Cantidad que se va a sumar a la expresión</param>
		''' <example>
		''' Suma el valor 3 a un campo que almacena numeros
		''' <code>
		''' FunctionAdd(New ExpressionBuilder("PRECIO";DBManager),3)
		''' </code>
		''' </example>
		Public Overrides Function FunctionAdd(ByVal [expression] As String, ByVal number As Integer) As String Implements IDialect.FunctionAdd
			Return MyBase.FunctionAdd([expression], number)
		End Function

		''' <summary>
		''' Devuelve la expresión para convertir una fecha a cadena
		''' </summary>
		''' <param name="expression">La columna que hay que convertir</param>
		''' <example>
		''' Para convertir el campo fecha contenido en la columna FECHAENTRADA a cadena
		''' <code>
		''' FunctionConvertToText(New ExpressionBuilder("FECHAENTRADA";DBManager))
		''' </code>
		'''	</example>
		Public Function FunctionConvertToText(ByVal expression As String) As String Implements IDialect.FunctionConvertToText
			Return "TO_CHAR(" & expression & ")"
		End Function

		''' <summary>
		''' Devuelve la serie de expresiones para realizar el control de Nulls
		''' </summary>
		''' <param name="expression">Expresión sobre la que hay que aplicar la función</param>
		''' <param name="defaultValue">Valor a emplearse en caso de encontrar un valor Null</param>
		''' <example>
		'''	Si se desea buscar la columna PRODUCTO y en caso de que no tenga 
		'''	definido el producto, se desea mostrar el valor "Sin Producto", se empleará la siguiente sentencia
		'''  <code>
		'''	FunctionIsNull(New ExpressionBuilder("PRODUCTO";DBManager),"Sin Producto")
		'''	</code>
		'''</example>
		Public Function FunctionIsNull(ByVal expression As String, ByVal defaultValue As String) As String Implements IDialect.FunctionIsNull
			Return "NVL(" & expression & ", '" & defaultValue.Replace("'", "''") & "')"
		End Function

		''' <summary>
		''' Genera la construcción de la expresión para realizar la condicionalidad mediante IF o CASE
		''' </summary>
		''' <param name="field">La columna objetivo sobre la que hay que aplicar la condición</param>
		''' <param name="conditions">Series de condiciones y valores, siendo la última el valor ELSE</param>
		''' <example>
		''' Para encontral si un precio es mayor que cien, si es menor de 60 o el resto
		''' <code>
		''' FunctionCase("PRECIO","PRECIO > 100", "Mayor de 100", 
		'''						 "PRECIO < 60", "Menor de 60", 
		'''						 "Entre 60 y 100)
		'''	</code>
		''' </example>
		Public Function [FunctionCase](ByVal [field] As String, ByVal ParamArray conditions As String()) As String Implements IDialect.FunctionCase
			Return MyBase._FunctionCase([field], conditions)
		End Function

#End Region

#Region "BuildStatement"


		Public Function BuildStatement(ByVal qb As QueryBuilder) As String Implements IDialect.BuildStatement
			Return _BuildStatement(qb)

		End Function


		Public Function Transform(ByVal qry As String) As String Implements IDialect.Transform
			qry = qry.Replace("#TO_CHAR#", "TO_CHAR")
			qry = qry.Replace("#to_char#", "TO_CHAR")
			qry = qry.Replace("#NVL#", "NVL")
			qry = qry.Replace("#nvl#", "NVL")
			qry = qry.Replace("#SUBSTR#", "SUBSTR")
			qry = qry.Replace("#substr#", "SUBSTR")
			qry = qry.Replace("#||#", "||")
			qry = qry.Replace("#TRUNC_TO_DATE#", "TRUNC")
			qry = qry.Replace("#TTD_FORMAT#", ",'DD-MM-YYYY'")
			qry = qry.Replace("#trunc_to_date#", "TRUNC")
			qry = qry.Replace("#SYSDATE#", "SYSDATE")
			qry = qry.Replace("#sysdate#", "SYSDATE")
			qry = qry.Replace("#DUAL#", "DUAL")
			qry = qry.Replace("#dual#", "DUAL")
			qry = qry.Replace("#FROM_DUAL#", "FROM DUAL")
			qry = qry.Replace("#from_dual#", "FROM DUAL")
			qry = qry.Replace("#min_date#", "TO_DATE('1','YYYY')")
			qry = qry.Replace("#MIN_DATE#", "TO_DATE('1','YYYY')")
			qry = qry.Replace("#DATE_TO_STRING#", "TO_CHAR")
			qry = qry.Replace("#date_to_string#", "TO_CHAR")
			qry = qry.Replace("#date_to_string_format#", "'DD-MM-YYYY'")
			qry = qry.Replace("#DATE_TO_STRING_FORMAT#", "'DD-MM-YYYY'")
			qry = qry.Replace("#STRING_TO_DATE#", "TO_DATE")
			qry = qry.Replace("#string_to_date#", "TO_DATE")
			qry = qry.Replace("#STRING_TO_DATE_FORMAT#", "'DD-MM-YYYY'")
			qry = qry.Replace("#string_to_date_format#", "'DD-MM-YYYY'")

			qry = qry.Replace("#string_to_time_format#", "'HH24:MI:SS'")
			qry = qry.Replace("#to_hh24miss#", "TO_CHAR")


			qry = qry.Replace("#<>#", "!=")
			qry = qry.Replace("#trim#", "TRIM")
			qry = qry.Replace("#TRIM#", "TRIM")
			qry = qry.Replace("#FROMDUAL#", "FROM DUAL")

			qry = qry.Replace("#fromdual#", "FROM DUAL")

			qry = qry.Replace("#I#", """")
			qry = qry.Replace("#D#", """")

			Return qry
		End Function

#End Region

#Region "Formatos"

		''' <summary>
		''' Formato de fecha empleado por el dialecto SQL
		''' </summary>
		Public ReadOnly Property DateDBFormat() As String Implements IDialect.DateDBFormat
			Get
				Return "DD-MM-YYYY HH24:MI:SS"
			End Get
		End Property

		''' <summary>
		''' Formato de hora empleado por el dialecto SQL
		''' </summary>
		Public ReadOnly Property TimeDBFormat() As String Implements IDialect.TimeDBFormat
			Get
				Return "HH24:MI:SS"
			End Get
		End Property

		''' <summary>
		''' Formato de fecha empleado por el sistema
		''' </summary>
		Public ReadOnly Property DateSystemFormat() As String Implements IDialect.DateSystemFormat
			Get
				Return "dd/MM/yyyy HH:mm:ss"
			End Get
		End Property


		''' <summary>
		''' Formato de hora empleado por el sistema
		''' </summary>
		Public ReadOnly Property TimeSystemFormat() As String Implements IDialect.TimeSystemFormat
			Get
				Return "HH:mm:ss"
			End Get
		End Property

#End Region

	End Class
End Namespace
