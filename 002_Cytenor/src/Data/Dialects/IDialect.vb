Option Explicit On
Option Strict On

Imports System
Imports System.CodeDom.Compiler
Imports Microsoft.VisualBasic

Namespace Data.Dialects

''' <summary>
''' Operator codes run 1 to 11, then 13 and 14, and 12 is unused. QueryBuilder.RelOps is cast to
''' this enum by number, so the names the two enums share must keep the same values. In and Between
''' exist only here and are reached through WhereIn and WhereBetween.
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
    [In] = 10
    Between = 11
    IsNull = 13
    NotIsNull = 14

End Enum

''' <summary>
''' QueryBuilder renders select, from, update and where fragments through these members as each one
''' is added. It then hands itself to BuildStatement to assemble the final text, so each engine's
''' SQL syntax sits behind one implementation.
''' </summary>
Public Interface IDialect

    ReadOnly Property DateDBFormat() As String
    ReadOnly Property TimeDBFormat() As String
    ReadOnly Property DateSystemFormat() As String
    ReadOnly Property TimeSystemFormat() As String

    Function FunctionIsNull(ByVal expression As String, ByVal defaultValue As String) As String
    Function FunctionConvertToText(ByVal expression As String) As String
    Function FunctionConvertToDate(ByVal value As String) As String
    Function FunctionConvertToTime(ByVal value As String) As String
    Function FunctionDateToString(ByVal expression As String) As String
    Function FunctionAdd(ByVal expression As String, ByVal number As Integer) As String
    Function FunctionTrim(ByVal value As String) As String
    Function FunctionCase(ByVal field As String, ByVal ParamArray conditions As String()) As String

    Function AggMax(ByVal expression As String) As String
    Function AggMin(ByVal expression As String) As String
    Function AggSum(ByVal expression As String) As String
    Function AggCount(ByVal expression As String) As String

    ''' <summary>
    ''' QueryBuilder always passes an empty tableName, so any table prefix has to be part of the
    ''' field expression.
    ''' </summary>
    Function SelectField(ByVal tableName As String, ByVal field As ExpressionBuilder, ByVal [alias] As String) As String
    ''' <summary>
    ''' QueryBuilder passes value as a finished SQL string, already quoted and escaped or
    ''' deliberately raw.
    ''' </summary>
    Function UpdateField(ByVal field As ExpressionBuilder, ByVal value As Object) As String
    Function FromTable(ByVal tableName As String, ByVal [alias] As String) As String

    ''' <summary>
    ''' When addQoutesToValue is False, the value text is used as it stands. WhereIn relies on this
    ''' because its list carries its own quoting.
    ''' </summary>
    Function WhereExpression(ByVal field As ExpressionBuilder, ByVal relationalOperator As RelOps, ByVal value As ExpressionBuilder, ByVal addQoutesToValue As Boolean) As String
    Function WhereExpressionBetween(ByVal field As ExpressionBuilder, ByVal value1 As ExpressionBuilder, ByVal value2 As ExpressionBuilder) As String

    ''' <summary>
    ''' Reads QueryBuilder's Friend lists and flags directly, so it must know their contents and the
    ''' order in which they were added.
    ''' </summary>
    Function BuildStatement(ByVal qb As QueryBuilder) As String
    Function Transform(ByVal qry As String) As String

End Interface

End Namespace
