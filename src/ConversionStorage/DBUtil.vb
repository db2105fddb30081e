Namespace Global.ConversionStorage

    ''' <summary>
    ''' The destination database's connection string, set by the main window before a run, and
    ''' the few shared steps the DataController classes write and read rows with. A row's columns
    ''' are the Domain object's properties of the same name.
    ''' </summary>
    Public Class DBUtil

        Public Shared Property ConnectionString As String

        ''' <summary>
        ''' Opens a new connection to the destination database.
        ''' </summary>
        Public Shared Function OpenConnection() As SqlClient.SqlConnection
            Dim con As New SqlClient.SqlConnection(ConnectionString)
            con.Open()
            Return con
        End Function

        ''' <summary>
        ''' The value as a parameter takes it: Nothing, an empty Nullable and an unset Date go as
        ''' DBNull, because SQL Server refuses DateTime.MinValue.
        ''' </summary>
        Public Shared Function ToDbValue(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Date AndAlso CDate(value) = Date.MinValue Then Return DBNull.Value
            Return value
        End Function

        ''' <summary>
        ''' Inserts the object's properties as one row of the table, leaving out the identity key
        ''' keyName (Nothing when the key is not one of the properties).
        ''' </summary>
        Public Shared Sub InsertRow(ByVal table As String, ByVal item As Object, Optional ByVal keyName As String = Nothing)
            Using con As SqlClient.SqlConnection = OpenConnection(), cmd As SqlClient.SqlCommand = con.CreateCommand()
                Dim names As New List(Of String)
                For Each prop As Reflection.PropertyInfo In item.GetType().GetProperties()
                    If String.Equals(prop.Name, keyName, StringComparison.OrdinalIgnoreCase) Then Continue For
                    names.Add(prop.Name)
                    cmd.Parameters.AddWithValue("@" & prop.Name, ToDbValue(prop.GetValue(item, Nothing)))
                Next
                cmd.CommandText = "INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (@" & String.Join(", @", names) & ")"
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Writes the object's properties over the row whose key column keyName holds the object's
        ''' property of that name.
        ''' </summary>
        Public Shared Sub UpdateRow(ByVal table As String, ByVal item As Object, ByVal keyName As String)
            Using con As SqlClient.SqlConnection = OpenConnection(), cmd As SqlClient.SqlCommand = con.CreateCommand()
                Dim sets As New List(Of String)
                For Each prop As Reflection.PropertyInfo In item.GetType().GetProperties()
                    If Not String.Equals(prop.Name, keyName, StringComparison.OrdinalIgnoreCase) Then sets.Add(prop.Name & " = @" & prop.Name)
                    cmd.Parameters.AddWithValue("@" & prop.Name, ToDbValue(prop.GetValue(item, Nothing)))
                Next
                cmd.CommandText = "UPDATE " & table & " SET " & String.Join(", ", sets) & " WHERE " & keyName & " = @" & keyName
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Runs the query, whose parameters are named @p0, @p1… in the order of values, and returns
        ''' its first row as a new T, each column copied to the property of the same name; Nothing
        ''' when there is no row.
        ''' </summary>
        Public Shared Function ReadRow(Of T As New)(ByVal sql As String, ByVal ParamArray values() As Object) As T
            Using con As SqlClient.SqlConnection = OpenConnection(), cmd As New SqlClient.SqlCommand(sql, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, ToDbValue(values(i)))
                Next
                Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    If Not reader.Read() Then Return Nothing
                    Dim item As New T
                    For i As Integer = 0 To reader.FieldCount - 1
                        Dim prop As Reflection.PropertyInfo = GetType(T).GetProperty(reader.GetName(i), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                        If prop Is Nothing OrElse reader.IsDBNull(i) Then Continue For
                        Dim propType As Type = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
                        prop.SetValue(item, Convert.ChangeType(reader.GetValue(i), propType), Nothing)
                    Next
                    Return item
                End Using
            End Using
        End Function

    End Class

End Namespace
