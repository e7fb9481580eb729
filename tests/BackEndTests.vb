' Swaps the tables that the tests write to for empty copies, and brings the rows that were there
' back when the tests are done.
Public Class KeptTables
    Implements IDisposable

    ''' <summary>
    ''' Both the class fixture and each test's Dispose walk this list, so every table a test inserts
    ''' into must appear here or its rows will outlive the test.
    ''' </summary>
    Public Shared ReadOnly Tables As String() = {"company", "memmast", "memdetl", "menumast"}

    ''' <summary>
    ''' xUnit builds this fixture once, before the first test of BackEndTests; "create table ...
    ''' like" copies the kept table's columns and keys but none of its rows, so tests run against
    ''' empty tables of the same shape.
    ''' </summary>
    Public Sub New()
        Dim data As New myDataClass
        For Each table In Tables
            data.Data_Process("rename table " & table & " to " & table & "_kept")
            data.Data_Process("create table " & table & " like " & table & "_kept")
        Next
    End Sub

    ''' <summary>
    ''' The emptied copy is dropped first because the rename back needs its name to be free; the
    ''' kept rows then return under the original name.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim data As New myDataClass
        For Each table In Tables
            data.Data_Process("drop table " & table)
            data.Data_Process("rename table " & table & "_kept to " & table)
        Next
    End Sub

End Class

