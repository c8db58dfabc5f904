' Part of the SQL Server Express stand-in (see Server.vb): one connection's session. It runs the T-SQL statements
' that frmMain sends, read by pattern. A database is a DataSet kept as one file at its FILENAME under the data
' folder; master's file holds the list of databases. A symmetric key is a DES or AES_256 key kept encrypted by its password.
Class Session
    Shared ReadOnly Data As String = Environment.GetEnvironmentVariable("SQLEXPRESS_DATA")
    Shared ReadOnly Cache As New Dictionary(Of String, DataSet)
    Const MasterFile = "master.mdf"
    Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Public Shared ReadOnly Text As Encoding = Encoding.GetEncoding(1252)

    ' The FILENAME of this connection's database; Nothing is master.
    Public DbFile As String
    ' Rows of the last statement, or -1.
    Public Count As Integer
    Public NoCount As Boolean
    ' The symmetric keys open in this session, by key GUID.
    ReadOnly Keys As New Dictionary(Of String, Byte())
    Dim Identity As Object
    Dim Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Dim M As Match

    Shared Function PathOf(fileName As String) As String
        Return Path.Combine(Data, fileName.Replace(":", "").Replace("\", "/").TrimStart("/"c))
    End Function

    Shared Function Load(fileName As String) As DataSet
        Dim f = PathOf(fileName), ds As DataSet = Nothing
        If Cache.TryGetValue(f, ds) Then Return ds
        ds = New DataSet
        If File.Exists(f) Then
            ds.ReadXml(f)
        ElseIf fileName = MasterFile Then
            ds.Tables.Add("sys.objects").Columns.AddRange({New DataColumn("name"), New DataColumn("type"), New DataColumn("definition"), New DataColumn("secret", GetType(Byte()))})
            ds.Tables.Add("sysdatabases").Columns.AddRange({New DataColumn("name"), New DataColumn("filename")})
        Else
            Throw New SqlError(15350, "An attempt to attach an auto-named database for file " & fileName & " failed. A database with the same name exists, or specified file cannot be opened, or it is located on UNC share.")
        End If
        Cache(f) = ds
        Return ds
    End Function

    Shared Sub Save(fileName As String)
        Directory.CreateDirectory(Path.GetDirectoryName(PathOf(fileName)))
        Load(fileName).WriteXml(PathOf(fileName), XmlWriteMode.WriteSchema)
    End Sub

    Shared ReadOnly Property Databases As DataTable
        Get
            Return Load(MasterFile).Tables("sysdatabases")
        End Get
    End Property

    Sub Save()
        Save(If(DbFile, MasterFile))
    End Sub

    ReadOnly Property Db As DataSet
        Get
            Return Load(If(DbFile, MasterFile))
        End Get
    End Property

    ' AttachDbFilename: gives the database's name.
    Function Attach(fileName As String) As String
        Load(fileName)
        DbFile = fileName
        Dim listed = Databases.Select("filename = '" & fileName.Replace("'", "''") & "'")
        Return If(listed.Length > 0, CStr(listed(0)("name")), fileName)
    End Function

    ' An object of sys.objects by its kind (views, routines, symmetric_keys), or Nothing.
    Function Find(kind As String, name As String) As DataRow
        Return Db.Tables("sys.objects").Select("type = '" & kind & "' AND name = '" & name & "'").FirstOrDefault()
    End Function

    Function Table(name As String) As DataTable
        If name.ToLower() = "sys.objects" OrElse Not Db.Tables.Contains(name) Then Throw New SqlError(208, "Invalid object name '" & name & "'.")
        Return Db.Tables(name)
    End Function

    ' The names in a catalog view.
    Function Names(catalog As String) As List(Of String)
        Dim kind = catalog.Substring(catalog.LastIndexOf("."c) + 1).ToLower()
        If kind = "sysdatabases" Then Return (From r As DataRow In Databases.Rows Select CStr(r("name"))).ToList()
        Dim list = (From r As DataRow In Db.Tables("sys.objects").Rows Where r("type") = kind OrElse (kind = "tables" AndAlso r("type") = "views") Select CStr(r("name"))).ToList()
        If kind = "tables" Then list.AddRange(From t As DataTable In Db.Tables Where t.TableName.ToLower() <> "sys.objects" AndAlso t.TableName <> "sysdatabases" Select t.TableName)
        Return list
    End Function

    Function Matches(sql As String, pattern As String) As Boolean
        M = Regex.Match(sql, pattern, Opt)
        Return M.Success
    End Function

    Function G(i As Integer) As String
        Return M.Groups(i).Value
    End Function

    Sub AddObject(name As String, kind As String, definition As String, Optional secret As Byte() = Nothing)
        Db.Tables("sys.objects").Rows.Add(name, kind, definition, secret)
        Save()
    End Sub

    ' Runs one statement; gives its result set or Nothing, and sets Count.
    Function Exec(sql As String) As DataTable
        Dim q = sql.Trim()
        Count = -1
        If Matches(q, "^IF EXISTS \(SELECT \w+ FROM ([\w.]+) WHERE \w+ = '([^']*)'\)\s*(.+)$") Then
            Dim found = Names(G(1)).Contains(G(2), StringComparer.OrdinalIgnoreCase), statement = G(3)
            If found Then Return Exec(statement)
        ElseIf Matches(q, "^CREATE DATABASE (\w+) ON \(NAME = \w+, FILENAME = '([^']*)'\)$") Then
            Dim ds As New DataSet
            ds.Tables.Add(Load(MasterFile).Tables("sys.objects").Clone())
            Cache(PathOf(G(2))) = ds
            Save(G(2))
            Databases.Rows.Add(G(1), G(2))
            Save(MasterFile)
        ElseIf Matches(q, "^DROP DATABASE (\w+)$") Then
            Dim listed = Databases.Select("name = '" & G(1) & "'")
            If listed.Length = 0 Then Throw New SqlError(3701, "Cannot drop the database '" & G(1) & "', because it does not exist or you do not have permission.")
            Dim f = PathOf(listed(0)("filename"))
            Cache.Remove(f)
            File.Delete(f)
            Databases.Rows.Remove(listed(0))
            Save(MasterFile)
        ElseIf Matches(q, "^CREATE TABLE (\w+) \((.*)\)$") Then
            Dim t As New DataTable(G(1))
            For Each d In Split(G(2))
                Dim c = Regex.Match(d, "^(\w+) (\w+(?:\(\d+\))?)( NOT NULL)?(?: IDENTITY \((\d+),\s*(\d+)\))?( PRIMARY KEY)?$", Opt)
                Dim column = t.Columns.Add(c.Groups(1).Value, ClrType(c.Groups(2).Value))
                column.Caption = c.Groups(2).Value.ToLower()
                column.AllowDBNull = Not c.Groups(3).Success
                If c.Groups(4).Success Then
                    column.AutoIncrement = True
                    column.AutoIncrementSeed = CLng(c.Groups(4).Value)
                    column.AutoIncrementStep = CLng(c.Groups(5).Value)
                End If
                If c.Groups(6).Success Then t.PrimaryKey = {column}
            Next
            Db.Tables.Add(t)
            Save()
        ElseIf Matches(q, "^DROP TABLE (\w+)$") Then
            Db.Tables.Remove(Table(G(1)))
            Save()
        ElseIf Matches(q, "^DROP (VIEW|PROCEDURE) (\w+)$") Then
            Dim o = Find(If(G(1).ToUpper() = "VIEW", "views", "routines"), G(2))
            If o Is Nothing Then Throw New SqlError(3701, "Cannot drop the " & G(1).ToLower() & " '" & G(2) & "', because it does not exist or you do not have permission.")
            o.Table.Rows.Remove(o)
            Save()
        ElseIf Matches(q, "^CREATE SYMMETRIC KEY (\w+) WITH ALGORITHM = (DES|AES_256) ENCRYPTION BY PASSWORD = '(.*)'$") Then
            Dim id = Guid.NewGuid(), salt = New Byte(7) {}, material = If(G(2).ToUpper() = "DES", DES.Create().Key, Aes.Create().Key)
            RandomNumberGenerator.Create().GetBytes(salt)
            AddObject(G(1), "symmetric_keys", id.ToString(), salt.Concat(PasswordCipher(G(3), salt, id.ToByteArray().Concat(material).ToArray(), True)).ToArray())
        ElseIf Matches(q, "^OPEN SYMMETRIC KEY (\w+) DECRYPTION BY PASSWORD = '(.*)'$") Then
            Dim k = Key(G(1)), plain As Byte() = Nothing
            Dim secret = CType(k("secret"), Byte())
            Try
                plain = PasswordCipher(G(2), secret.Take(8).ToArray(), secret.Skip(8).ToArray(), False)
            Catch e As CryptographicException
            End Try
            If plain Is Nothing OrElse New Guid(plain.Take(16).ToArray()).ToString() <> k("definition") Then Throw New SqlError(15313, "The key is not encrypted using the specified decryptor.")
            Keys(k("definition")) = plain.Skip(16).ToArray()
        ElseIf Matches(q, "^CLOSE SYMMETRIC KEY (\w+)$") Then
            Keys.Remove(Key(G(1))("definition"))
        ElseIf Matches(q, "^CREATE VIEW (\w+) AS (SELECT .+)$") Then
            AddObject(G(1), "views", G(2))
        ElseIf Matches(q, "^CREATE PROCEDURE (\w+)\s(.+)$") Then
            AddObject(G(1), "routines", G(2))
        ElseIf Matches(q, "^INSERT INTO (\w+) \(([^)]*)\) VALUES \((.*)\)$") Then
            Dim t = Table(G(1)), r = t.NewRow(), columns = Split(G(2)), values = Split(G(3))
            For i = 0 To columns.Count - 1
                r(columns(i)) = If(Eval(values(i), Nothing), DBNull.Value)
            Next
            t.Rows.Add(r)
            For Each c As DataColumn In t.Columns
                If c.AutoIncrement Then Identity = r(c)
            Next
            Save()
            Count = 1
        ElseIf Matches(q, "^SELECT (.+?) FROM (\w+)$") Then
            Dim result = Query(G(1), G(2))
            Count = result.Rows.Count
            Return result
        ElseIf Matches(q, "^SET NOCOUNT (ON|OFF)$") Then
            NoCount = G(1).ToUpper() = "ON"
        ElseIf Matches(q, "^SET (@\w+) = (.+)$") Then
            Vars(G(1)) = Eval(G(2), Nothing)
        Else
            Throw New SqlError(102, "Incorrect syntax near '" & q.Split(" "c)(0) & "'.")
        End If
        Return Nothing
    End Function

    Function Key(name As String) As DataRow
        Dim k = Find("symmetric_keys", name)
        If k Is Nothing Then Throw New SqlError(15151, "Cannot find the symmetric key '" & name & "', because it does not exist or you do not have permission.")
        Return k
    End Function

    ' Runs a procedure, one statement a line, with its parameters; gives its variables. done gets each statement's count.
    Function CallProcedure(name As String, args As Dictionary(Of String, Object), done As Action(Of Integer)) As Dictionary(Of String, Object)
        Dim p = Find("routines", name)
        If p Is Nothing Then Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
        Dim m = Regex.Match(p("definition"), "^(.*?)\bAS\b(.*)$", Opt), noCountBefore = NoCount
        Vars.Clear()
        For Each d In Split(m.Groups(1).Value)
            Dim parameter = d.Split(" "c)(0), v As Object = Nothing
            args.TryGetValue(parameter, v)
            Vars(parameter) = v
        Next
        For Each line In m.Groups(2).Value.Split(Chr(10))
            If line.Trim() = "" Then Continue For
            Exec(line)
            If Count >= 0 AndAlso Not NoCount Then done(Count)
        Next
        NoCount = noCountBefore
        Return Vars
    End Function

    ' SELECT list FROM a table or a view.
    Function Query(list As String, from As String) As DataTable
        Dim source As DataTable, view = Find("views", from)
        If view IsNot Nothing Then
            Dim v = Regex.Match(view("definition"), "^SELECT (.+?) FROM (\w+)$", Opt)
            source = Query(v.Groups(1).Value, v.Groups(2).Value)
        Else
            source = Table(from)
        End If
        If list.Trim() = "*" Then list = String.Join(",", From c As DataColumn In source.Columns Select c.ColumnName)
        Dim result As New DataTable, items = Split(list), exprs As New List(Of String)
        For Each item In items
            Dim i = Regex.Match(item, "^(.+?)(?:\s+AS\s+(\w+))?$", Opt), e = i.Groups(1).Value
            Dim column = If(source.Columns.Contains(e), source.Columns(e), Nothing)
            Dim sqlType = Regex.Match(e, "^convert\s*\(\s*(\w+(?:\(\d+\))?)", Opt).Groups(1).Value.ToLower()
            If column IsNot Nothing Then sqlType = column.Caption
            If sqlType = "" Then sqlType = "varbinary(8000)"
            Dim c = result.Columns.Add(If(i.Groups(2).Success, i.Groups(2).Value, e), ClrType(sqlType))
            c.Caption = sqlType
            c.AllowDBNull = column Is Nothing OrElse column.AllowDBNull
            exprs.Add(e)
        Next
        For Each r As DataRow In source.Rows
            result.Rows.Add((From e In exprs Select If(Eval(e, r), DBNull.Value)).ToArray())
        Next
        Return result
    End Function

    ' An expression's value; Nothing is NULL.
    Function Eval(e As String, row As DataRow) As Object
        e = e.Trim()
        If e.StartsWith("'") Then Return e.Substring(1, e.Length - 2).Replace("''", "'")
        If e.ToLower() = "@@identity" Then Return Identity
        If e.StartsWith("@") Then Return Vars(e)
        Dim f = Regex.Match(e, "^(\w+)\s*\((.*)\)$", Opt)
        If Not f.Success Then
            If row Is Nothing OrElse Not row.Table.Columns.Contains(e) Then Throw New SqlError(207, "Invalid column name '" & e & "'.")
            Return If(row(e) Is DBNull.Value, Nothing, row(e))
        End If
        Dim a = Split(f.Groups(2).Value), k As Byte() = Nothing
        Select Case f.Groups(1).Value.ToLower()
            Case "key_guid"
                Dim found = Find("symmetric_keys", Eval(a(0), row))
                Return If(found Is Nothing, Nothing, found("definition"))
            Case "encryptbykey"
                Dim id = Eval(a(0), row), v = Eval(a(1), row)
                If id Is Nothing OrElse v Is Nothing OrElse Not Keys.TryGetValue(id, k) Then Return Nothing
                Dim iv = New Byte(BlockSize(k) - 1) {}
                RandomNumberGenerator.Create().GetBytes(iv)
                Return New Guid(CStr(id)).ToByteArray().Concat(iv).Concat(Cipher(k, iv, Bytes(v), True)).ToArray()
            Case "decryptbykey"
                Dim v = CType(Eval(a(0), row), Byte())
                If v Is Nothing OrElse Not Keys.TryGetValue(New Guid(v.Take(16).ToArray()).ToString(), k) Then Return Nothing
                Return Cipher(k, v.Skip(16).Take(BlockSize(k)).ToArray(), v.Skip(16 + BlockSize(k)).ToArray(), False)
            Case "convert"
                Dim v = Eval(a(1), row), n = Regex.Match(a(0), "\d+").Value
                If v Is Nothing OrElse Not a(0).ToLower().StartsWith("varchar") Then Return v
                Dim s = If(TypeOf v Is Byte(), Text.GetString(v), CStr(v))
                Return If(n = "", s, Left(s, CInt(n)))
        End Select
        Throw New SqlError(195, "'" & f.Groups(1).Value & "' is not a recognized built-in function name.")
    End Function

    ' A DES key has 8 bytes and blocks of 8; an AES_256 key 32 and blocks of 16.
    Shared Function BlockSize(key As Byte()) As Integer
        Return If(key.Length = 8, 8, 16)
    End Function

    Shared Function Cipher(key As Byte(), iv As Byte(), data As Byte(), encrypt As Boolean) As Byte()
        Using d = If(key.Length = 8, DES.Create(), CType(Aes.Create(), SymmetricAlgorithm))
            Dim t = If(encrypt, d.CreateEncryptor(key, iv), d.CreateDecryptor(key, iv))
            Return t.TransformFinalBlock(data, 0, data.Length)
        End Using
    End Function

    ' DES with key and IV derived from a key's password (a string literal's text) and salt.
    Shared Function PasswordCipher(password As String, salt As Byte(), data As Byte(), encrypt As Boolean) As Byte()
        Dim p As New Rfc2898DeriveBytes(password.Replace("''", "'"), salt)
        Return Cipher(p.GetBytes(8), p.GetBytes(8), data, encrypt)
    End Function

    Shared Function Bytes(v As Object) As Byte()
        Return If(TypeOf v Is Byte(), v, Text.GetBytes(CStr(v)))
    End Function

    Shared Function ClrType(sqlType As String) As Type
        If sqlType.StartsWith("int") Then Return GetType(Integer)
        Return If(sqlType.StartsWith("varbinary"), GetType(Byte()), GetType(String))
    End Function

    ' Splits a list at its commas outside brackets and quotes.
    Shared Function Split(s As String) As List(Of String)
        Dim r As New List(Of String), depth = 0, quoted = False, start = 0
        For i = 0 To s.Length - 1
            If s(i) = "'"c Then quoted = Not quoted
            If Not quoted AndAlso s(i) = "("c Then depth += 1
            If Not quoted AndAlso s(i) = ")"c Then depth -= 1
            If Not quoted AndAlso depth = 0 AndAlso s(i) = ","c Then
                r.Add(s.Substring(start, i - start).Trim())
                start = i + 1
            End If
        Next
        r.Add(s.Substring(start).Trim())
        Return r
    End Function
End Class

Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class
