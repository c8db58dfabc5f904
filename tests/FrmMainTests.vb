' Drives the real frmMain against the SQL Server Express stand-in (run through stubs/serve), as a user clicks it.
Public Class FrmMainTests
    Implements IDisposable

    ReadOnly form As New symmetricKey.frmMain

    ' Each test starts as the program does, with no pooled connection and no failed one.
    Sub New()
        SqlClient.SqlConnection.ClearAllPools()
        form.Show()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    ' Clicks a button and gives the texts of the message boxes it showed, closing each from a timer.
    Function Click(button As String) As List(Of String)
        Dim shown As New List(Of String)
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(o) o IsNot form).ToList()
                                        Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                        shown.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                                        f.Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            CType(form.Controls(button), Button).PerformClick()
        Finally
            closer.Stop()
        End Try
        Return shown
    End Function

    ' The grid's rows as id|userName|userPassword, NULL for a NULL.
    Function Grid() As List(Of String)
        Dim dgv = CType(form.Controls("dgv"), DataGridView)
        Return (From r As DataGridViewRow In dgv.Rows
                Select String.Join("|", From c As DataGridViewCell In r.Cells Select If(c.Value Is DBNull.Value, "NULL", CStr(c.Value)))).ToList()
    End Function

    Sub CreateDatabase()
        Assert.Equal({"Database created"}, Click("cmdCreateDatabase"))
    End Sub

    Shared ReadOnly Users As String() = {"0|User1|User1 Password", "1|User2|User2 Password", "2|User3|User3 Password", "3|User4|User4 Password"}

    <Fact>
    Sub CreateDatabaseMakesAnEmptyTable()
        CreateDatabase()
        Assert.Empty(Click("cmdDisplayUserDataWithOutKey"))
        Assert.Empty(Grid())
    End Sub

    <Fact>
    Sub InsertViaSqlStoresFourEncryptedUsers()
        CreateDatabase()
        Assert.Empty(Click("cmdInsertViaSQL"))
        Click("cmdDisplayUserDataWithKey")
        Assert.Equal(Users, Grid())
    End Sub

    <Fact>
    Sub InsertViaStoredProcedureStoresSpUser()
        CreateDatabase()
        Assert.Empty(Click("cmdInsertViaStoredProcedure"))
        Click("cmdDisplayUserDataWithKey")
        Assert.Equal({"0|SP User|SP Password1"}, Grid())
    End Sub

    <Fact>
    Sub DisplayWithKeyShowsPasswordsInClear()
        CreateDatabase()
        Click("cmdInsertViaSQL")
        Click("cmdInsertViaStoredProcedure")
        Assert.Empty(Click("cmdDisplayUserDataWithKey"))
        Assert.Equal(Users.Concat({"4|SP User|SP Password1"}), Grid())
    End Sub

    <Fact>
    Sub DisplayWithoutKeyShowsNullPasswords()
        CreateDatabase()
        Click("cmdInsertViaSQL")
        Click("cmdInsertViaStoredProcedure")
        Assert.Empty(Click("cmdDisplayUserDataWithOutKey"))
        Assert.Equal({"0|User1|NULL", "1|User2|NULL", "2|User3|NULL", "3|User4|NULL", "4|SP User|NULL"}, Grid())
    End Sub

    <Fact>
    Sub CreateDatabaseAgainStartsFromAnEmptyTable()
        CreateDatabase()
        Click("cmdInsertViaSQL")
        CreateDatabase()
        Click("cmdDisplayUserDataWithKey")
        Assert.Empty(Grid())
        Click("cmdInsertViaSQL")
        Click("cmdDisplayUserDataWithKey")
        Assert.Equal(Users, Grid())
    End Sub

    ' Runs a statement on master, beside the form.
    Shared Sub OnMaster(sql As String)
        Using master As New SqlClient.SqlConnection("Data Source=.\SQLEXPRESS;Integrated Security=True;User Instance=True")
            master.Open()
            Call New SqlClient.SqlCommand(sql, master).ExecuteNonQuery()
        End Using
    End Sub

    Const DropDatabase = "IF EXISTS (SELECT name FROM master..sysdatabases WHERE name = 'symmetricKeyTest') DROP DATABASE symmetricKeyTest"

    <Fact>
    Sub ButtonsBeforeTheDatabaseExistsShowTheServersError()
        OnMaster(DropDatabase)
        For Each button In {"cmdInsertViaSQL", "cmdInsertViaStoredProcedure", "cmdDisplayUserDataWithKey", "cmdDisplayUserDataWithOutKey"}
            Assert.StartsWith("-2146232060 - An attempt to attach an auto-named database for file c:\Code Files\symmetricKey\symmetricKeyTest.mdf failed.", Click(button).Single())
        Next
    End Sub

    <Fact>
    Sub DisplayWithKeyWithoutTheKeyShowsTheServersErrorAndClosesTheConnection()
        OnMaster(DropDatabase)
        OnMaster("CREATE DATABASE symmetricKeyTest ON (NAME = symmetricKeyTest, FILENAME = 'c:\Code Files\symmetricKey\symmetricKeyTest.mdf')")
        Assert.StartsWith("-2146232060 - Cannot find the symmetric key 'sk_userPassword'", Click("cmdDisplayUserDataWithKey").Single())
        Dim cnSql = GetType(symmetricKey.frmMain).GetField("cnSql", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.Equal(ConnectionState.Closed, CType(cnSql.GetValue(form), SqlClient.SqlConnection).State)
    End Sub
End Class
