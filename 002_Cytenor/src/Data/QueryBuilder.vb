Namespace Data

''' <summary>
''' Builds one SQL statement at a time from chained calls, and each call returns Me. Select, from,
''' update and where parts are rendered at once through DBManager.SQLDialect and stored as text.
''' Insert values, order-by items, joins and group-by fields are kept in their own lists for
''' BuildStatement to place. GetQueryString produces the text and clears every list, so one instance
''' can build several statements one after another.
''' </summary>
Public Class QueryBuilder

#Region "Miembros"

    Private Const QuoteValueByDefault As Boolean = True
    ''' <summary>
    ''' Supplies SQLDialect for every fragment and DateSystemFormat for every date literal written
    ''' by this class.
    ''' </summary>
    Private DBManager As Cytenor.Data.DBManager
    ''' <summary>
    ''' Set by Distinct and read by BuildStatement; reset to False by InitializeLists.
    ''' </summary>
    Friend SelectDistinct As Boolean
    ''' <summary>
    ''' Set by Delete; whether the statement becomes a DELETE is decided by BuildStatement.
    ''' </summary>
    Friend DeleteActive As Boolean
    Friend SelectList As List(Of String)
    Friend FromList As List(Of String)
    ''' <summary>
    ''' Holds rendered conditions and the Open and Close markers of bracketed regions, in call
    ''' order. Each node keeps the LogOps given with it, and BuildStatement decides how nodes are
    ''' joined.
    ''' </summary>
    Friend WhereList As List(Of WhereNode)
    Friend UpdateList As List(Of String)
    ''' <summary>
    ''' Each entry pairs the target column with the final value text, already quoted and escaped or
    ''' raw.
    ''' </summary>
    Friend InsertList As List(Of TupleFV)
    ''' <summary>
    ''' Keeps the raw expression text together with its direction, so the dialect renders ordering
    ''' only when the statement is built.
    ''' </summary>
    Friend OrderByList As List(Of TupleOrderBy)
    Friend GroupByList As List(Of String)
    Friend JoinList As List(Of String)

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Empties the existing lists instead of replacing them. It runs at construction and again
    ''' after each GetQueryString.
    ''' </summary>
    Private Sub InitializeLists()

        SelectList.Clear()
        FromList.Clear()
        WhereList.Clear()
        UpdateList.Clear()
        InsertList.Clear()
        OrderByList.Clear()
        GroupByList.Clear()
        JoinList.Clear()
        SelectDistinct = False
        DeleteActive = False

    End Sub

    ''' <summary>
    ''' The lists must be created before InitializeLists is called, because it calls Clear on each
    ''' one and would otherwise throw NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal manager As Cytenor.Data.DBManager)
        DBManager = manager
        SelectList = New List(Of String)()
        FromList = New List(Of String)()
        WhereList = New List(Of WhereNode)()
        UpdateList = New List(Of String)()
        InsertList = New List(Of TupleFV)()
        OrderByList = New List(Of TupleOrderBy)()
        GroupByList = New List(Of String)()
        JoinList = New List(Of String)()
        InitializeLists()
    End Sub

    ''' <summary>
    ''' Returns this builder unchanged and alters no state.
    ''' </summary>
    Public Function ____() As QueryBuilder

        Return Me

    End Function

