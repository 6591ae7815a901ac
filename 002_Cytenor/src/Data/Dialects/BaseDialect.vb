Namespace Data.Dialects
	''' <summary>
	''' Funcional básica para la construcción de los distintos dialectos implementados.
	''' </summary>
	Public MustInherit Class BaseDialect

#Region "Aritmetic functions"
		''' <summary>
		''' Devuelve la construcción de la instrucción necesaria para sumar un valor a una 
		''' expresión dada.
		''' </summary>
		''' <param name="expression">Expresión(columan) a realizarle la suma</param>
		''' <param name="number">Número entero a sumarle</param>
		''' <example>
		''' Suma 3 al campo precio.
		''' FunctionAdd(New Builder("precio",DBManager),3).
		''' </example>
		Public Overridable Function FunctionAdd(ByVal [expression] As String, ByVal number As Integer) As String
			Return "(" + [expression] + " + " + number.ToString + ")"
		End Function
#End Region


#Region "Control functions"

		''' <summary>
		''' Devuelve la construcción del Case en lenguaje SQL, dada un expresión a tratar
		''' </summary>
		''' <param name="expression">Expresión sobre la que se va a realizar la condición</param>
		''' <param name="conditions">Valores y expresiones que compondrán el case.  Las expresiones consideradas impares se 
		''' tomarán como las condiciones. La última expresión corresponde al valor ELSE</param>
		Public Overridable Function _FunctionCase(ByVal [expression] As String, ByVal ParamArray conditions As String()) As String
			Dim content = "CASE (" & [expression] & ") "
			For index As Integer = 0 To conditions.Length - 2 Step 2
				content &= " WHEN " & conditions(index) & " THEN " & conditions(index + 1)
			Next
			content &= " ELSE " & conditions(conditions.Length - 1) & " END "
			Return content
		End Function
#End Region

#Region "Condition building functions"

		''' <summary>
		''' Devuelve el tipo de operador pasado  por la negación -si procede-, así 
		''' si lleva uan negación devolverá almacenaddo en el NOT.más el operador relacional.
		''' </summary>
		''' <param name="op">Operador relacional</param>
		Public Overridable Function GetNotByRelationalOperator(ByVal op As RelOps) As String
			Select Case op
				Case RelOps.NotIsNull
					Return "NOT "
				Case Else : Return ""
			End Select
		End Function

		''' <summary>
		''' Devuelve el operador que corresponde a los valores del enumerado de relaciones
		''' </summary>
		''' <param name="op">Relacíón/Operador a buscar</param>
		Public Overridable Function GetRelationalOperator(ByVal op As RelOps) As String
			Select Case op
				Case RelOps.EndWith : Return "LIKE"
				Case RelOps.Equals : Return "="
				Case RelOps.GreaterThan : Return ">"
				Case RelOps.GreaterThanEqual : Return ">="
				Case RelOps.Like : Return "LIKE"
				Case RelOps.LowerThan : Return "<"
				Case RelOps.LowerThanEqual : Return "<="
				Case RelOps.NotEquals : Return "<>"
				Case RelOps.StartsWith : Return "LIKE"
				Case RelOps.In : Return "IN"
				Case RelOps.IsNull, RelOps.NotIsNull : Return "IS NULL"
				Case Else : Return "ERRRRORRRRRR"
			End Select
		End Function

		''' <summary>
		''' Devuelve el operador que corresponde al valor del enumerado de operadores lógicos
		''' </summary>
		''' <param name="op">Operación lógica a buscar</param>
		Public Overridable Function GetLogicalOperator(ByVal op As QueryBuilder.LogOps) As String
			Select Case op
				Case QueryBuilder.LogOps.And : Return "AND"
				Case QueryBuilder.LogOps.Or : Return "OR"
				Case Else : Return "ERRRRORRRRRR"
			End Select
		End Function

#End Region

