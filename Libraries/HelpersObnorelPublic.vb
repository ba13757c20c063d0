Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports System.Xml
Imports MySqlConnector
Imports Newtonsoft.Json

Namespace HelpersObnorelPublic

    Namespace Enums
        ''' <summary>
        ''' Selects the alphabet for Common.GetRandomString: NUMERIC draws only digits, and any
        ''' other member draws from uppercase A to Z plus digits.
        ''' </summary>
        Public Enum RamdomType
            NUMERIC
            AZ_09
        End Enum
    End Namespace

    ''' <summary>
    ''' Data access to the program's MariaDB, through the connection string "MariaDB". Conditions
    ''' and statements come from the callers as SQL text; the values that SaveRow writes, and those
    ''' a caller hands on after its SQL text (@p0, @p1 …), travel as parameters.
    ''' </summary>
    Public Class SQL2

        ''' <summary>
        ''' GetDbType answers MySql in every case, so the OleDb and sqLite members are never
        ''' returned by this class.
        ''' </summary>
        Public Enum dbTypes
            MySql
            OleDb
            sqLite
        End Enum

        ''' <summary>
        ''' Used by the detailed SELECT_FROM_TABLE overload: None leaves out the ORDER BY clause,
        ''' while ASC and DESC are written into the SQL by their member names.
        ''' </summary>
        Public Enum OrderBY
            None
            ASC
            DESC
        End Enum

        ''' <summary>
        ''' Pairs a column name with its value. SaveRow uses FieldName as the column to write, but
        ''' the query helpers leave it empty, because NewCommand names parameters only by position.
        ''' </summary>
        Public Class FieldValue
            Public FieldName As String
            Public Value As Object

            Public Sub New(fieldName As String, value As Object)
                Me.FieldName = fieldName
                Me.Value = value
            End Sub
        End Class

        Public Shared Function GetDbType() As dbTypes
            Return dbTypes.MySql
        End Function

        ''' <summary>
        ''' Each call opens a new connection that the caller owns and must dispose, which every
        ''' caller here does with Using. A missing "MariaDB" entry makes ConnectionStrings answer
        ''' Nothing, so reading ConnectionString throws before any connection is attempted.
        ''' </summary>
        Private Shared Function OpenConnection() As MySqlConnection
            Dim con As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("MariaDB").ConnectionString)
            con.Open()
            Return con
        End Function

        Private Shared Function NewCommand(con As MySqlConnection, sql As String, Optional fields As IEnumerable(Of FieldValue) = Nothing) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, con)
            If fields IsNot Nothing Then
                Dim i As Integer = 0
                For Each f As FieldValue In fields
                    cmd.Parameters.AddWithValue("@p" & i, If(f.Value, DBNull.Value))
                    i += 1
                Next
            End If
            Return cmd
        End Function

        ''' <summary>The rows of a statement whose values @p0, @p1 … are given in order.</summary>
        Friend Shared Function Query(sql As String, ParamArray values() As Object) As DataTable
            ' The table is filled completely before the Using block closes the command and
            ' connection, so the returned DataTable still holds its rows after disposal.
            Using con = OpenConnection(), cmd = NewCommand(con, sql, values.Select(Function(v) New FieldValue("", v)))
                Dim DT As New DataTable()
                Using reader = cmd.ExecuteReader()
                    DT.Load(reader)
                End Using
                Return DT
            End Using
        End Function

        ''' <summary>The first row of Query, or Nothing.</summary>
        Friend Shared Function QueryRow(sql As String, ParamArray values() As Object) As DataRow
            Dim DT As DataTable = Query(sql, values)
            ' An empty result answers Nothing instead of throwing, so callers must test for
            ' Nothing.
            Return If(DT.Rows.Count > 0, DT.Rows(0), Nothing)
        End Function

        ''' <summary>Runs a statement whose values @p0, @p1 … are given in order; answers the rows it matched.</summary>
        Friend Shared Function Execute(sql As String, ParamArray values() As Object) As Integer
            Using con = OpenConnection(), cmd = NewCommand(con, sql, values.Select(Function(v) New FieldValue("", v)))
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The rows of the statement (values @p0, @p1 … in order); a statement the server refuses gives no rows (and a line in the log).</summary>
        Public Shared Function GetDataTable(sql As Object, ParamArray values() As Object) As DataTable
            ' Only server errors (MySqlException) are caught, logged and turned into an empty
            ' table; other exceptions propagate. sql is an Object so that a StringBuilder can be
            ' passed, and its ToString gives the statement.
            Try
                Return Query(sql.ToString(), values)
            Catch ex As MySqlException
                HelpersAutoprov.Log.WriteLog("SQL2.GetDataTable", ex.Message)
                Return New DataTable()
            End Try
        End Function

        Public Shared Function GetDataRow(sql As Object, ParamArray values() As Object) As DataRow
            ' Because GetDataTable turns a refused statement into an empty table, a failing query
            ' also answers Nothing here.
            Dim DT As DataTable = GetDataTable(sql, values)
            Return If(DT.Rows.Count > 0, DT.Rows(0), Nothing)
        End Function

        Public Shared Function GetArrayList(sql As Object, ParamArray values() As Object) As ArrayList
            Dim result As New ArrayList()
            ' Collects only the first column of every row; NULL cells are added as DBNull, not
            ' Nothing.
            For Each R As DataRow In GetDataTable(sql, values).Rows
                result.Add(R(0))
            Next
            Return result
        End Function

        Public Shared Function GetScalar(sql As Object, ParamArray values() As Object) As Object
            ' No error is caught here. ExecuteScalar answers Nothing when there is no row and
            ' DBNull when the first cell is NULL, and SELECT_SCALAR_FROM_TABLE relies on that
            ' distinction.
            Using con = OpenConnection(), cmd = NewCommand(con, sql.ToString(), values.Select(Function(v) New FieldValue("", v)))
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Shared Function ExecuteCommand(sql As Object, ParamArray values() As Object) As Boolean
            ' The affected-row count is discarded and True is returned whenever no exception was
            ' thrown; errors reach the caller.
            Execute(sql.ToString(), values)
            Return True
        End Function

        Public Shared Function DbIsAccessible() As Boolean
            ' Any exception counts as inaccessible, including a missing connection string, because
            ' OpenConnection runs inside the Try.
            Try
                Using con = OpenConnection()
                    Return True
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function WhereClause(condition As String) As String
            ' VB string comparison treats Nothing as "", so both Nothing and "" fail the > "" test
            ' and produce no WHERE clause.
            Return If(condition > "", " WHERE " & condition, "")
        End Function

        Public Shared Function SELECT_FROM_TABLE(tableName As String, condition As String, orderBy As String) As DataTable
            ' The ORDER BY text follows the WHERE clause, so orderBy may list several columns and
            ' directions in raw SQL.
            Return GetDataTable(String.Format("SELECT * FROM {0}{1}{2}", tableName, WhereClause(condition), If(orderBy > "", " ORDER BY " & orderBy, "")))
        End Function

        Public Shared Function SELECT_FROM_TABLE(tableName As String, fields As String, orderField As String, order As OrderBY, condition As String, limit As Integer, ParamArray values() As Object) As DataTable
            Dim sql As New StringBuilder()
            ' With table "t", fields "", condition "a=@p0", orderField "id", DESC and limit 5, the
            ' builder yields "SELECT * FROM t WHERE a=@p0 ORDER BY id DESC LIMIT 5". The values
            ' fill the @p markers in the condition.
            sql.AppendFormat("SELECT {0} FROM {1}{2}", If(fields > "", fields, "*"), tableName, WhereClause(condition))
            ' Both tests are evaluated because And does not short-circuit, which is harmless here.
            ' An empty orderField or None omits the clause.
            If orderField > "" And order <> OrderBY.None Then sql.AppendFormat(" ORDER BY {0} {1}", orderField, order)
            ' A limit of zero or below adds no LIMIT, so every matching row is returned.
            If limit > 0 Then sql.AppendFormat(" LIMIT {0}", limit)
            Return GetDataTable(sql, values)
        End Function

        Public Shared Function SELECT_FROM_TABLE_LIMIT_0(tableName As String) As DataTable
            ' LIMIT 0 returns no rows but still gives the table's columns, so callers get an empty
            ' DataTable with the table's schema.
            Return GetDataTable(String.Format("SELECT * FROM {0} LIMIT 0", tableName))
        End Function

        ''' <summary>The first row that meets the condition, or Nothing.</summary>
        Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, condition As String, firstRow As Boolean, ParamArray values() As Object) As DataRow
            ' LIMIT 1 makes the server stop after one match, and GetDataRow answers Nothing when
            ' nothing matches or the statement is refused.
            Return GetDataRow(String.Format("SELECT * FROM {0}{1} LIMIT 1", tableName, WhereClause(condition)), values)
        End Function

        ''' <summary>The first row whose keyField holds keyValue, or Nothing.</summary>
        Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, keyValue As String, keyField As String, orderBy As String) As DataRow
            ' Unlike the other overload, this one goes through QueryRow, so server errors
            ' propagate instead of yielding Nothing. The key is always sent as @p0.
            Return QueryRow(String.Format("SELECT * FROM {0} WHERE {1}=@p0{2} LIMIT 1", tableName, keyField, If(orderBy > "", " ORDER BY " & orderBy, "")), keyValue)
        End Function

        ''' <summary>The field of the first row that meets the condition, as valueType; its default when there is none.</summary>
        Public Shared Function SELECT_SCALAR_FROM_TABLE(tableName As String, fieldName As String, condition As String, valueType As Type, ParamArray values() As Object) As Object
            ' GetScalar's Nothing (no row) and DBNull (NULL cell) are both mapped by NotNullValue
            ' to the type's default. For example, with Integer no match gives 0 and with String it
            ' gives "".
            Dim value As Object = GetScalar(String.Format("SELECT {0} FROM {1}{2} LIMIT 1", fieldName, tableName, WhereClause(condition)), values)
            Return Common.NotNullValue(value, valueType)
        End Function

        Public Shared Function SELECT_COUNT_FROM_TABLE(tableName As String, condition As String, ParamArray values() As Object) As Integer
            ' COUNT(*) comes back from the server as a 64-bit value, and CInt narrows it to
            ' Integer.
            Return CInt(GetScalar(String.Format("SELECT COUNT(*) FROM {0}{1}", tableName, WhereClause(condition)), values))
        End Function

        Public Shared Function DELETE_FROM_TABLE(tableName As String, keyValue As String, Optional keyField As String = "GUID") As Boolean
            ' Answers True even when no row matched; only an exception signals failure, and it
            ' propagates.
            Execute(String.Format("DELETE FROM {0} WHERE {1}=@p0", tableName, keyField), keyValue)
            Return True
        End Function

        Public Shared Function CLEAR_TABLE(tableName As String) As Boolean
            ' Removes every row of the table through ExecuteCommand, so the result is True unless
            ' an exception is thrown.
            Return ExecuteCommand("DELETE FROM " & tableName)
        End Function

        ''' <summary>The value's parameter; the column's default for Nothing.</summary>
        Private Shared Function Mark(field As FieldValue, index As Integer) As String
            ' A Nothing value writes the column's DEFAULT and its parameter stays unused.
            ' NewCommand still numbers that field, so the later markers keep their positions.
            Return If(field.Value Is Nothing, "DEFAULT", "@p" & index)
        End Function

        ''' <summary>
        ''' Updates the row whose keyField holds keyValue, and inserts one when there is none: with
        ''' keyValue as its key, or a new GUID when keyValue is empty. Errors answer False; with
        ''' writeErrorLog they are also written to the log.
        ''' </summary>
        Public Shared Function SaveRow(tableName As String, fields As IEnumerable, keyField As String, keyValue As Object, writeErrorLog As Boolean) As Boolean
            Dim values As New List(Of FieldValue)
            ' The key column is dropped case-insensitively so that it is neither assigned in the
            ' UPDATE nor inserted twice. This loop runs before the Try, so an item that is not a
            ' FieldValue throws instead of answering False.
            For Each f As FieldValue In fields
                If Not String.Equals(f.FieldName, keyField, StringComparison.OrdinalIgnoreCase) Then values.Add(f)
            Next
            Try
                Using con = OpenConnection()
                    ' Nothing or DBNull keys become "", which skips the existence check and leads
                    ' to an insert with a new GUID.
                    Dim key As String = Common.NotNullValue(keyValue, GetType(String))
                    If key > "" Then
                        Using cmd = NewCommand(con, String.Format("SELECT COUNT(*) FROM {0} WHERE `{1}`=@p0", tableName, keyField), {New FieldValue(keyField, key)})
                            If CInt(cmd.ExecuteScalar()) > 0 Then
                                ' When the row exists but only the key was given, there is nothing
                                ' to update, and the row counts as saved.
                                If values.Count = 0 Then Return True
                                Dim assignments As New List(Of String)
                                For i As Integer = 0 To values.Count - 1
                                    assignments.Add(String.Format("`{0}`={1}", values(i).FieldName, Mark(values(i), i)))
                                Next
                                ' The assignments use @p0 to @p(n-1), so the key takes @pn. For
                                ' example, with Name = "a" and Age = Nothing: "SET `Name`=@p0,
                                ' `Age`=DEFAULT WHERE `ID`=@p2", sent with @p0 = "a", @p1 = DBNull
                                ' and @p2 = key.
                                Dim sql As String = String.Format("UPDATE {0} SET {1} WHERE `{2}`=@p{3}", tableName, String.Join(", ", assignments), keyField, values.Count)
                                Using update = NewCommand(con, sql, values.Concat({New FieldValue(keyField, key)}))
                                    update.ExecuteNonQuery()
                                End Using
                                Return True
                            End If
                        End Using
                    End If
                    ' The key is put first so it becomes @p0 and the first column. An empty key is
                    ' replaced by the 32 hex digits of a new GUID.
                    values.Insert(0, New FieldValue(keyField, If(key > "", key, Common.NewGUID(32))))
                    Dim names As New List(Of String)
                    Dim marks As New List(Of String)
                    For i As Integer = 0 To values.Count - 1
                        names.Add("`" & values(i).FieldName & "`")
                        marks.Add(Mark(values(i), i))
                    Next
                    Using cmd = NewCommand(con, String.Format("INSERT INTO {0} ({1}) VALUES ({2})", tableName, String.Join(", ", names), String.Join(", ", marks)), values)
                        ' The insert reports success by its affected-row count; duplicate keys or
                        ' bad columns throw and are answered by the Catch below.
                        Return cmd.ExecuteNonQuery() > 0
                    End Using
                End Using
            Catch ex As Exception
                If writeErrorLog Then HelpersAutoprov.Log.WriteLog("SQL2.SaveRow " & tableName, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>Saves each row as SaveRow does, keyed by its keyField value; rowsAffected counts the rows saved.</summary>
        Public Shared Function SaveMultiRows(tableName As String, rows As List(Of List(Of FieldValue)), keyField As String, keyType As Type, ByRef rowsAffected As Integer) As Boolean
            rowsAffected = 0
            For Each row As List(Of FieldValue) In rows
                ' The key column is found case-insensitively. A row without it passes Nothing, so
                ' SaveRow inserts it under a new GUID.
                Dim key As FieldValue = row.Find(Function(f) String.Equals(f.FieldName, keyField, StringComparison.OrdinalIgnoreCase))
                ' Errors are always logged here, and a failed row does not stop the rows after it.
                If SaveRow(tableName, row, keyField, If(key Is Nothing, Nothing, key.Value), True) Then rowsAffected += 1
            Next
            ' True when at least one row was saved; an empty list answers False with rowsAffected
            ' at 0.
            Return rowsAffected > 0
        End Function

    End Class

    Public Class Common

        Public Enum Base64Coding
            UTF8
            Unicode
        End Enum

        Private Shared Function GetEncoding(coding As Base64Coding) As Encoding
            ' Unicode means UTF-16 little-endian; every other member falls back to UTF-8, and
            ' decoding must use the same coding as encoding did.
            Return If(coding = Base64Coding.Unicode, Encoding.Unicode, Encoding.UTF8)
        End Function

        Public Shared Function Base64Encode(text As String, coding As Base64Coding) As String
            ' Nothing is encoded as the empty string, giving an empty Base64 string.
            Return Convert.ToBase64String(GetEncoding(coding).GetBytes(If(text, "")))
        End Function

        ''' <summary>The decoded text, or "" when the value is no Base64.</summary>
        Public Shared Function Base64Decode(text As String, coding As Base64Coding) As String
            Try
                ' Only malformed Base64 is caught. Bytes that are not valid in the chosen encoding
                ' are decoded with replacement characters rather than an error.
                Return GetEncoding(coding).GetString(Convert.FromBase64String(If(text, "")))
            Catch ex As FormatException
                Return ""
            End Try
        End Function

        Public Shared Function ArrayToString(values As IEnumerable, separator As String, Optional prefix As String = "", Optional suffix As String = "") As String
            Dim items As New List(Of String)
            For Each v In values
                ' Each item gets its own prefix and suffix, and Nothing items become "". For
                ' example, {1, 2} with separator ",", prefix "'" and suffix "'" gives "'1','2'".
                items.Add(prefix & Convert.ToString(v) & suffix)
            Next
            Return String.Join(separator, items)
        End Function

        Public Shared Function NewGUID(length As Integer) As String
            ' The "N" format gives 32 hex digits without hyphens; a length above 32 or below zero
            ' makes Substring throw.
            Return Guid.NewGuid().ToString("N").Substring(0, length)
        End Function

        Public Shared Function GetRandomString(length As Integer, type As Enums.RamdomType) As String
            Dim chars As String = If(type = Enums.RamdomType.NUMERIC, "0123456789", "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789")
            ' An array of length elements, so a length of zero gives an empty result.
            Dim bytes(length - 1) As Byte
            System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(bytes)
            Dim sb As New StringBuilder()
            For Each b As Byte In bytes
                ' Each random byte picks chars(b Mod count). For example, byte 200 gives index 20
                ' ("U") from the 36 letters and digits, or index 0 ("0") from the 10 digits.
                sb.Append(chars(b Mod chars.Length))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The value as valueType; DBNull or Nothing give the type's default ("" for String).</summary>
        Public Shared Function NotNullValue(value As Object, valueType As Type) As Object
            ' DBNull and Nothing are treated alike. Value types get their default (0, False,
            ' Date.MinValue), and reference types other than String get Nothing.
            If value Is Nothing OrElse IsDBNull(value) Then
                If valueType Is GetType(String) Then Return ""
                Return If(valueType.IsValueType, Activator.CreateInstance(valueType), Nothing)
            End If
            ' A value already of the requested type is returned unchanged. Otherwise ChangeType
            ' converts it, for example Long 5 to Integer 5, and throws for text such as "abc" into
            ' Integer.
            If valueType.IsInstanceOfType(value) Then Return value
            Return Convert.ChangeType(value, valueType)
        End Function

        Public Shared Function MySqlDate(value As Date, withTime As Boolean) As String
            ' The invariant culture keeps the digits and separators fixed, whatever the server's
            ' culture is.
            Return value.ToString(If(withTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), System.Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function MySqlNow() As String
            Return MySqlDate(Now(), True)
        End Function

        Public Shared Function OleDbDate(value As Date, withTime As Boolean) As String
            ' The escaped slashes stay literal "/" even where the current culture's date separator
            ' differs.
            Return value.ToString(If(withTime, "MM\/dd\/yyyy HH:mm:ss", "MM\/dd\/yyyy"))
        End Function

        Public Shared Function SQLiteDate(value As Date) As String
            ' The quotes are already included, so the result can be placed directly into SQL text
            ' as a literal.
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss") & "'"
        End Function

        Public Shared Function GetFileSize(length As Long) As String
            Dim units() As String = {"Bytes", "KB", "MB", "GB"}
            Dim size As Double = length
            Dim unit As Integer = 0
            ' Divides by 1024 until the size drops below 1024 or the unit reaches GB. For example,
            ' 1536 gives "1.5 KB" and 5 gives "5 Bytes"; larger sizes stay in GB.
            While size >= 1024 And unit < units.Length - 1
                size /= 1024
                unit += 1
            End While
            Return String.Format("{0:0.##} {1}", size, units(unit))
        End Function

    End Class

    Namespace Crypt
        Public Class MD5
            Public Shared Function MD5Hash(text As String) As String
                Using md5 = System.Security.Cryptography.MD5.Create()
                    ' Hashes the UTF-8 bytes and writes them as 32 lowercase hex digits without
                    ' hyphens; Nothing is hashed as the empty string.
                    Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(If(text, "")))).Replace("-", "").ToLowerInvariant()
                End Using
            End Function
        End Class
    End Namespace

    ''' <summary>Objects, lists and data sets as JSON in UTF-8, encrypted when the flag says so (HelpersNinjaTools' cipher).</summary>
    Public Class Data

        Public Shared Function SerializeObject(Of T)(obj As T, encrypt As Boolean, key As String) As Byte()
            ' The JSON text is turned into UTF-8 bytes before the optional encryption, so
            ' DeserializeObject must use the same flag and key.
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(obj))
            Return If(encrypt, HelpersAutoprov.HelpersNinjaTools.EncryptBytes(bytes, key), bytes)
        End Function

        Public Shared Function SerializeList(Of T)(list As List(Of T), encrypt As Boolean, key As String) As Byte()
            Return SerializeObject(list, encrypt, key)
        End Function

        ''' <summary>The object, or Nothing when the bytes don't decrypt or parse.</summary>
        Public Shared Function DeserializeObject(Of T)(data As Byte(), encrypt As Boolean, key As String) As T
            ' Decryption and parsing share one Catch. Any failure answers Nothing, which is the
            ' default of T for value types.
            Try
                If encrypt Then data = HelpersAutoprov.HelpersNinjaTools.DecryptBytes(data, key)
                Return JsonConvert.DeserializeObject(Of T)(Encoding.UTF8.GetString(data))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>The tables as JSON with their XML schema beside them ({"Schema": …, "Tables": …}), so that columns keep their types (bytes, dates …).</summary>
        Public Shared Function SerializeDataset(DS As DataSet, encrypt As Boolean, key As String) As Byte()
            ' Json.NET writes the DataSet as one property per table, each holding an array of
            ' rows. The schema is stored beside the tables so that the column types can be
            ' restored.
            Return SerializeObject(New With {.Schema = DS.GetXmlSchema(), .Tables = DS}, encrypt, key)
        End Function

        Public Shared Function DeserializeDataset(data As Byte(), encrypt As Boolean, key As String) As DataSet
            Dim obj As Linq.JObject = DeserializeObject(Of Linq.JObject)(data, encrypt, key)
            If obj Is Nothing Then Return Nothing
            Dim DS As New DataSet()
            ' The schema is read first so that every table and its typed columns exist before the
            ' rows are loaded into them.
            DS.ReadXmlSchema(New StringReader(obj.Value(Of String)("Schema")))
            For Each table As Linq.JProperty In obj("Tables").Children()
                Using reader = table.Value.CreateReader()
                    ' Moves the reader onto the table's start-of-array token, where
                    ' DataTableConverter expects to begin.
                    reader.Read()
                    ' The existing schema table is passed as the target, so the rows are loaded
                    ' into that table and converted to its column types.
                    Call New Converters.DataTableConverter().ReadJson(reader, GetType(DataTable), DS.Tables(table.Name), JsonSerializer.CreateDefault())
                End Using
            Next
            Return DS
        End Function

        Friend Shared Sub SetMember(obj As Object, name As String, value As Object)
            Const flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
            ' Nothing and DBNull leave the member at its current value rather than clearing it.
            If value Is Nothing OrElse IsDBNull(value) Then Return
            Dim prop As PropertyInfo = obj.GetType().GetProperty(name, flags)
            Dim field As FieldInfo = obj.GetType().GetField(name, flags)
            Dim memberType As Type = If(prop IsNot Nothing, prop.PropertyType, If(field IsNot Nothing, field.FieldType, Nothing))
            ' Names with no public instance property or field, and read-only properties, are
            ' silently skipped.
            If memberType Is Nothing OrElse (prop IsNot Nothing AndAlso Not prop.CanWrite) Then Return
            ' Nullable members are converted to their underlying type, so an Integer? receives an
            ' Integer.
            memberType = If(Nullable.GetUnderlyingType(memberType), memberType)
            If Not memberType.IsInstanceOfType(value) Then
                ' Enums are built from their numeric value. Other types go through ChangeType, for
                ' example Long 5 from a database column into an Integer member, or the text "3"
                ' into an Integer.
                value = If(memberType.IsEnum, [Enum].ToObject(memberType, value), Convert.ChangeType(value, memberType))
            End If
            If prop IsNot Nothing Then prop.SetValue(obj, value) Else field.SetValue(obj, value)
        End Sub

        ''' <summary>A new T with the row's columns in the members of the same name (case aside); a new empty T for Nothing.</summary>
        Public Shared Function DataRowToGeneric(Of T As New)(R As DataRow) As T
            Dim result As New T()
            If R IsNot Nothing Then
                ' Columns without a matching member are ignored, while a value that cannot be
                ' converted throws out of this method.
                For Each C As DataColumn In R.Table.Columns
                    SetMember(result, C.ColumnName, R(C))
                Next
            End If
            Return result
        End Function

        Public Shared Function DataTableToList(Of T As New)(DT As DataTable) As List(Of T)
            Dim result As New List(Of T)
            ' One T per row, in the table's row order; a conversion error in any row aborts the
            ' whole list.
            For Each R As DataRow In DT.Rows
                result.Add(DataRowToGeneric(Of T)(R))
            Next
            Return result
        End Function

        ''' <summary>A new T with the URL-decoded values of a query string ("?a=1&amp;b=2") in the members of the same name.</summary>
        Public Shared Function QueryStringToObject(Of T As New)(query As String, separator As String) As T
            Dim result As New T()
            ' Only leading "?" characters are removed, and a Nothing query yields a single empty
            ' pair that the test below skips.
            For Each pair As String In Split(If(query, "").TrimStart("?"c), separator)
                Dim pos As Integer = pair.IndexOf("="c)
                ' Pairs with no "=" or with an empty name (pos 0) are skipped. The value is
                ' everything after the first "=", so "a=b=c" sets a to "b=c".
                If pos > 0 Then
                    Try
                        ' UrlDecode turns "+" into a space and %XX sequences into characters
                        ' before the value is assigned.
                        SetMember(result, HttpUtility.UrlDecode(pair.Substring(0, pos)), HttpUtility.UrlDecode(pair.Substring(pos + 1)))
                    Catch ex As Exception
                        ' a value of the wrong type leaves the member at its default
                    End Try
                End If
            Next
            Return result
        End Function

    End Class

    Public Class InOut

        Public Shared Function FileIsAccessible(path As String) As Boolean
            Try
                ' The file is opened for reading and closed at once. A missing file, denied access
                ' or a lock held by another process all answer False.
                Using File.OpenRead(path)
                    Return True
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The buffer always has length bytes. If the stream ends early, the unread tail stays
        ''' zero, and a length beyond Integer range makes CInt throw.
        ''' </summary>
        Public Shared Function StreamToByteArray(stream As Stream, length As Long) As Byte()
            Dim buffer(CInt(length) - 1) As Byte
            Dim read As Integer = 0
            While read < length
                ' Read may return fewer bytes than asked, so the loop keeps requesting the
                ' remainder at the current offset.
                Dim n As Integer = stream.Read(buffer, read, CInt(length) - read)
                If n = 0 Then Exit While
                read += n
            End While
            Return buffer
        End Function

    End Class

    Public Class HTTP

        ''' <summary>
        ''' Only XML changes the output (text/xml, inline); Binary and attachment are both sent as
        ''' octet-stream attachments.
        ''' </summary>
        Public Enum ResponseType
            Binary
            attachment
            XML
        End Enum

        ''' <summary>
        ''' Sends the bytes (or the UTF-8 text of a String or StringBuilder) as a file named fileName:
        ''' XML inline, the other types as an attachment. endResponse ends the request here.
        ''' </summary>
        Public Shared Sub ResponseBYTE(data As Object, fileName As String, type As ResponseType, encoding As Encoding, Optional endResponse As Boolean = True)
            Dim bytes As Byte() = TryCast(data, Byte())
            ' Anything that is not a byte array is sent as its ToString text, encoded with the
            ' given encoding or with UTF-8 when it is Nothing.
            If bytes Is Nothing Then bytes = If(encoding, Encoding.UTF8).GetBytes(data.ToString())
            With HttpContext.Current.Response
                .Clear()
                .ContentType = If(type = ResponseType.XML, "text/xml", "application/octet-stream")
                .AddHeader("Content-Disposition", String.Format("{0}; filename={1}", If(type = ResponseType.XML, "inline", "attachment"), fileName))
                .BinaryWrite(bytes)
                ' Response.End stops the request by throwing ThreadAbortException, so code after
                ' this call does not run. Flush sends the output and lets the caller continue.
                If endResponse Then .End() Else .Flush()
            End With
        End Sub

        Public Shared Sub ResponseString(text As String)
            With HttpContext.Current.Response
                .Clear()
                .ContentType = "text/html"
                .Charset = "utf-8"
                .Write(text)
            End With
            ' CompleteRequest skips the rest of the pipeline without throwing, so the calling code
            ' still runs to its end.
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Sub

        ''' <summary>POSTs data to url; the answer's bytes, status and any exception come back ByRef.</summary>
        Public Shared Function RequestPostFromURL(url As String, data As Byte(), timeoutSeconds As Integer, ByRef response As Byte(), ByRef status As Net.HttpStatusCode, ByRef exception As Exception) As Boolean
            Try
                Dim req As Net.HttpWebRequest = Net.WebRequest.Create(url)
                req.Method = "POST"
                ' timeoutSeconds is turned into milliseconds, for example 30 into 30000.
                req.Timeout = timeoutSeconds * 1000
                req.ContentType = "application/octet-stream"
                Using s = req.GetRequestStream()
                    s.Write(data, 0, data.Length)
                End Using
                Using resp As Net.HttpWebResponse = req.GetResponse(), ms As New MemoryStream()
                    resp.GetResponseStream().CopyTo(ms)
                    response = ms.ToArray()
                    status = resp.StatusCode
                End Using
                Return True
            Catch ex As Net.WebException When TypeOf ex.Response Is Net.HttpWebResponse
                status = CType(ex.Response, Net.HttpWebResponse).StatusCode
                exception = ex
            Catch ex As Exception
                ' For failures without an HTTP response, such as DNS or timeout errors, status and
                ' response are left as the caller passed them.
                exception = ex
            End Try
            Return False
        End Function

    End Class

    Public Class json
        Public Shared Sub ResponseJSonObject(obj As Object)
            With HttpContext.Current.Response
                .Clear()
                .ContentType = "application/json"
                .Charset = "utf-8"
                .Write(JsonConvert.SerializeObject(obj))
                ' End ends the request by throwing ThreadAbortException, so nothing written after
                ' the JSON reaches the client.
                .End()
            End With
        End Sub
    End Class

    Namespace XML

        Public Class Converts
            Public Shared Function IndentXML(doc As XmlDocument) As String
                ' A Nothing document yields "" rather than an exception.
                If doc Is Nothing Then Return ""
                Dim sb As New StringBuilder()
                ' The declaration is omitted because the text goes into a StringBuilder, where the
                ' encoding it would name does not apply.
                Using writer = XmlWriter.Create(sb, New XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = True})
                    doc.Save(writer)
                End Using
                Return sb.ToString()
            End Function
        End Class

        Public Class XmlBuilder

            Public Class XmlNodeAttribute
                Public Name As String
                Public Value As String

                Public Sub New(name As String, value As String)
                    Me.Name = name
                    Me.Value = value
                End Sub
            End Class

            ''' <summary>A document with the XML declaration and the root element, so the root is ChildNodes(1).</summary>
            Public Shared Function XmlInitXmlDoc(rootName As String) As XmlDocument
                Dim doc As New XmlDocument()
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                ' The declaration is added first, so the root element is the document's second
                ' child.
                doc.AppendChild(doc.CreateElement(rootName))
                Return doc
            End Function

            Public Shared Function XmlAppendNode(doc As XmlDocument, parent As XmlNode, name As String, innerXml As String) As XmlNode
                ' An empty attribute list is passed, so the node gets no attributes.
                Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute), innerXml)
            End Function

            Public Shared Function XmlAppendNode(doc As XmlDocument, parent As XmlNode, name As String, attribute As XmlNodeAttribute, Optional innerXml As String = "") As XmlNode
                Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute) From {attribute}, innerXml)
            End Function

            Public Shared Function XmlAppendNode(doc As XmlDocument, parent As XmlNode, name As String, attributes As List(Of XmlNodeAttribute), Optional innerXml As String = "") As XmlNode
                Dim node As XmlElement = doc.CreateElement(name)
                For Each a As XmlNodeAttribute In attributes
                    node.SetAttribute(a.Name, a.Value)
                Next
                ' innerXml is parsed as markup, so it must be a well-formed fragment; an empty or
                ' Nothing value leaves the element empty.
                If innerXml > "" Then node.InnerXml = innerXml
                ' Returns the appended element so callers can attach children to it in turn.
                Return parent.AppendChild(node)
            End Function

        End Class

    End Namespace

    Public Class HTML

        Public Shared Sub AddTD(table As Web.UI.WebControls.Table, newRow As Boolean, text As String, Optional cssClass As String = "", Optional style As String = "")
            ' A new row is started when asked or when the table has none, so the first cell never
            ' lacks a row.
            If newRow Or table.Rows.Count = 0 Then table.Rows.Add(New Web.UI.WebControls.TableRow())
            Dim cell As New Web.UI.WebControls.TableCell With {.Text = text, .CssClass = cssClass}
            If style > "" Then cell.Attributes("style") = style
            ' The cell always goes to the last row, so cells added without newRow extend the
            ' current row.
            table.Rows(table.Rows.Count - 1).Cells.Add(cell)
        End Sub

        Public Shared Function RenderControl(control As Web.UI.Control) As String
            Using sw As New StringWriter(), hw As New Web.UI.HtmlTextWriter(sw)
                ' Renders the control on its own into a string, outside the page's normal
                ' rendering.
                control.RenderControl(hw)
                Return sw.ToString()
            End Using
        End Function

    End Class

    Public Class Scripts
        ''' <summary>Registers the script to run at start-up on the page that handles the request.</summary>
        Public Shared Sub RegStartupScript(script As String, key As String)
            ' The current handler must be a Page; any other handler makes the cast throw.
            Dim page As Web.UI.Page = CType(HttpContext.Current.Handler, Web.UI.Page)
            ' True makes ASP.NET wrap the script in script tags. A second registration with the
            ' same key and page type is ignored.
            page.ClientScript.RegisterStartupScript(page.GetType(), key, script, True)
        End Sub
    End Class

    Public Class Resources
        ''' <summary>The text of the resource prefix_NNN…suffix, NNN being the enum's value with at least three digits.</summary>
        Public Shared Function GetString(rm As System.Resources.ResourceManager, prefix As String, suffix As String, value As [Enum]) As String
            ' The number is padded to at least three digits. For example, prefix "Err", value 7
            ' and suffix "_Text" give "Err_007_Text", and value 1234 gives "Err_1234_Text".
            Dim key As String = String.Format("{0}_{1:000}{2}", prefix, Convert.ToInt32(value), suffix)
            ' A key that is not found in the resources answers "" instead of Nothing.
            Return If(rm.GetString(key), "")
        End Function
    End Class

End Namespace