#Region "Generic"

    ''' <summary>
    ''' Wraps raw SQL text in an ExpressionBuilder tied to the same DBManager. The text is not
    ''' escaped here.
    ''' </summary>
    Public Function AddExp(ByVal expression As String) As ExpressionBuilder


        Return New ExpressionBuilder(expression, DBManager)


    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Chooses by runtime type. A String goes to the quoted overload and a Date to the date
    ''' overload. Nothing and DBNull become the bare keyword NULL. Anything else is written unquoted
    ''' in invariant culture, so 3.5 stays "3.5" even where the current culture uses a decimal
    ''' comma.
    ''' </summary>
    Public Function Insert(ByVal field As String, ByVal value As Object) As QueryBuilder
        If TypeOf value Is String Then Return Insert(field, CStr(value))
        If TypeOf value Is Date Then Return Insert(field, CDate(value))
        ' The TypeOf tests are False for Nothing, so nulls reach this point. Passing "NULL" with
        ' quoting off yields the SQL keyword, not the text 'NULL'.
        If ((value Is DBNull.Value) OrElse (value Is Nothing)) Then
            value = "NULL"
        End If
        Insert(field, Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture), False)
        Return Me


    End Function

    Public Function Insert(ByVal field As String, ByVal value As System.DateTime) As QueryBuilder
        ' The date is formatted with DateSystemFormat, wrapped in quotes and then in the dialect's
        ' date conversion. Quoting is already done, so addQoutes is False to avoid wrapping it
        ' twice.
        Insert(AddExp(field), AddExp("'" & value.ToString(DBManager.DateSystemFormat) & "'").ConvertToDate, False)
        Return Me
    End Function

    Public Function Insert(ByVal field As ExpressionBuilder, ByVal value As System.DateTime) As QueryBuilder
        Insert(field, AddExp("'" & value.ToString(DBManager.DateSystemFormat) & "'").ConvertToDate, False)
        Return Me
    End Function

    ''' <summary>
    ''' Plain strings are quoted by default, so they are stored as text literals.
    ''' </summary>
    Public Function Insert(ByVal field As String, ByVal value As String) As QueryBuilder
        Insert(field, value, True)
        Return Me
    End Function

    Public Function Insert(ByVal field As String, ByVal value As String, ByVal addQoutes As Boolean) As QueryBuilder
        Insert(AddExp(field), AddExp(value), addQoutes)

        Return Me
    End Function

    ''' <summary>
    ''' Quoting doubles embedded apostrophes, so O'Brien becomes 'O''Brien'. Without quoting the
    ''' value is stored verbatim and must already be valid SQL.
    ''' </summary>
    Public Function Insert(ByVal field As ExpressionBuilder, ByVal value As ExpressionBuilder, ByVal addQoutes As Boolean) As QueryBuilder
        If addQoutes Then
            InsertList.Add(New TupleFV(field, "'" & Replace(value.expression, "'", "''") & "'"))
        Else
            InsertList.Add(New TupleFV(field, value.expression))
        End If

        Return Me
    End Function

    ''' <summary>
    ''' Holds one insert column and its value. Unlike update fragments, it is left for
    ''' BuildStatement to render.
    ''' </summary>
    Friend Class TupleFV


        Public field As ExpressionBuilder
        Public value As String
        Public Sub New(ByVal f As ExpressionBuilder, ByVal v As String)
            field = f
            value = v
        End Sub

    End Class

#End Region

#Region "Update"

    ''' <summary>
    ''' Uses the same type dispatch and NULL handling as Insert(field, Object).
    ''' </summary>
    Public Function Update(ByVal field As String, ByVal value As Object) As QueryBuilder
        If TypeOf value Is String Then Return Update(field, CStr(value))
        If TypeOf value Is Date Then Return Update(field, CDate(value))
        If ((value Is DBNull.Value) OrElse (value Is Nothing)) Then
            value = "NULL"
        End If
        Update(field, Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture), False)
        Return Me


    End Function

    ''' <summary>
    ''' Uses the same date handling as the Insert date overload: format, quote, then convert through
    ''' the dialect.
    ''' </summary>
    Public Function Update(ByVal field As String, ByVal value As System.DateTime) As QueryBuilder
        Update(AddExp(field), AddExp("'" & value.ToString(DBManager.DateSystemFormat) & "'").ConvertToDate, False)
        Return Me
    End Function

    Public Function Update(ByVal field As String, ByVal value As String) As QueryBuilder
        Update(field, value, True)
        Return Me
    End Function

    Public Function Update(ByVal field As String, ByVal value As String, ByVal addQoutes As Boolean) As QueryBuilder
        Update(AddExp(field), AddExp(value), addQoutes)

        Return Me
    End Function

    ''' <summary>
    ''' Unlike Insert, the pair is rendered at once into a SET fragment by the dialect's
    ''' UpdateField. Apostrophes are doubled when quoting.
    ''' </summary>
    Public Function Update(ByVal field As ExpressionBuilder, ByVal value As ExpressionBuilder, ByVal addQoutes As Boolean) As QueryBuilder
        If addQoutes Then
            UpdateList.Add(DBManager.SQLDialect.UpdateField(field, "'" & Replace(value.expression, "'", "''") & "'"))
        Else
            UpdateList.Add(DBManager.SQLDialect.UpdateField(field, value.expression))
        End If

        Return Me
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Only raises the flag. The target table and conditions still come from From and the Where
    ''' methods.
    ''' </summary>
    Public Function Delete() As QueryBuilder
        DeleteActive = True
        Return Me
    End Function