' Each test starts from empty tables and empties them again when it ends.
Public Class BackEndTests
    Implements IClassFixture(Of KeptTables), IDisposable

    ''' <summary>
    ''' xUnit makes a new BackEndTests for each test, so each test gets its own myDataClass.
    ''' </summary>
    Private ReadOnly data As New myDataClass

    ''' <summary>
    ''' Data_Process reports success as 0, so any failed insert stops the test here instead of
    ''' letting it assert against missing rows.
    ''' </summary>
    Private Sub Insert(ByVal ParamArray sql As String())
        For Each statement In sql
            Assert.Equal(0, data.Data_Process(statement))
        Next
    End Sub

    ''' <summary>
    ''' Runs after every test: deleting rows rather than dropping keeps the empty tables for the
    ''' next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each table In KeptTables.Tables
            data.Data_Process("delete from " & table)
        Next
    End Sub

    <Fact>
    Public Sub SettingsGiveUnopenedConnections()
        Dim custom = data.MyCustomCon()
        ' Each setting is passed through MySqlConnection so it is compared in the same form that
        ' an opened-from-settings connection reports.
        Dim setting = Function(name As String) New MySqlConnection(ConfigurationManager.ConnectionStrings(name).ToString).ConnectionString
        Assert.Equal(setting("DB"), data.db.ConnectionString)
        Assert.Equal(setting("DBNew"), data.dbnew.ConnectionString)
        Assert.Equal(data.db.ConnectionString, custom.ConnectionString)
        Assert.NotSame(data.db, custom)
        Assert.Equal(ConnectionState.Closed, custom.State)
        Assert.Equal(ConnectionState.Closed, data.db.State)
        ' Opening and closing shows the custom connection can actually reach the server.
        custom.Open()
        custom.Close()
    End Sub

    <Fact>
    Public Sub DataProcessGivesZeroOrTheErrorNumber()
        Assert.Equal(0, data.Data_Process("insert into company (CompCode) values ('0001')"))
        Assert.Equal("0001", data.Return_Scalar("select CompCode from company"))
        ' A failing statement gives a nonzero error number rather than throwing.
        Assert.NotEqual(0, data.Data_Process("insert into nosuchtable values (1)"))
        ' The shared connection is left closed after the call, even after the failure.
        Assert.Equal(ConnectionState.Closed, data.db.State)
    End Sub

    <Fact>
    Public Sub QueryReadersGiveTheRows()
        Insert("insert into company (CompCode, CompName) values ('0001', 'Alpha'), ('0002', 'Beta')")
        Dim sql = "select CompCode, CompName from company order by CompCode"
        Dim table = data.DataTable_Populate(sql)
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal("Beta", table.Rows(1)("CompName"))
        Assert.Equal(2, data.DataSet_Populate(sql, "Firms").Tables("Firms").Rows.Count)
        Assert.Equal("0002", data.Combo_Populate_Data(sql)(1)("CompCode"))
        Assert.Equal("Beta", data.Return_Scalar("select CompName from company where CompCode = '0002'"))
        ' A query with no row gives an empty string, not Nothing.
        Assert.Equal("", data.Return_Scalar("select CompName from company where CompCode = '0009'"))
    End Sub

    <Fact>
    Public Sub CodeAndSerialGoOnFromTheMaximum()
        Dim maxSql = "select max(CompCode) from company"
        ' With no rows the maximum is null and the next code starts at 1, padded by the "0000"
        ' format to "0001".
        Assert.Equal("0001", data.Max_Code_Gen(maxSql, "company", "0000"))
        Insert("insert into company (CompCode) values ('0041')")
        ' Worked case: the maximum '0041' becomes 41, plus one is 42, formatted as "0042".
        Assert.Equal("0042", data.Max_Code_Gen(maxSql, "company", "0000"))
        Assert.Equal(42, data.Max_Serial_Gen(maxSql))
        ' A failing query gives an empty code, while Max_Serial_Gen below falls back to 1.
        Assert.Equal("", data.Max_Code_Gen(maxSql, "nosuchtable", "0000"))
        Assert.Equal(1, data.Max_Serial_Gen("select max(x) from nosuchtable"))
    End Sub

    <Fact>
    Public Sub TableAndDuplicateChecks()
        Assert.True(data.CheckTableExist("company"))
        Assert.False(data.CheckTableExist("nosuchtable"))
        Assert.Equal(0, data.DuplicateChecking("select * from company where CompCode = '0001'"))
        Insert("insert into company (CompCode) values ('0001')")
        Assert.Equal(1, data.DuplicateChecking("select * from company where CompCode = '0001'"))
        ' A failing query counts as no duplicate.
        Assert.Equal(0, data.DuplicateChecking("select * from nosuchtable"))
    End Sub

    <Fact>
    Public Sub IPAddressHasNoDots()
        ' Compares with the first address the host name resolves to, with its dots removed.
        Dim address = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList(0).ToString()
        Assert.Equal(address.Replace(".", ""), data.GetIPAddress())
    End Sub

    <Fact>
    Public Sub MenuListFollowsTheLogin()
        Assert.Equal("<li><a href='login.aspx'>Admin Login</a></li>", data.DynamicMenuList(False))
        Assert.Equal("<li><a href='subjects.aspx'>Subject Entry</a></li>" &
                     "<li><a href='resultentry.aspx'>Result Entry</a></li>" &
                     "<li><a href='changepwd.aspx'>Change Password</a></li>" &
                     "<li><a href='createuser.aspx'>Create User</a></li>" &
                     "<li><a href='Logout.aspx'>Logout</a></li>", data.DynamicMenuList(True))
    End Sub

    <Fact>
    Public Sub CompanyDetailsFromTheFirstRow()
        ' Position 0 of the details array is skipped; with an empty company table positions 1 to 4
        ' are empty strings.
        Assert.Equal({"", "", "", ""}, New Company().CompDtls().Skip(1).Take(4))
        Insert("insert into company values ('0001', 'Acme', '12 High St', '555-0100')")
        Dim details = New Company().CompDtls()
        Assert.Equal({"0001", "Acme", "12 High St", "555-0100"}, details.Skip(1).Take(4))
        ' The array keeps 15 slots even though only four columns are filled here.
        Assert.Equal(15, details.Length)
    End Sub

    <Fact>
    Public Sub MenuTreeNestsBelowTheParentCode()
        ' Rows with an empty parent code become roots; '11' names '10' as its parent, so it nests
        ' under Masters.
        Insert("insert into menumast values ('10', '', 'Masters', ''), ('11', '10', 'Subjects', 'subjects.aspx'), ('20', '', 'Results', 'results.aspx')")
        Dim tree As New TreeView
        ' This node must be gone afterwards, showing Tree_Populate clears the tree before filling
        ' it.
        tree.Nodes.Add(New TreeNode("old"))
        Call New MyTreeClass().Tree_Populate(tree, "")
        Assert.Equal({"Masters", "Results"}, tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Dim child = tree.Nodes(0).ChildNodes(0)
        Assert.Equal({"Subjects", "11", "subjects.aspx"}, {child.Text, child.Value, child.NavigateUrl})
        Assert.Equal({"20", "results.aspx"}, {tree.Nodes(1).Value, tree.Nodes(1).NavigateUrl})
    End Sub

    <Fact>
    Public Sub MemberTreeFollowsTheUserType()
        ' The third memmast column names the member above; memdetl links only M2 to M1.
        Insert("insert into memmast values ('M1', 'Asha', 'M1'), ('M2', 'Bina', 'M1'), ('M3', 'Chand', 'M2'), ('M4', 'Dev', 'M1')",
               "insert into memdetl values ('M2', 'M1')")
        Dim tree As New TreeView
        Dim trees As New MyTreeClass
        ' User type "051" walks memmast: M2 and M4 sit directly below M1, and M3 nests under M2.
        trees.Tree_Populate_Agent(tree, "M1", "051")
        Assert.Equal({"Bina  ( M2 )", "Dev  ( M4 )"}, tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal("Chand  ( M3 )", tree.Nodes(0).ChildNodes(0).Text)
        Assert.Equal("M3", tree.Nodes(0).ChildNodes(0).Value)
        ' With "001" the same tree is refilled, not appended to, from memdetl alone, so only M2
        ' appears and it gets no children.
        trees.Tree_Populate_Agent(tree, "M1", "001")
        Assert.Equal(1, tree.Nodes.Count)
        Assert.Equal("M2", tree.Nodes(0).Value)
        Assert.Equal(0, tree.Nodes(0).ChildNodes.Count)
    End Sub

End Class
