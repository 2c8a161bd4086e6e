' Stand-in for the maker's data helpers (VelmeNex.ZennoRia.Data), which can't be had: only what
' the project calls.
Namespace Global.VelmeNex.ZennoRia.Data
    Public NotInheritable Class DataBasics

        ''' <summary>
        ''' The CLR type that holds a value of the given SQL Server type.
        ''' </summary>
        Public Shared Function ConvertSqlDbTypeToSystemType(ByVal type As SqlDbType) As Type
            Select Case type
                Case SqlDbType.BigInt : Return GetType(Long)
                Case SqlDbType.Binary, SqlDbType.Image, SqlDbType.Timestamp, SqlDbType.VarBinary : Return GetType(Byte())
                Case SqlDbType.Bit : Return GetType(Boolean)
                Case SqlDbType.Char, SqlDbType.NChar, SqlDbType.NText, SqlDbType.NVarChar, SqlDbType.Text, SqlDbType.VarChar, SqlDbType.Xml : Return GetType(String)
                Case SqlDbType.Date, SqlDbType.DateTime, SqlDbType.DateTime2, SqlDbType.SmallDateTime : Return GetType(Date)
                Case SqlDbType.DateTimeOffset : Return GetType(DateTimeOffset)
                Case SqlDbType.Time : Return GetType(TimeSpan)
                Case SqlDbType.Decimal, SqlDbType.Money, SqlDbType.SmallMoney : Return GetType(Decimal)
                Case SqlDbType.Float : Return GetType(Double)
                Case SqlDbType.Int : Return GetType(Integer)
                Case SqlDbType.Real : Return GetType(Single)
                Case SqlDbType.SmallInt : Return GetType(Short)
                Case SqlDbType.TinyInt : Return GetType(Byte)
                Case SqlDbType.UniqueIdentifier : Return GetType(Guid)
                Case Else : Return GetType(Object)
            End Select
        End Function
    End Class
End Namespace