#End Region

#Region "Select"

    Public Function Distinct() As QueryBuilder
        SelectDistinct = True
        Return Me
    End Function

    ''' <summary>
    ''' Doubles apostrophes and quotes the value, so ("It's", "X") selects 'It''s' aliased X.
    ''' </summary>
    Public Function SelectLiteral(ByVal value As String, ByVal [alias] As String) As QueryBuilder
        Return [Select]("'" & Replace(value, "'", "''") & "'", [alias])
    End Function

    ''' <summary>
    ''' Integers are written unquoted as numeric literals.
    ''' </summary>
    Public Function SelectLiteral(ByVal value As Integer, ByVal [alias] As String) As QueryBuilder
        Return [Select](value.ToString(), [alias])
    End Function
    ''' <summary>
    ''' Returns this builder without adding a select item.
    ''' </summary>
    Public Function [Select]() As QueryBuilder

        Return Me

    End Function

    ''' <summary>
    ''' An empty alias is passed on, and the dialect decides how to render a missing alias.
    ''' </summary>
    Public Function [Select](ByVal field As String) As QueryBuilder
        Return [Select](field, "")
    End Function

    Public Function [Select](ByVal field As ExpressionBuilder) As QueryBuilder
        Return [Select](field, "")
    End Function

    Public Function [Select](ByVal field As String, ByVal [alias] As String) As QueryBuilder
        Return [Select](AddExp(field), [alias])
    End Function

    Public Function [Select](ByVal field As ExpressionBuilder, ByVal [alias] As String) As QueryBuilder

        ' The table name is always empty, so the dialect never prefixes the field.
        SelectList.Add(DBManager.SQLDialect.SelectField("", field, [alias]))
        Return Me


    End Function

    Public Function [From](ByVal tableName As String) As QueryBuilder
        Return [From](tableName, "")
    End Function

    ''' <summary>
    ''' Each call adds one table. How several FROM entries are combined is left to BuildStatement.
    ''' </summary>
    Public Function [From](ByVal tableName As String, ByVal [alias] As String) As QueryBuilder
        FromList.Add(DBManager.SQLDialect.FromTable(tableName, [alias]))
        Return Me
    End Function

#End Region

#Region "Join"

    Public Function JoinInner(ByVal table As String, ByVal [alias] As String, ByVal conditions As String) As QueryBuilder
        Return Join("INNER", table, [alias], conditions)
    End Function

    Public Function JoinLeft(ByVal table As String, ByVal [alias] As String, ByVal conditions As String) As QueryBuilder
        Return Join("LEFT", table, [alias], conditions)
    End Function

    Public Function JoinRight(ByVal table As String, ByVal [alias] As String, ByVal conditions As String) As QueryBuilder
        Return Join("RIGHT", table, [alias], conditions)
    End Function

    ''' <summary>
    ''' Joins are formatted here, not by the dialect. JoinLeft("Orders", "o", "o.Id = c.Id") stores
    ''' "LEFT JOIN Orders o ON o.Id = c.Id". The table, alias and conditions are inserted verbatim,
    ''' and an empty alias leaves a double space.
    ''' </summary>
    Private Function Join(ByVal kind As String, ByVal table As String, ByVal [alias] As String, ByVal conditions As String) As QueryBuilder
        JoinList.Add(String.Format("{0} JOIN {1} {2} ON {3}", kind, table, [alias], conditions))
        Return Me

    End Function


#End Region

#Region "Where"

#Region "Comparación de Campos"

    ''' <summary>
    ''' The second operand is not quoted, so it is read as a column or expression rather than a text
    ''' literal.
    ''' </summary>
    Public Function WhereFieldsEqual(ByVal field1 As String, ByVal field2 As String) As QueryBuilder
        Return Where(AddExp(field1), RelOps.Equals, AddExp(field2), LogOps.And, False)
    End Function

    Public Function WhereFieldsEqual(ByVal field1 As ExpressionBuilder, ByVal field2 As ExpressionBuilder) As QueryBuilder
        Return Where(field1, RelOps.Equals, field2, LogOps.And, False)
    End Function

#End Region

