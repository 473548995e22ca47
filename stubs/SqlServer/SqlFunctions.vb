' SQL Server stand-in (tests and the example): SQL Server functions and date comparison, added to SQLite.
Imports Mono.Data.Sqlite

Public Module SqlFunctions
    Public Sub Register()
        SqliteFunction.RegisterFunction(GetType(DateCollation))
        SqliteFunction.RegisterFunction(GetType(YearFunction))
        SqliteFunction.RegisterFunction(GetType(MonthFunction))
        SqliteFunction.RegisterFunction(GetType(DayFunction))
        SqliteFunction.RegisterFunction(GetType(NewIdFunction))
    End Sub

    Public Function DatePart(v As Object, part As Char) As Object
        Dim d As DateTime? = If(v Is Nothing OrElse v Is DBNull.Value, Nothing, ParseDate(CStr(v)))
        ' Text in none of ParseDate's layouts gives NULL here, whereas SQL Server's YEAR, MONTH
        ' and DAY raise a conversion error.
        If Not d.HasValue Then Return DBNull.Value
        Return CLng(If(part = "y"c, d.Value.Year, If(part = "m"c, d.Value.Month, d.Value.Day)))
    End Function
End Module

' Date columns compare as dates, so '2024-3-01' equals '2024-03-01 00:00:00'.
<SqliteFunction(Name:="SQLDATE", FuncType:=FunctionType.Collation)>
Public Class DateCollation
    Inherits SqliteFunction
    Public Overrides Function Compare(a As String, b As String) As Integer
        Dim x As DateTime? = ParseDate(a), y As DateTime? = ParseDate(b)
        If x.HasValue AndAlso y.HasValue Then Return DateTime.Compare(x.Value, y.Value)
        Return String.CompareOrdinal(a, b)
    End Function
End Class

<SqliteFunction(Name:="YEAR", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class YearFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Return DatePart(args(0), "y"c)
    End Function
End Class

<SqliteFunction(Name:="MONTH", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class MonthFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Return DatePart(args(0), "m"c)
    End Function
End Class

<SqliteFunction(Name:="DAY", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class DayFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Return DatePart(args(0), "d"c)
    End Function
End Class

<SqliteFunction(Name:="NEWID", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class NewIdFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        ' Gives lowercase text, while SQL Server's NEWID returns a uniqueidentifier, shown in
        ' uppercase.
        Return Guid.NewGuid().ToString()
    End Function
End Class
