Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports UD = UnifiedDirectory.UnifiedDirectory

' The SQL Server stand-in, started once in this process with src/Schema.sql.
Public Module Database
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Private ReadOnly Server As New SqlServer.Server(0, Path.Combine(Root, "src/Schema.sql"))
    Public ReadOnly ConnectionString As String = "Data Source=127.0.0.1," & Server.Port & ";Initial Catalog=Phonebook;User ID=sa;Password=sa"

    Public Sub Run(ByVal Sql As String)
        Using C As New SqlConnection(ConnectionString)
            C.Open()
            Using CM As New SqlCommand(Sql, C)
                CM.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module

Public Class SqlTests
    <Fact>
    Public Sub ConnectDisconnectAndConnectAgain()
        Dim S As New UD.SQL(ConnectionString)
        Assert.True(S.Connect())
        Assert.Equal(ConnectionState.Open, S.getConnection.State)
        S.Disconnect()
        Assert.Null(S.getConnection)
        Assert.True(S.Connect())
        S.Disconnect()
        Assert.Equal("none", S("UD_NOT_SET", "none"))
        Assert.Equal(ConnectionState.Open, S.getConnection.State)
    End Sub

    <Fact>
    Public Sub SystemConfigValueIsInsertedUpdatedAndRead()
        Dim S As New UD.SQL(ConnectionString)
        Assert.Equal("default", S("UD_TEST_VALUE", "default"))
        S("UD_TEST_VALUE") = "first"
        Assert.Equal("first", S("UD_TEST_VALUE", "default"))
        S("UD_TEST_VALUE") = "it's second"
        S = New UD.SQL(ConnectionString)
        Assert.Equal("it's second", S("UD_TEST_VALUE"))
    End Sub

    <Fact>
    Public Sub TypedSettingsAreKeptInSystemConfig()
        Run("DELETE FROM EM_T_SYSTEMCONFIG WHERE Name LIKE 'UD_%' OR Name = 'OM_COLLEAGUE_TREE'")
        Dim S As New UD.SQL(ConnectionString)
        Assert.Equal("$$Title$$,$$Department$$", S.DepartmentFieldFormat)
        Assert.False(S.ShowDepartmentTree)
        Assert.True(S.useClick2Call)
        S("OM_COLLEAGUE_TREE") = "Title"
        Assert.Equal("Title", S.DepartmentTreeFields)
        S.DetailsPageName = "Person.aspx"
        S.DetailsPageDirectoryPathShow = "False"
        S.DepartmentTreeSource = "AD"
        S.DepartmentTreeFields = "Department,Title"
        S.ShowDepartmentTree = True
        S.ShowActivitiesOnDetail = False
        S.useClick2Call = False
        S.ShowDirectNumber = False
        S.DepartmentFieldFormat = "$$Department$$"
        S = New UD.SQL(ConnectionString)
        Assert.Equal("Person.aspx", S.DetailsPageName)
        Assert.Equal("False", S.DetailsPageDirectoryPathShow)
        Assert.Equal("AD", S.DepartmentTreeSource)
        Assert.Equal("Department,Title", S.DepartmentTreeFields)
        Assert.True(S.ShowDepartmentTree)
        Assert.False(S.ShowActivitiesOnDetail)
        Assert.False(S.useClick2Call)
        Assert.False(S.ShowDirectNumber)
        Assert.Equal("$$Department$$", S.DepartmentFieldFormat)
    End Sub

    <Fact>
    Public Sub ADFieldTableIsCreatedAndAskedForNone()
        Dim S As New UD.SQL(ConnectionString)
        S.UpdateDatabase()
        Run("INSERT INTO EM_T_USERS_ADFIELDS (UniqueID, Name, FieldValue, Instance) VALUES (1, 'department', '(None)', 1), (2, 'title', 'Manager', 2)")
        Assert.True(S.LoadADFieldData(1))
        Assert.False(S.LoadADFieldData(2))
    End Sub

    <Fact>
    Public Sub DepartmentTreeFromUserColumns()
        Run("DELETE FROM EM_T_USERS")
        Run("INSERT INTO EM_T_USERS (Name, Phone, Department, Title) VALUES ('Ann', '100', 'Sales', 'Manager'), ('Bob', '101', 'Sales', 'Clerk'), ('Cid', '102', 'IT', 'Clerk'), ('Eve', '103', 'R&D', 'Engineer')")
        Dim S As New UD.SQL(ConnectionString)
        S.DepartmentTreeSource = "SQL"
        Dim Tree As UD.SQL.DirectoryTree = S.GetDepartmentTreeData("Department,Title")
        Assert.Equal({"IT", "R&D", "Sales"}, Tree.Nodes.Select(Function(N) N.Value))
        Assert.Equal("[Department]='R&D'", UD.ConvertURLQuerytoSQL(Tree.Nodes(1).Parameters()))
        Dim Sales As UD.SQL.DirectoryTree = Tree.Nodes(2)
        Assert.Equal({"Clerk", "Manager"}, Sales.Nodes.Select(Function(N) N.Value))
        Dim Clerk As UD.SQL.DirectoryTree = Sales.Nodes(0)
        Assert.Equal("?Department=Sales&Title=Clerk", Clerk.Parameters())
        Dim Filter As String = UD.ConvertURLQuerytoSQL(Clerk.Parameters())
        Assert.Equal(Clerk.Parameters(UD.SQL.DirectoryTree.ParameterType.SQL), Filter)
        Using CM As New SqlCommand("SELECT Name FROM EM_T_USERS WHERE " & Filter, S.getConnection)
            Assert.Equal("Bob", CM.ExecuteScalar())
        End Using
    End Sub

    <Fact>
    Public Sub DepartmentTreeFromDirectoryBranches()
        Run("DELETE FROM EM_T_DIRECTORY_TREE")
        Run("INSERT INTO EM_T_DIRECTORY_TREE (BranchName, Priority) VALUES ('Europe,Sales', 2), ('Asia', 3), ('Europe,IT', 1)")
        Dim S As New UD.SQL(ConnectionString)
        S.DepartmentTreeSource = "AD"
        Dim Tree As UD.SQL.DirectoryTree = S.GetDepartmentTreeData("")
        Assert.Equal({"Europe", "Asia"}, Tree.Nodes.Select(Function(N) N.Value))
        Assert.Equal({"IT", "Sales"}, Tree.Nodes(0).Nodes.Select(Function(N) N.Value))
        Assert.Equal("Europe,Sales", Tree.Nodes(0).Nodes(1).Parameters(UD.SQL.DirectoryTree.ParameterType.SQL))
    End Sub

    <Fact>
    Public Sub WithoutAServerSettingsGiveTheirDefaults()
        Dim L As New TcpListener(IPAddress.Loopback, 0)
        L.Start()
        Dim Port As Integer = CType(L.LocalEndpoint, IPEndPoint).Port
        L.Stop()
        Dim S As New UD.SQL("Data Source=127.0.0.1," & Port & ";User ID=sa;Password=sa")
        Assert.Equal("fallback", S("UD_TEST_VALUE", "fallback"))
        Assert.Equal("Details.aspx", S.DetailsPageName)
        Assert.Null(S.GetDepartmentTreeData("Department"))
    End Sub
End Class