#Region "Where Parameters"

    Public Function WhereParameter(ByVal field As String, ByVal relationalOperator As QueryBuilder.RelOps, ByVal parameter As Object) As QueryBuilder
        Return WhereParameter(AddExp(field), relationalOperator, parameter, True)
    End Function

    Public Function WhereParameter(ByVal field As ExpressionBuilder, ByVal relationalOperator As QueryBuilder.RelOps, ByVal parameter As Object) As QueryBuilder
        Return WhereParameter(field, relationalOperator, parameter, True)
    End Function

    ''' <summary>
    ''' Adds nothing when the parameter is Nothing, DBNull, or blank after trimming, so optional
    ''' filter values can be passed without checks. Any other value is compared as quoted text,
    ''' using its untrimmed ToString.
    ''' </summary>
    Private Function WhereParameter(ByVal field As ExpressionBuilder, ByVal relationalOperator As QueryBuilder.RelOps, ByVal parameter As Object, ByVal addQuotes As Boolean) As QueryBuilder

        ' OrElse short-circuits, so ToString is never called on Nothing.
        If ((parameter Is DBNull.Value) OrElse (parameter Is Nothing)) OrElse (parameter.ToString.Trim = String.Empty) Then Return Me

        Return Where(field, relationalOperator, AddExp(parameter.ToString), LogOps.And, addQuotes)

    End Function

#End Region

#Region "Where In"

    ''' <summary>
    ''' Open and Close bracket a group of conditions; Text nodes hold one rendered condition.
    ''' </summary>
    Public Enum WhereNodeTypes
        Open
        Close
        Text
    End Enum

    Public Structure WhereNode

        Public Text As String
        Public [Type] As WhereNodeTypes
        Public LogOp As LogOps

        Public Sub New(ByVal text As String, ByVal [type] As WhereNodeTypes, ByVal logOp As QueryBuilder.LogOps)
            Me.Text = text
            Me.Type = [type]
            Me.LogOp = logOp
        End Sub

    End Structure

    ''' <summary>
    ''' Quotes each value and doubles apostrophes, so ("Status", "A", "B'C") produces the list 'A',
    ''' 'B''C'. An empty array produces an empty list.
    ''' </summary>
    Public Function WhereIn(ByVal field As String, ByVal ParamArray valueList As String()) As QueryBuilder
        Dim quotedValues(valueList.Length - 1) As String
        For i As Integer = 0 To valueList.Length - 1
            quotedValues(i) = "'" + Replace(valueList(i), "'", "''") + "'"
        Next

        WhereIn(field, LogOps.And, quotedValues)
        Return Me

    End Function

    ''' <summary>
    ''' Converts each value with CStr without quoting, so numbers appear bare: 1, 2, 3 becomes "1,
    ''' 2, 3".
    ''' </summary>
    Public Function WhereIn(ByVal field As String, ByVal ParamArray valueList() As Object) As QueryBuilder
        Dim strValues(valueList.Length - 1) As String
        For i As Integer = 0 To valueList.Length - 1
            strValues(i) = CStr(valueList(i))
        Next

        WhereIn(field, LogOps.And, strValues)
        Return Me

    End Function

    ''' <summary>
    ''' Joins the values with ", " and no trailing separator. The values are used verbatim, so
    ''' callers of this overload must quote text themselves.
    ''' </summary>
    Public Function WhereIn(ByVal field As String, ByVal logicOperator As QueryBuilder.LogOps, ByVal ParamArray valueList() As String) As QueryBuilder
        Dim valList As String = String.Empty
        For i As Integer = 0 To valueList.Length - 1
            valList += valueList(i)
            If i < valueList.Length - 1 Then valList += ", "
        Next

        WhereIn(AddExp(field), logicOperator, AddExp(valList))
        Return Me

    End Function

    Private Function WhereIn(ByVal field As ExpressionBuilder, ByVal logicOperator As QueryBuilder.LogOps, ByVal valueList As ExpressionBuilder) As QueryBuilder
        ' Uses Dialects.RelOps.In, which QueryBuilder.RelOps does not have. Quoting is off because
        ' the list already carries any quotes.
        WhereList.Add(New WhereNode(DBManager.SQLDialect.WhereExpression(field, Cytenor.Data.Dialects.RelOps.In, valueList, False), WhereNodeTypes.Text, logicOperator))
        Return Me

    End Function

#End Region

