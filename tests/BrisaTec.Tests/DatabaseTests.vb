Imports System.Data
Imports System.Reflection
Imports BrisaTec.DBs
Imports Xunit

''' <summary>
''' The database layer on the local stand-in server, through DataBaseManager's own calls:
''' the online probe, tables loaded with their keys, new IDs, foreign keys and rolled-back writes.
''' </summary>
<Collection("Database")>
Public Class DatabaseTests

    ''' <summary>
    ''' Calls DataBaseManager directly with the configured connection string. load fills a fresh
    ''' DataSet through DBtoDataSet and returns the table named T, and callFriend reaches the Friend
    ''' shared methods by reflection. Each write test checks its result by reading the rows back
    ''' with load, so the insert and rollback checks rely on DBtoDataSet seeing committed data.
    ''' Inserted rows are named with UniqueName so that runs do not find each other's rows.
    ''' </summary>
    Private Const RNS As String = DatabaseFixture.RootNameSpace
    Private Const CS As String = DatabaseFixture.ConnectionString

    ''' <summary>
    ''' addKeyToSchema defaults to True, which gives the table its primary key; passing False loads
    ''' the same table without one.
    ''' </summary>
    Private Shared Function load(sql As String, Optional addKeyToSchema As Boolean = True) As DataTable
        Dim ds As New DataSet()
        DataBaseManager.DBtoDataSet(sql, "T", RNS, CS, ds, addKeyToSchema)
        Return ds.Tables("T")
    End Function

    ''' <summary>DataBaseManager's Friend ExecuteCommandAndReturnID and ExecuteSQLCommand.</summary>
    Private Shared Function callFriend(name As String, ParamArray arguments As Object()) As Object
        ' Looks the method up among non-public shared members and invokes it without an instance.
        ' A wrong name makes GetMethod return Nothing, so the Invoke call fails with a
        ' NullReferenceException.
        Return GetType(DataBaseManager).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, arguments)
    End Function

    <Fact>
    Public Sub IsDataBaseOnline_TrueForTheConfiguredServer_FalseForAWrongHost()
        Assert.True(DataBaseManager.IsDataBaseOnline(CS))
        ' A host that cannot be resolved has to make the probe return False rather than throw.
        Assert.False(DataBaseManager.IsDataBaseOnline("Data Source=nosuchhost.invalid;Initial Catalog=BrisaTec;Integrated Security=True"))
    End Sub

    <Fact>
    Public Sub DBtoDataSet_LoadsTheTableWithItsPrimaryKey()
        Dim states As DataTable = load("SELECT * FROM dbo.State")
        Assert.Equal({"StateID"}, states.PrimaryKey.Select(Function(c) c.ColumnName))
        Assert.True(states.Columns("StateID").AutoIncrement)
        ' Single fails unless exactly one open Request state exists, and Rows.Find works only
        ' because the primary key was loaded.
        Dim open As DataRow = states.Select("StateGroup = 'Request' AND StateText = 'Open'").Single()
        Assert.Same(open, states.Rows.Find(open("StateID")))
        Assert.Empty(load("SELECT * FROM dbo.State", False).PrimaryKey)
    End Sub

    <Fact>
    Public Sub DBtoDataSet_MissingTable_ReachesTheCaller()
        ' The error reaches the caller as a plain Exception whose message starts with the
        ' namespace text.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() load("SELECT * FROM dbo.NoSuchTable"))
        Assert.StartsWith("Table not available in " & RNS, ex.Message)
    End Sub

    <Fact>
    Public Sub ExecuteCommandAndReturnID_OfAnInsert_ReturnsTheNewRowsID()
        Dim name As String = DatabaseFixture.UniqueName("h1id")
        ' The apostrophe and the line break check that GetTextNullString quotes the text so it
        ' comes back unchanged.
        Dim text As String = "it's" & vbCrLf & "two lines"
        Dim id As Integer = callFriend("ExecuteCommandAndReturnID", "INSERT INTO [dbo].Sysopt (Description, Value) VALUES (" &
                                      DataBaseManager.GetTextNullString(name) & ", " & DataBaseManager.GetTextNullString(text) & "); ", CS)
        ' The ID returned by the insert must find exactly one row.
        Dim row As DataRow = load("SELECT * FROM dbo.Sysopt WHERE SysOptID = " & id).Rows.Cast(Of DataRow).Single()
        Assert.Equal(name, row("Description").ToString())
        Assert.Equal(text, row("Value").ToString())
    End Sub

    <Fact>
    Public Sub ExecuteSQLCommand_FailingStatement_RollsBackTheWholeCommand()
        Dim name As String = DatabaseFixture.UniqueName("h1tx")
        Dim insert As String = "INSERT INTO dbo.Sysopt (Description) VALUES ('" & name & "')"
        Dim written As String = "SELECT * FROM dbo.Sysopt WHERE Description = '" & name & "'"
        ' A good insert and a failing one run in a single command. The False result and the
        ' missing row show that the good insert was undone along with the failing one.
        Assert.False(CBool(callFriend("ExecuteSQLCommand", insert & "; INSERT INTO dbo.NoSuchTable VALUES (1)", CS, False)))
        Assert.Empty(load(written).Rows)
        ' The same insert on its own succeeds, so the earlier absence came from the rollback, not
        ' from the insert itself.
        Assert.True(CBool(callFriend("ExecuteSQLCommand", insert, CS, False)))
        Assert.Single(load(written).Rows)
    End Sub

    <Fact>
    Public Sub GetConstraints_ListsEachForeignKeyWithItsReferencedColumn()
        Dim requestUser As DataRow = DataBaseManager.getConstraints(CS).Select("FK_TABLE_NAME = 'Request' AND FK_COLUMN_NAME = 'UsersID'").Single()
        Assert.Equal("FK_Request_UsersID", requestUser("FK_CONSTRAINT_NAME").ToString())
        Assert.Equal("Users", requestUser("PK_TABLE_NAME").ToString(), ignoreCase:=True)
        Assert.Equal("UsersID", requestUser("PK_COLUMN_NAME").ToString())
    End Sub

    ''' <summary>getRowsByFilter without a namespace returns the requested page.</summary>
    <Fact>
    Public Sub GetRowsByFilter_WithoutNamespace_ReturnsTheRequestedPage()
        Assert.True(DataBaseManager.getRowsByFilter("State", "StateGroup = 'Request'").Rows.Count > 2)
        ' The three extra arguments cut the result down to two rows, fewer than the unrestricted
        ' call returns.
        Assert.Equal(2, DataBaseManager.getRowsByFilter("State", "StateGroup = 'Request'", "", 1, 2).Rows.Count)
    End Sub

End Class
