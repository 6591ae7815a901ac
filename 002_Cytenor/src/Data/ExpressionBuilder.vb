Namespace Data
	''' <summary>
	''' Clase para ayudar a contruir las expresiones que penetrarán en la consulta
	''' </summary>
	''' <remarks>Según los dialectos el ExpressionBuilder adaptará las expresiones a la plataforma  de BD</remarks>
	Public Class ExpressionBuilder


		''' <summary>
		''' Expresión dada y almacenada
		''' </summary>
		Friend expression As String

		Private DBManager As DBManager


		''' <summary>
		''' Constructor que recibe la expresión a utilizar
		''' </summary>
		Friend Sub New(ByVal athom As String, ByVal manager As DBManager)
			Me.expression = athom
			Me.DBManager = manager
		End Sub

		''' <summary>
		''' Toma una expresión y construye el ISNULL, o su equivalente, por la implementación SQL
		''' </summary>
		Public Function IsNull(ByVal defaultValue As String) As ExpressionBuilder
			expression = DBManager.SQLDialect.FunctionIsNull(expression, defaultValue)
			Return Me
		End Function

		''' <summary>
		''' Trasforma la expresión en una expresión de conversión a texto.
		''' CAST() AS VARCHAR 
		''' </summary>
		Public Function ConvertToText() As ExpressionBuilder
			Me.expression = DBManager.SQLDialect.FunctionConvertToText(expression)
			Return Me
		End Function

		''' <summary>
		''' Transforma la expresión en una expresión de conversión a Date
		''' </summary>
		''' <returns>El objeto, con la expresión con el valor pasado a  Date</returns>
		Public Function ConvertToDate() As ExpressionBuilder
			Me.expression = DBManager.SQLDialect.FunctionConvertToDate(expression)
			Return Me
		End Function

		''' <summary>
		''' Transforma la expresión en una expresión de conversión a texto
		''' </summary>
		''' <returns>El objeto, con la expresión con el valor pasado del tipo Date a String</returns>
		Public Function DateToString() As ExpressionBuilder
			Me.expression = DBManager.SQLDialect.FunctionConvertToText(expression)
			Return Me
		End Function

		''' <summary>
		''' Transforma la expresión en una expresión para filtrar mediante las constantes de formato de fecha de la Base de datos.  Selecciona un formato estándar
		''' </summary>
		Public Function DateToStringFormat() As ExpressionBuilder
			Me.expression = DBManager.SQLDialect.FunctionDateToString(expression)
			Return Me
		End Function


		''' <summary>
		''' Devuelve una construcción sobre la misma expresión, para devolver
		''' el valor máximo de la columna o expresión en SQL
		''' </summary>
		Public Function AggMax() As ExpressionBuilder
			expression = DBManager.SQLDialect.AggMax(expression)
			Return Me
		End Function


		''' <summary>
		''' Devuelve una construcción sobre la misma expresión, pidiendo 
		''' la suma de todas las repeticiones del valor que se obtenga del 
		''' archivo.
		''' </summary>
		Public Function AggSum() As ExpressionBuilder
			expression = DBManager.SQLDialect.AggSum(expression)
			Return Me
		End Function

		''' <summary>
		''' Devuelve una construcción sobre la misma expresión, pidiendo el número de veces que aparece
		''' el registro.
		''' </summary>
		Public Function AggCount() As ExpressionBuilder
			expression = DBManager.SQLDialect.AggCount(expression)
			Return Me
		End Function


		''' <summary>
		''' Devuelve una construcción sobre la misma expresión, indicando el valor
		''' mínimo del archivo.
		''' </summary>
		Public Function AggMin() As ExpressionBuilder
			expression = DBManager.SQLDialect.AggMin(expression)
			Return Me
		End Function

		''' <summary>
		''' Construcción de la expresión que sobre la misma expresión, mas el número pasado, 
		''' añadiendo el signo + (suma)
		''' </summary>
		Public Function Add(ByVal number As Integer) As ExpressionBuilder
			expression = DBManager.SQLDialect.FunctionAdd(expression, number)
			Return Me
		End Function

		''' <summary>
		''' Genera una expresión de condicionalidad igual CASE WHEN
		''' </summary>
		''' <param name="condition">Condición del case</param>
		''' <param name="valueTrue">Expresión a devolver si se cumple la condición</param>
		''' <param name="valueFalse">Expresión a devolver si no se cumple la condición</param>
		Public Function [Case](ByVal [field] As ExpressionBuilder, _
							ByVal condition As String, ByVal valueTrue As String, ByVal valueFalse As String) As ExpressionBuilder
			Return [Case](field.expression, _
						New String() {condition, valueTrue, valueFalse})
		End Function

		''' <summary>
		''' Genera una expresión de condicionalidad igual CASE WHEN
		''' </summary>
		''' <param name="condition">Condición del case</param>
		''' <param name="valueTrue">Expresión a devolver si se cumple la condición</param>
		''' <param name="valueFalse">Expresión a devolver si no se cumple la condición</param>
		Public Function [Case](ByVal field As String, _
							   ByVal condition As String, ByVal valueTrue As String, ByVal valueFalse As String) As ExpressionBuilder
			Return [Case](field, _
						 New String() {condition, valueTrue, valueFalse})
		End Function

		''' <summary>
		''' Método que genera la expresión de CASE WHEN ... THEN ELSE ... ENDO
		''' </summary>
		''' <param name="conditions">Parejas de condicion - valor. La última pareje siempre es el ELSE</param>
		Public Function [Case](ByVal field As String, ByVal ParamArray conditions As String()) As ExpressionBuilder
			Me.expression = DBManager.SQLDialect.FunctionCase(field, conditions)
			Return Me
		End Function


	End Class
End Namespace