#Region "Where Between"

    ''' <summary>
    ''' Reversed form: the date literal is the tested value and the two columns are its bounds, so
    ''' it matches rows where the date lies between field1 and field2.
    ''' </summary>
    Public Function WhereBetween(ByVal value As System.DateTime, ByVal field1 As String, ByVal field2 As String) As QueryBuilder
        WhereBetween(AddExp("'" & value.ToString(DBManager.DateSystemFormat) & "'").ConvertToDate(), AddExp(field1), AddExp(field2), LogOps.And)
        Return Me
    End Function

    Public Function WhereBetween(ByVal field As String, ByVal value1 As System.DateTime, ByVal value2 As System.DateTime) As QueryBuilder
        WhereBetween(field, value1, value2, LogOps.And)
        Return Me
    End Function

    Public Function WhereBetween(ByVal field As String, ByVal value1 As System.DateTime, ByVal value2 As System.DateTime, ByVal logicOperator As QueryBuilder.LogOps) As QueryBuilder
        ' Both bounds are formatted with DateSystemFormat, quoted and passed through the dialect's
        ' date conversion before the Between fragment is rendered.
        WhereBetween(AddExp(field), AddExp("'" & value1.ToString(DBManager.DateSystemFormat) & "'").ConvertToDate(), AddExp("'" & value2.ToString(DBManager.DateSystemFormat) & "'").ConvertToDate(), logicOperator)
        Return Me
    End Function

    Public Function WhereBetween(ByVal field As ExpressionBuilder, ByVal value1 As ExpressionBuilder, ByVal value2 As ExpressionBuilder, ByVal logicOperator As QueryBuilder.LogOps) As QueryBuilder
        ' There is no quoting option, so every operand must already be a complete SQL expression.
        WhereList.Add(New WhereNode(DBManager.SQLDialect.WhereExpressionBetween(field, value1, value2), WhereNodeTypes.Text, logicOperator))
        Return Me

    End Function

#End Region

#Region "Where - Else"

    Public Function WhereNotIsNull(ByVal field As String) As QueryBuilder
        ' These operators take no operand, so an empty expression is passed with quoting off to
        ' avoid producing ''.
        Return Where(AddExp(field), RelOps.NotIsNull, AddExp(""), LogOps.And, False)
    End Function

    Public Function WhereNotIsNull(ByVal field As String, ByVal logicalOperator As LogOps) As QueryBuilder
        Return Where(AddExp(field), RelOps.NotIsNull, AddExp(""), logicalOperator, False)
    End Function

    Public Function WhereIsNull(ByVal field As String) As QueryBuilder
        Return Where(AddExp(field), RelOps.IsNull, AddExp(""), LogOps.And, False)
    End Function

    Public Function WhereIsNull(ByVal field As String, ByVal logicalOperator As LogOps) As QueryBuilder
        Return Where(AddExp(field), RelOps.IsNull, AddExp(""), logicalOperator, False)
    End Function

    Public Function Where(ByVal field As String, ByVal relationalOperator As RelOps, ByVal value As String) As QueryBuilder
        ' Quotes the value by default. To compare against a number or a column, use an overload
        ' with addQoutes False.
        Return Where(AddExp(field), relationalOperator, AddExp(value), LogOps.And, True)
    End Function

    Public Function Where(ByVal field As String, ByVal relationalOperator As RelOps, ByVal value As Date) As QueryBuilder
        ' The date is formatted, quoted and converted by the dialect here, so quoting is turned
        ' off for the comparison.
        Return Where(AddExp(field), relationalOperator, AddExp("'" & value.ToString(DBManager.DateSystemFormat) & "'").ConvertToDate(), LogOps.And, False)
    End Function

    Public Function Where(ByVal field As String, ByVal relationalOperator As RelOps, ByVal value As String, ByVal logicOperator As LogOps) As QueryBuilder
        Return Where(AddExp(field), relationalOperator, AddExp(value), logicOperator, True)
    End Function

    Public Function Where(ByVal field As String, ByVal relationalOperator As RelOps, ByVal value As String, ByVal addQoutes As Boolean) As QueryBuilder
        Return Where(AddExp(field), relationalOperator, AddExp(value), LogOps.And, addQoutes)
    End Function

    Public Function Where(ByVal field As String, ByVal relationalOperator As RelOps, ByVal value As String, ByVal logicOperator As LogOps, ByVal addQoutes As Boolean) As QueryBuilder
        Return Where(AddExp(field), relationalOperator, AddExp(value), logicOperator, addQoutes)
    End Function

    Public Function Where(ByVal field As ExpressionBuilder, ByVal relationalOperator As RelOps, ByVal value As ExpressionBuilder, ByVal logicOperator As LogOps, ByVal addQoutes As Boolean) As QueryBuilder
        ' CType maps the operator by numeric value, for example Equals = 5 in both enums.
        ' Renumbering either enum would silently change the operator sent to the dialect.
        WhereList.Add(New WhereNode(DBManager.SQLDialect.WhereExpression(field, CType(relationalOperator, Dialects.RelOps), value, addQoutes), WhereNodeTypes.Text, logicOperator))
        Return Me


    End Function

    Public Function WhereForceDate(ByVal field As String, ByVal relationalOperator As RelOps, ByVal value As Date) As QueryBuilder
        ' Wraps the column as well as the value in the dialect's date conversion, so both sides
        ' are compared as converted dates.
        Return Where(AddExp(field).ConvertToDate(), relationalOperator, AddExp("'" & value.ToString(DBManager.DateSystemFormat) & "'").ConvertToDate(), LogOps.And, False)
    End Function

    Public Function BeginWhereRegion() As QueryBuilder
        ' The opening marker has no logical operator unless the overload below supplies one, which
        ' lets a whole group be joined with Or. Every region needs a matching EndWhereRegion, and
        ' this class does not check the balance.
        WhereList.Add(New WhereNode("", WhereNodeTypes.Open, LogOps.None))
        Return Me
    End Function

    Public Function BeginWhereRegion(ByVal logOp As QueryBuilder.LogOps) As QueryBuilder
        WhereList.Add(New WhereNode("", WhereNodeTypes.Open, logOp))
        Return Me
    End Function

    Public Function EndWhereRegion() As QueryBuilder
        WhereList.Add(New WhereNode("", WhereNodeTypes.Close, LogOps.None))
        Return Me
    End Function