#Region "Funciones de traslado a consultas"

		Function _WhereExpressionBetween(ByVal [field] As ExpressionBuilder, ByVal value1 As ExpressionBuilder, ByVal value2 As ExpressionBuilder) As String

			Dim qry_plantilla_where As String = "{0} BETWEEN {1} AND {2} "
			Dim content As String = String.Format(qry_plantilla_where, [field].expression, value1.expression, value2.expression)
			Return content
		End Function


		''' <summary>
		''' Devuelve la construcción de la parte WHERE de la cconsulta para buscar
		''' patrones, contener o no contener valores, etc.
		''' </summary>
		''' <param name="field">Campo a trabajar</param>
		''' <param name="relationalOperator">Operador relacional a emplear</param>
		''' <param name="value">Valor que va a ser tomado para la relación</param>
		Function _WhereExpression(ByVal [field] As ExpressionBuilder, ByVal relationalOperator As RelOps, ByVal value As ExpressionBuilder, ByVal addQoutesToValue As Boolean) As String
			Dim expression = String.Empty
			Dim valor As String = value.expression
			expression &= " ("
			expression &= GetNotByRelationalOperator(relationalOperator)
			expression &= [field].expression
			expression &= " " & GetRelationalOperator(relationalOperator) & " "
			Select Case relationalOperator
				Case RelOps.EndWith : expression &= "'%" & valor.Replace("'", "''") & "'"
				Case RelOps.StartsWith : expression &= "'" & valor.Replace("'", "''") & "%'"
				Case RelOps.[Like] : expression &= "'%" & valor.Replace("'", "''") & "%'"
				Case RelOps.[In] : expression &= "(" & valor & ")"
				Case CType(15, RelOps) : expression &= ""
				Case Else
					If addQoutesToValue Then
						expression &= "'" & valor.Replace("'", "''") & "'"
					Else
						expression &= valor
					End If
			End Select
			expression &= ") "
			Return expression
		End Function

		''' <summary>
		''' Devuelve la construcción del UPDATE para actualizar un campo con un valor
		''' </summary>
		''' <param name="field">Campo que será actualizado</param>
		''' <param name="value">Valor al que se actualizará el campo</param>
		Protected Function _UpdateField(ByVal [field] As ExpressionBuilder, ByVal value As Object) As String
			Dim qry As String
			qry = [field].expression & " = " & value.ToString
			Return qry
		End Function

		''' <summary>
		''' Genera la construcción de la sentencia según los tipos de tareas realizadas por la consulta
		''' </summary>
		''' <param name="qb">Objeto QueryBuilder que tiene todas las definiciones a realizar</param>
		Protected Function _BuildStatement(ByVal qb As QueryBuilder) As String
			If qb.DeleteActive Then Return _BuildStatementDelete(qb)
			If qb.UpdateList.Count > 0 Then Return _BuildStatementUpdate(qb)
			If qb.InsertList.Count > 0 Then Return _BuildStatementInsert(qb)
			Return _BuildStatementSelect(qb)
		End Function


		''' <summary>
		''' Devuelve la construcción de la sentencia SELECT que se necesita realizar
		''' </summary>
		''' <param name="qb">Objeto QueryBuilder que tiene todas las definiciones a realizar</param>
		Private Function _BuildStatementSelect(ByVal qb As QueryBuilder) As String
			Dim qry As String = String.Empty
			Dim index As Integer
			qry &= "SELECT "
			If qb.SelectDistinct Then qry &= "DISTINCT "
			If qb.SelectList.Count = 0 Then
				qry &= " * "
			Else
				For index = 0 To qb.SelectList.Count - 1
					qry &= qb.SelectList(index)
					If index < qb.SelectList.Count - 1 Then qry &= ", " 'Concatenamos una coma para separar cada una de las lineas de consulta
				Next
			End If

			If qb.FromList.Count > 0 Then
				qry &= " FROM "

				For index = 0 To qb.FromList.Count - 1
					qry &= qb.FromList(index)
					If index < qb.FromList.Count - 1 Then qry &= ", " 'Concatenamos una coma para separar cada una de las lineas de consulta
				Next
			End If

			If qb.JoinList.Count > 0 Then
				For index = 0 To qb.JoinList.Count - 1
					qry &= " " & qb.JoinList(index)
				Next
			End If

			qry &= _BuildStatementWhere(qb)   'Contruye la parte WHERE de la consulta

			If qb.GroupByList.Count > 0 Then

				qry &= " GROUP BY "

				For index = 0 To qb.GroupByList.Count - 1
					qry &= qb.GroupByList(index)
					If index < qb.GroupByList.Count - 1 Then qry &= ", " 'Concatenamos una coma para separar cada una de las lineas de consulta
				Next
			End If

			If qb.OrderByList.Count > 0 Then

				qry &= " ORDER BY "

				For index = 0 To qb.OrderByList.Count - 1
					qry &= qb.OrderByList(index).field
					Select Case qb.OrderByList(index).direction
						Case QueryBuilder.SortDirection.Ascending : qry &= " ASC "
						Case QueryBuilder.SortDirection.Descendig : qry &= " DESC "
					End Select
					If index < qb.OrderByList.Count - 1 Then qry &= ", " 'Concatenamos una coma para separar cada una de las lineas de consulta
				Next
			End If
			Return qry
		End Function

		''' <summary>
		''' Devuelve la consutrcción de la sentencia UPDATE que se necesita realizar
		''' </summary>
		''' <param name="qb">Objeto QueryBuilder que tiene todas las definiciones a realizar</param>
		Private Function _BuildStatementUpdate(ByVal qb As QueryBuilder) As String
			Dim qry As String = String.Empty
			Dim index As Integer

			qry &= "UPDATE "
			qry &= qb.FromList(0)
			qry &= " SET "
			For index = 0 To qb.UpdateList.Count - 1
				qry &= qb.UpdateList(index)
				If index < qb.UpdateList.Count - 1 Then qry &= ", " 'Concatenamos una coma para separar cada una de las lineas de consulta
			Next

			qry &= _BuildStatementWhere(qb)   'Contruye la parte WHERE de la consulta
			Return qry
		End Function

		''' <summary>
		''' Devuelve la consutrcción de la sentencia INSERT que se necesita realizar
		''' </summary>
		''' <param name="qb">Objeto QueryBuilder que tiene todas las definiciones a realizar</param>
		Private Function _BuildStatementInsert(ByVal qb As QueryBuilder) As String
			Dim qry As String = String.Empty
			Dim index As Integer

			qry &= "INSERT INTO {2}({0}) VALUES ({1})"
			Dim columns As String = String.Empty
			Dim values As String = String.Empty
			For index = 0 To qb.InsertList.Count - 1
				columns &= qb.InsertList(index).field.expression
				values &= qb.InsertList(index).value
				If index < qb.InsertList.Count - 1 Then 'Concatenamos una coma para separar cada una de las lineas de consulta
					columns &= ", "
					values &= ", "
				End If
			Next
			qry = String.Format(qry, columns, values, qb.FromList(0))

			Return qry
		End Function

		''' <summary>
		''' Devuelve la consutrcción de la sentencia DELETE que se necesita realizar
		''' </summary>
		''' <param name="qb">Objeto QueryBuilder que tiene todas las definiciones a realizar</param>
		Private Function _BuildStatementDelete(ByVal qb As QueryBuilder) As String
			Dim qry As String = String.Empty
			qry &= String.Format("DELETE FROM {0} ", qb.FromList(0))
			qry &= _BuildStatementWhere(qb)   'Contruye la parte WHERE de la consulta
			Return qry
		End Function

		''' <summary>
		''' Devuelve la construcción de la parte WHERE de la consulta
		''' </summary>
		''' <param name="qb">Objeto QueryBuilder que tiene todas las definiciones a realizar</param>
		Private Function _BuildStatementWhere(ByVal qb As QueryBuilder) As String
			Dim qry As String = String.Empty
			Dim index As Integer
			With qb.WhereList
				If .Count > 0 Then
					qry &= " WHERE "

					For index = 0 To .Count - 1
						Select Case .Item(index).Type
							Case QueryBuilder.WhereNodeTypes.Close
								qry &= ") "
							Case QueryBuilder.WhereNodeTypes.Open
								If .Item(index).LogOp <> QueryBuilder.LogOps.None Then
									qry &= " " & GetLogicalOperator(.Item(index).LogOp) & " "
								End If
								qry &= "( "

							Case QueryBuilder.WhereNodeTypes.Text
								If index - 1 >= 0 Then
									If .Item(index - 1).Type = QueryBuilder.WhereNodeTypes.Text OrElse .Item(index - 1).Type = QueryBuilder.WhereNodeTypes.Close Then
										qry &= " " & GetLogicalOperator(.Item(index).LogOp) & " "
									End If
								End If
								qry &= qb.WhereList(index).Text
						End Select
					Next

				End If
			End With
			Return qry
		End Function

#End Region

	End Class
End Namespace
