Module Program
    Sub Main()
        Dim t = GetType(Npgsql.NpgsqlDataReader)
        For Each p In t.GetProperties()
            Console.WriteLine(p.Name & " " & p.PropertyType.Name)
        Next
    End Sub
End Module
