Module Db
    ' Puts one row into a table, first deleting the rows whose first named column holds the same value.
    Sub Put(ByVal table As String, ByVal ParamArray namesAndValues As Object())
        Using con As New MySql.Data.MySqlClient.MySqlConnection(New myglobal().getCon())
            con.Open()
            Dim cmd = con.CreateCommand()
            Dim names As New List(Of String)
            Dim marks As New List(Of String)
            For i As Integer = 0 To namesAndValues.Length - 1 Step 2
                names.Add(CStr(namesAndValues(i)))
                marks.Add("@p" & i)
                cmd.Parameters.AddWithValue("@p" & i, namesAndValues(i + 1))
            Next
            cmd.CommandText = "DELETE FROM " & table & " WHERE " & names(0) & " = @p0; INSERT INTO " & table &
                " (" & String.Join(",", names) & ") VALUES (" & String.Join(",", marks) & ")"
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
