Option Explicit On
Option Strict On

Namespace Data

''' <summary>
''' Names two database engines, where MSSQL is 0 and Oracle is 1.
''' </summary>
Public Enum DatabaseEngine

    MSSQL
    Oracle


End Enum

End Namespace
