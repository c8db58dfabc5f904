''' <summary>
''' Stores user passwords encrypted by a SQL Server symmetric key in a local SQL Express database
''' file and reads them back through a decrypting view. The create button builds the database, the
''' t_users table, a password-protected AES-256 key, the view and an insert procedure; each other
''' button opens a fresh connection through openConnection, works on it and closes it. All handlers
''' share the cnSql and cmd fields and strSql, which also feeds every error message. EncryptByKey
''' and decryptbykey only work after the key is opened on the same connection, so the insert and
''' display handlers run OPEN SYMMETRIC KEY first and CLOSE afterwards, while the
''' display-without-key handler skips that step to show the difference.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Scratch command for one-off statements; each statement gets a new command bound to the
    ''' current cnSql.
    ''' </summary>
    Private cmd As SqlClient.SqlCommand
    ''' <summary>
    ''' Replaced with a new connection on every connect, so any method using it must run while the
    ''' caller's connection is open.
    ''' </summary>
    Private cnSql As SqlClient.SqlConnection
    Private strConnection As String = String.Empty
    ''' <summary>
    ''' Used both as the FILENAME when the database is created and as the AttachDbFilename when
    ''' every later connection opens it.
    ''' </summary>
    Private strDataBaseFileName As String = "c:\Code Files\symmetricKey\symmetricKeyTest.mdf"
    ''' <summary>
    ''' Holds the statement last attempted, so a failure message shows exactly which step failed.
    ''' </summary>
    Private strSql As String = String.Empty
    ''' <summary>
    ''' Protects sk_userPassword when it is created; every OPEN SYMMETRIC KEY must supply the same
    ''' value or the key cannot be opened.
    ''' </summary>
    Private strUserPasswordKey As String = "YOUR_SYMMETRIC_KEY_PASSWORD"

    ''' <summary>
    ''' Runs a query on the already-open cnSql and never opens or closes it, so the caller owns the
    ''' connection; sharing the caller's session is what lets decryptbykey see a key the caller
    ''' opened.
    ''' </summary>
    Public Sub displayResultsInGrid(ByVal sqlStatement As String)
        Dim cmd As SqlClient.SqlCommand
        Dim dt As DataTable
        Dim sda As SqlClient.SqlDataAdapter

        Try
            cmd = New SqlClient.SqlCommand(sqlStatement, cnSql)
            dt = New DataTable()
            sda = New SqlClient.SqlDataAdapter(cmd)
            ' Fill leaves an already-open connection open, so the caller can still run CLOSE
            ' SYMMETRIC KEY afterwards.
            sda.Fill(dt)
            bs.DataSource = dt
            dgv.DataSource = bs
        Catch ex As SqlClient.SqlException
            MessageBox.Show(ex.ErrorCode & " - " & ex.Message)
            ' Leaving here skips the width adjustment and keeps whatever the grid showed before.
            Exit Sub
        End Try
        dgv.Width = Me.Width - 100

    End Sub

    Private Sub cmdCreateDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCreateDatabase.Click
        ' Create the database and the table

        ' Create database
        Try
            ' No AttachDbFilename here, so this session is not using the database it is about to
            ' drop; DROP DATABASE fails while the database is in use.
            strConnection = "Data Source=.\SQLEXPRESS;Integrated Security=True;Connect Timeout=30;User Instance=True"
            cnSql = New SqlClient.SqlConnection(strConnection)
            cnSql.Open()
            strSql = "IF EXISTS (SELECT name FROM master..sysdatabases WHERE name = 'symmetricKeyTest') DROP DATABASE symmetricKeyTest"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

            strSql = "CREATE DATABASE symmetricKeyTest ON (NAME = symmetricKeyTest, FILENAME = '" & strDataBaseFileName & "')"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.ErrorCode & " - " & ex.Message & Environment.NewLine & Environment.NewLine & _
                            "strSQL = '" & strSql & "'")
            cnSql.Close()
            Exit Sub
        End Try

        cnSql.Close()
        strSql = String.Empty

        ' Create table and add key
        strConnection = "Data Source=.\SQLEXPRESS;" & _
                              "AttachDbFilename='" & strDataBaseFileName & "';" & _
                              "Integrated Security=True;Connect Timeout=30;User Instance=True"

        ' Reconnects with the new file attached so the table, key, view and procedure are created
        ' inside it.
        cnSql = New SqlClient.SqlConnection(strConnection)
        cnSql.Open()
        Try
            strSql = "IF EXISTS (SELECT table_name FROM INFORMATION_SCHEMA.TABLES WHERE table_name = 't_users') DROP TABLE t_users"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()
            strSql = "CREATE TABLE t_users ("
            ' IDENTITY (0,1) numbers rows from zero: the four rows from the SQL insert button get
            ' ids 0, 1, 2 and 3 on a fresh table.
            strSql += "id int NOT NULL IDENTITY (0,1) PRIMARY KEY, "
            strSql += "userName varchar(20) NOT NULL, "
            ' EncryptByKey returns varbinary, and the ciphertext is longer than the plaintext,
            ' hence the binary column.
            strSql += "userPassword varbinary(200)) "
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

            strSql = "IF EXISTS (SELECT name FROM sys.symmetric_keys WHERE name = 'sk_userPassword') DROP USER sk_userPassword"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()
            strSql = "CREATE SYMMETRIC KEY sk_userPassword WITH ALGORITHM = AES_256 ENCRYPTION BY PASSWORD = '" & strUserPasswordKey & "'"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

            strSql = "IF EXISTS (SELECT TABLE_NAME FROM INFORMATION_SCHEMA.VIEWS WHERE TABLE_NAME = 'v_usersIdPassword') DROP VIEW v_usersIdPassword"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

            ' CREATE VIEW must be the only statement in its batch, so it runs as its own command;
            ' decryptbykey returns NULL when the key is not open in the session, which is what the
            ' without-key display shows.
            strSql = "CREATE VIEW v_usersIdPassword AS SELECT id, userName, convert(varchar(20), decryptbykey(userPassword)) AS userPassword FROM t_users"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

        Catch ex As SqlClient.SqlException
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.ErrorCode & " - " & ex.Message & Environment.NewLine & Environment.NewLine & _
                            "strSQL = '" & strSql & "'")
            cnSql.Close()
            Exit Sub
        End Try

        Try
            strSql = "IF EXISTS (SELECT ROUTINE_NAME FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_NAME = 'sp_addUsersRecord') DROP PROCEDURE sp_addUsersRecord"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()
            ' CREATE PROCEDURE also has to start its own batch; the procedure never opens the key
            ' itself, so a caller that has not opened it stores NULL as the password.
            strSql = "CREATE PROCEDURE sp_addUsersRecord" & Environment.NewLine & Environment.NewLine
            strSql += Space(3) & "@id int output," & Environment.NewLine
            strSql += Space(3) & "@userName varchar(20)," & Environment.NewLine
            strSql += Space(3) & "@password varchar(20)" & Environment.NewLine
            strSql += "AS" & Environment.NewLine & Environment.NewLine
            strSql += Space(3) & "SET NOCOUNT ON" & Environment.NewLine & Environment.NewLine
            strSql += Space(3) & "INSERT INTO t_users (userName, userPassword) VALUES (@userName, EncryptByKey(Key_GUID('sk_userPassword'), @password))" & Environment.NewLine & Environment.NewLine
            ' @@Identity gives the last identity value made in this session, returned through the
            ' output parameter.
            strSql += Space(3) & "set @id = @@Identity" & Environment.NewLine & Environment.NewLine
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

        Catch ex As SqlClient.SqlException
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.ErrorCode & " - " & ex.Message & Environment.NewLine & Environment.NewLine & _
                            "strSQL = '" & strSql & "'")
            cnSql.Close()
            Exit Sub
        End Try


        ' Reached only when every step succeeded; each failure path above closes the connection
        ' and exits early.
        cnSql.Close()
        Me.Cursor = Cursors.Default

        MessageBox.Show("Database created")

    End Sub


    Private Sub cmdInsertViaSQL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInsertViaSQL.Click
        Try
            ' openConnection catches its own connection errors and returns False, so a failure
            ' here ends the handler quietly after its message.
            If Not openConnection() Then Exit Sub

            ' Opens the key for this session only; the inserts below rely on it for EncryptByKey.
            strSql = "OPEN SYMMETRIC KEY sk_userPassword DECRYPTION BY PASSWORD = '" & strUserPasswordKey & "'"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

            ' Each literal plaintext is encrypted on the server and stored as varbinary; the id
            ' comes from the identity column.
            strSql = "INSERT INTO t_users (userName, userPassword) VALUES ('User1', EncryptByKey(Key_GUID('sk_userPassword'), 'User1 Password'))"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()
            strSql = "INSERT INTO t_users (userName, userPassword) VALUES ('User2', EncryptByKey(Key_GUID('sk_userPassword'), 'User2 Password'))"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()
            strSql = "INSERT INTO t_users (userName, userPassword) VALUES ('User3', EncryptByKey(Key_GUID('sk_userPassword'), 'User3 Password'))"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()
            strSql = "INSERT INTO t_users (userName, userPassword) VALUES ('User4', EncryptByKey(Key_GUID('sk_userPassword'), 'User4 Password'))"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

            ' Closing the key after the inserts means later statements on this session cannot
            ' encrypt or decrypt.
            strSql = "CLOSE SYMMETRIC KEY sk_userPassword"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

            cnSql.Close()

        Catch ex As SqlClient.SqlException
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.ErrorCode & " - " & ex.Message & Environment.NewLine & Environment.NewLine & _
                            "strSQL = '" & strSql & "'")
            cnSql.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new connection attaching the database file and assigns it to cnSql; returns True
    ''' when open, or shows the error and returns False, leaving cnSql unopened.
    ''' </summary>
    Private Function openConnection() As Boolean
        Try
            strConnection = "Data Source=.\SQLEXPRESS;" & _
                                "AttachDbFilename='" & strDataBaseFileName & "';" & _
                                "Integrated Security=True;Connect Timeout=30;User Instance=True"

            cnSql = New SqlClient.SqlConnection(strConnection)
            cnSql.Open()
            Return True

        Catch ex As SqlClient.SqlException
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.ErrorCode & " - " & ex.Message)
        End Try
        Return False
    End Function

    Private Sub cmdDisplayUserDataWithKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDisplayUserDataWithKey.Click
        If Not openConnection() Then Exit Sub

        Try
            ' The key must be open before the view is queried, otherwise the password column comes
            ' back NULL.
            strSql = "OPEN SYMMETRIC KEY sk_userPassword DECRYPTION BY PASSWORD = '" & strUserPasswordKey & "'"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

            ' Runs on this same connection, so the view's decryptbykey uses the key just opened.
            displayResultsInGrid("SELECT * FROM v_usersIdPassword")

            strSql = "CLOSE SYMMETRIC KEY sk_userPassword"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.ErrorCode & " - " & ex.Message & Environment.NewLine & Environment.NewLine & _
                            "strSQL = '" & strSql & "'")
        End Try

        ' Sits outside the Try, so the connection is closed even after a SqlException.
        cnSql.Close()
    End Sub

    Private Sub cmdInsertViaStoredProcedure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInsertViaStoredProcedure.Click
        Dim cmdSp As SqlClient.SqlCommand
        Dim prmId As SqlClient.SqlParameter
        Dim prmPassword As SqlClient.SqlParameter
        Dim prmUserName As SqlClient.SqlParameter
        Dim trn As SqlClient.SqlTransaction

        Try
            If Not openConnection() Then Exit Sub

            ' Opened before the transaction begins, so the OPEN itself is not part of it.
            strSql = "OPEN SYMMETRIC KEY sk_userPassword DECRYPTION BY PASSWORD = '" & strUserPasswordKey & "'"
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

            trn = cnSql.BeginTransaction(IsolationLevel.ReadCommitted)

            cmdSp = New SqlClient.SqlCommand
            cmdSp.Connection = cnSql
            ' A command on a connection with a pending local transaction must be given that
            ' transaction, or ADO.NET refuses to execute it.
            cmdSp.Transaction = trn
            cmdSp.CommandType = CommandType.StoredProcedure
            cmdSp.CommandText = "sp_addUsersRecord"

            ' Specify the parameters required for Sp. execution
            ' 1. Output parameter
            prmId = New SqlClient.SqlParameter
            With prmId
                ' After ExecuteNonQuery, prmId.Value holds the id the procedure assigned.
                .Direction = ParameterDirection.Output
                .ParameterName = "@id"
                .SqlDbType = SqlDbType.Int
            End With
            cmdSp.Parameters.Add(prmId)

            ' 2. Input parameter for User Name
            prmUserName = New SqlClient.SqlParameter
            With prmUserName
                .Direction = ParameterDirection.Input
                .ParameterName = "@userName"
                .SqlDbType = SqlDbType.VarChar
                .Value = "SP User"
            End With
            cmdSp.Parameters.Add(prmUserName)

            ' 3. Input parameter for Password
            prmPassword = New SqlClient.SqlParameter
            With prmPassword
                .Direction = ParameterDirection.Input
                .ParameterName = "@password"
                .SqlDbType = SqlDbType.VarChar
                .Value = "SP Password1"
            End With
            cmdSp.Parameters.Add(prmPassword)

            cmdSp.ExecuteNonQuery()
            ' If anything throws before this, closing the connection in the Catch rolls the
            ' pending transaction back.
            trn.Commit()

            cmdSp.Dispose()

            strSql = "CLOSE SYMMETRIC KEY sk_userPassword"
            ' Runs after Commit, so this command needs no transaction.
            cmd = New SqlClient.SqlCommand(strSql, cnSql)
            cmd.ExecuteNonQuery()

            cnSql.Close()

        Catch ex As SqlClient.SqlException
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.ErrorCode & " - " & ex.Message & Environment.NewLine & Environment.NewLine & _
                            "strSQL = '" & strSql & "'")
            cnSql.Close()

        End Try
    End Sub

    Private Sub cmdDisplayUserDataWithOutKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDisplayUserDataWithOutKey.Click
        If Not openConnection() Then Exit Sub
        ' No key is opened first, so decryptbykey yields NULL for every userPassword while id and
        ' userName still display.
        displayResultsInGrid("SELECT * FROM v_usersIdPassword")
        cnSql.Close()
    End Sub
End Class
