Imports MySqlConnector

Namespace HelpersObnorelPublic

    ''' <summary>
    ''' The site's data access over MariaDB. The connection is the "Autoprov" connection string of
    ''' the site's (or the calling program's) configuration. WHERE texts and SQL built by the
    ''' callers go in as given; values that these helpers put into SQL go as parameters.
    ''' </summary>
    Public Class SQL2

        Public Class FieldValue
            Public Property FieldName As String
            ''' <summary>
            ''' A Nothing value is written as NULL.
            ''' </summary>
            Public Property Value As Object

            Public Sub New(fieldName As String, value As Object)
                Me.FieldName = fieldName
                Me.Value = value
            End Sub
        End Class

        Public Enum OrderBY
            ''' <summary>
            ''' None adds no direction, which leaves the server's ascending default; ASC and Ascend
            ''' both give ASC, and Descend gives DESC.
            ''' </summary>
            None
            ASC
            Ascend
            Descend
        End Enum

        Private Shared Function Open() As MySqlConnection
            ' Every helper opens its own connection and its Using block closes it, so no two calls
            ' share a connection or a transaction.
            Dim cn As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("Autoprov").ConnectionString)
            cn.Open()
            Return cn
        End Function

        Private Shared Function Where(condition As String) As String
            ' Blank or Nothing means no WHERE, so the whole table is read.
            If String.IsNullOrWhiteSpace(condition) Then Return ""
            Return " WHERE " & condition
        End Function

        Public Shared Function GetDataTable(sql As String) As DataTable
            Using cn = Open(), da As New MySqlDataAdapter(sql, cn)
                Dim dt As New DataTable
                da.Fill(dt)
                Return dt
            End Using
        End Function

        Public Shared Function ExecuteCommand(cmd As String) As Integer
            Using cn = Open(), command As New MySqlCommand(cmd, cn)
                ' The number of rows the server reports the statement changed.
                Return command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The first column of each row.</summary>
        Public Shared Function GetArrayList(sql As Text.StringBuilder) As ArrayList
            Dim retval As New ArrayList
            For Each row As DataRow In GetDataTable(sql.ToString).Rows
                ' NULL cells are kept as DBNull.Value.
                retval.Add(row(0))
            Next
            Return retval
        End Function

        Public Shared Function SELECT_FROM_TABLE(tableName As String, where As String, orderByField As String) As DataTable
            Return SELECT_FROM_TABLE(tableName, "*", orderByField, OrderBY.None, where, 0)
        End Function

        Public Shared Function SELECT_FROM_TABLE(tableName As String, where As ArrayList, orderByField As String) As DataTable
            ' Conditions are joined with AND; an empty list gives no WHERE at all.
            Return SELECT_FROM_TABLE(tableName, "*", orderByField, OrderBY.None, Common.ArrayToString(where, " AND "), 0)
        End Function

        Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String, orderByField As String, direction As OrderBY, where As ArrayList, limit As Integer) As DataTable
            Return SELECT_FROM_TABLE(tableName, columns, orderByField, direction, Common.ArrayToString(where, " AND "), limit)
        End Function

        ''' <summary>Limit 0 means all rows.</summary>
        Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String, orderByField As String, direction As OrderBY, where As String, limit As Integer) As DataTable
            ' Example: ("Logs", "*", "id", Descend, "a=1", 10) builds SELECT * FROM Logs WHERE a=1
            ' ORDER BY id DESC LIMIT 10.
            Dim sql As String = String.Format("SELECT {0} FROM {1}{2}", columns, tableName, SQL2.Where(where))
            If Not String.IsNullOrEmpty(orderByField) Then
                sql &= " ORDER BY " & orderByField & If(direction = OrderBY.Descend, " DESC", If(direction = OrderBY.None, "", " ASC"))
            End If
            ' A limit of 0 or below leaves out LIMIT.
            If limit > 0 Then sql &= " LIMIT " & limit
            Return GetDataTable(sql)
        End Function

        ''' <summary>The first column of the first row, or Nothing when there is none.</summary>
        Public Shared Function SELECT_SCALAR_FROM_TABLE(tableName As String, column As String, where As String, resultType As Type) As Object
            Using cn = Open(), command As New MySqlCommand(String.Format("SELECT {0} FROM {1}{2}", column, tableName, SQL2.Where(where)), cn)
                Dim value As Object = command.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no row comes back and DBNull for a NULL cell;
                ' both end as Nothing.
                If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
                If resultType Is GetType(String) Then Return Convert.ToString(value)
                ' Other types come back as the driver read them; resultType only matters for
                ' String.
                Return value
            End Using
        End Function

        Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, keyValue As String, keyField As String, columns As String) As DataRow
            ' Only the key is a parameter; with several matches, LIMIT 1 keeps whichever row the
            ' server returns first.
            Using cn = Open(), da As New MySqlDataAdapter(String.Format("SELECT * FROM {0} WHERE {1}=@key LIMIT 1", tableName, keyField), cn)
                da.SelectCommand.Parameters.AddWithValue("@key", keyValue)
                Dim dt As New DataTable
                da.Fill(dt)
                ' The row stays readable after the connection closes, since it belongs to the
                ' filled DataTable.
                Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
            End Using
        End Function

        Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, where As String, firstRow As Boolean) As DataRow
            ' Reads every matching row and returns the first.
            Dim dt As DataTable = SELECT_FROM_TABLE(tableName, where, "")
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
        End Function

        Public Shared Function SELECT_COUNT_FROM_TABLE(tableName As String, where As String) As Integer
            ' COUNT(*) comes back as a Long; CInt narrows it and throws OverflowException above
            ' Integer.MaxValue.
            Return CInt(SELECT_SCALAR_FROM_TABLE(tableName, "COUNT(*)", where, GetType(Integer)))
        End Function

        Public Shared Function SaveRow(tableName As String, fields As ArrayList, keyField As String, keyValue As String, flag As Boolean) As Boolean
            ' Cast is lazy, so an item that isn't a FieldValue fails with InvalidCastException
            ' only when SaveFields reads the list.
            Return SaveFields(tableName, fields.Cast(Of FieldValue), keyField, keyValue)
        End Function

        Public Shared Function SaveRow(tableName As String, fields As List(Of FieldValue), keyField As String, keyValue As String, flag As Boolean) As Boolean
            Return SaveFields(tableName, fields, keyField, keyValue)
        End Function

        ''' <summary>The object's public properties are the row's columns.</summary>
        Public Shared Function SaveRow(Of T)(tableName As String, obj As T, keyField As String, keyValue As String, flag As Boolean) As Boolean
            ' Every public property becomes a column, so the table needs one for each; a property
            ' named like keyField is dropped in SaveFields.
            Return SaveFields(tableName, GetType(T).GetProperties().Select(Function(p) New FieldValue(p.Name, p.GetValue(obj))), keyField, keyValue)
        End Function

        ''' <summary>Each row is inserted under a new key.</summary>
        Public Shared Sub SaveMultiRows(tableName As String, rows As List(Of List(Of FieldValue)), keyField As String, keyType As Type, flag As Boolean, n As Integer)
            For Each row As List(Of FieldValue) In rows
                ' Each row gets a fresh 32-digit hex key from NewGUID; a key field inside the row
                ' is dropped by SaveFields.
                SaveFields(tableName, row, keyField, Common.NewGUID(32))
            Next
        End Sub

        ''' <summary>Updates the row whose keyField is keyValue, or inserts it when there is none.</summary>
        Private Shared Function SaveFields(tableName As String, fields As IEnumerable(Of FieldValue), keyField As String, keyValue As String) As Boolean
            ' The key is bound once as @key, so a field with the key's name is removed, case
            ' ignored, to keep it out of SET and the column list.
            Dim fvs As List(Of FieldValue) = fields.Where(Function(f) Not Common.StringsEqual(f.FieldName, keyField)).ToList
            Using cn = Open(), command As New MySqlCommand(String.Format("SELECT COUNT(*) FROM {0} WHERE {1}=@key", tableName, keyField), cn)
                command.Parameters.AddWithValue("@key", keyValue)
                ' Whether a row with this key exists decides between UPDATE and INSERT; the count
                ' comes back as a Long.
                If CLng(command.ExecuteScalar()) > 0 Then
                    ' With fields a and b and key id this reads UPDATE t SET a=@p0, b=@p1 WHERE
                    ' id=@key.
                    command.CommandText = String.Format("UPDATE {0} SET {1} WHERE {2}=@key", tableName, String.Join(", ", fvs.Select(Function(f, i) f.FieldName & "=@p" & i)), keyField)
                Else
                    ' The same fields give INSERT INTO t (id, a, b) VALUES (@key, @p0, @p1).
                    command.CommandText = String.Format("INSERT INTO {0} ({1}{2}) VALUES (@key{3})", tableName, keyField, String.Concat(fvs.Select(Function(f) ", " & f.FieldName)), String.Concat(fvs.Select(Function(f, i) ", @p" & i)))
                End If
                ' The numbers in @p0, @p1 and so on follow the order of fvs, the same order the
                ' SQL text used, so each value lands in its own column.
                For i As Integer = 0 To fvs.Count - 1
                    command.Parameters.AddWithValue("@p" & i, If(fvs(i).Value, DBNull.Value))
                Next
                ' True when the server reports at least one row affected.
                Return command.ExecuteNonQuery() > 0
            End Using
        End Function

    End Class

End Namespace
