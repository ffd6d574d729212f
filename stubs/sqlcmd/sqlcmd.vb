' Stand-in for SQL Server's sqlcmd tool: runs a T-SQL script (-i FILE) or query (-Q TEXT) through
' System.Data.SqlClient on server -S as user -U with password -P in database -d, and prints each
' result row with its values separated by tabs.
Imports System.Data.SqlClient

Module Program
    Sub Main(args As String())
        Dim o As New Dictionary(Of String, String)
        For i = 0 To args.Length - 2 Step 2 : o(args(i)) = args(i + 1) : Next
        Dim sql = If(o.ContainsKey("-i"), IO.File.ReadAllText(o("-i")), o("-Q"))
        Using cn As New SqlConnection($"Data Source={o("-S")};Database={If(o.ContainsKey("-d"), o("-d"), "master")};UID={o("-U")};PWD={o("-P")}"),
              cmd As New SqlCommand(sql, cn)
            cn.Open()
            Using r = cmd.ExecuteReader()
                Do
                    While r.Read()
                        Dim v(r.FieldCount - 1) As Object
                        r.GetValues(v)
                        Console.WriteLine(String.Join(vbTab, v))
                    End While
                Loop While r.NextResult()
            End Using
        End Using
    End Sub
End Module