#End Region

    ''' <summary>
    ''' None (0) is used for region markers. Ordinary conditions default to And.
    ''' </summary>
    Public Enum LogOps
        [And] = 1
        [Or] = 2
        None = 0
    End Enum

    ''' <summary>
    ''' Holds the subset of Dialects.RelOps that the general Where methods accept. Each shared name
    ''' keeps the same number as in that enum.
    ''' </summary>
    Public Enum RelOps
        LowerThan = 1
        LowerThanEqual = 2
        GreaterThan = 3
        GreaterThanEqual = 4
        Equals = 5
        NotEquals = 6
        StartsWith = 7
        EndWith = 8
        [Like] = 9
        IsNull = 13
        NotIsNull = 14
    End Enum

#End Region

#Region "OrderBy"

    ''' <summary>
    ''' Ascending is 0 and Descendig is 1; the names are used as they stand.
    ''' </summary>
    Public Enum SortDirection

        Ascending
        Descendig

    End Enum

    Public Function OrderBy(ByVal field As String) As QueryBuilder
        Return OrderBy(AddExp(field), SortDirection.Ascending)
    End Function

    Public Function OrderBy(ByVal field As String, ByVal direction As SortDirection) As QueryBuilder
        Return OrderBy(AddExp(field), direction)
    End Function

    Public Function OrderBy(ByVal field As ExpressionBuilder, ByVal direction As SortDirection) As QueryBuilder
        ' Stores only the expression text and the direction. Rendering happens in BuildStatement.
        OrderByList.Add(New TupleOrderBy(field.expression, direction))
        Return Me
    End Function

    Friend Class TupleOrderBy
        Public field As String
        Public direction As SortDirection


        Public Sub New(ByVal f As String, ByVal d As SortDirection)
            field = f
            direction = d
        End Sub

    End Class

#End Region

#Region "GroupBy"

    Public Function GroupBy(ByVal field As String) As QueryBuilder
        ' The field is stored verbatim, without AddExp or the dialect.
        GroupByList.Add(field)
        Return Me

    End Function

#End Region

    ''' <summary>
    ''' Builds the text through the dialect and then clears all lists and flags, so a second call
    ''' without new clauses starts from empty lists. If BuildStatement throws, the reset is skipped
    ''' and the accumulated clauses remain.
    ''' </summary>
    Public Function GetQueryString() As String

        Dim qry As String = DBManager.SQLDialect.BuildStatement(Me)
        InitializeLists()


        Return qry


    End Function

#End Region

End Class

End Namespace
