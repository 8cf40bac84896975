Imports GarlaRen
Imports ISH.PlugInLib
Imports TORTERIO.XMLStructure
Imports Xunit

''' <summary>
''' Each test replaces the shared active project and the thread principal through Host.Load or
''' Host.Create.
''' </summary>
Public Class LoadingTests

    <Fact>
    Public Sub LoadsTheUserMatchedByPatternWithRightsAndRecordsTheLogin()
        Load(Rows)
        Assert.Empty(Boxes)
        Assert.True(DRARALIOSecurityProvider.ProviderInstance.IsInitialized)
        Dim user = DRARALIOSecurityProvider.CurrentUser
        ' User keeps the stored pattern '%ALICE', not the principal name DOM\alice that it
        ' matched.
        Assert.Equal({1, "Alice", "%ALICE"}, {user.ID, user.Name, user.User})
        Assert.Equal(2, DRARALIOSecurityProvider.GetSecurityPolicies("Zeichnen").Count)
        ' Zeichnen, Drucken and Planen have a policy in 12-345, which both groups see. In 67-890,
        ' which only group 2 sees, Planen drops out because its one policy belongs to group 1, so
        ' 3 + 2 = 5.
        Assert.Equal(5, DRARALIOSecurityProvider.SecPolicesProjectDependend.Count)
        ' Loading stamps the user's LastLogin.
        Assert.NotEqual("", Query("SELECT LastLogin FROM ixUser").Rows(0)(0).ToString)
        Dim trace = Query("SELECT UserID, Action FROM ixTrace").Rows
        ' Loading also writes one trace row, with UserID 1 and Action Login.
        Assert.Equal({"1", "Login"}, {trace(0)(0).ToString, trace(0)(1).ToString})
    End Sub

    <Fact>
    Public Sub HandsTheProviderToThePlugInManager()
        Dim manager As New PlugInManager
        Load(Rows).PlugInManager = manager
        Assert.Same(DRARALIOSecurityProvider.ProviderInstance, manager.SecurityProvider)
    End Sub

    <Theory>
    <InlineData("no project")>
    <InlineData("other source")>
    <InlineData("no connection")>
    <InlineData("unknown user")>
    <InlineData("no group")>
    <InlineData("load error")>
    Public Sub ReportsAFailureAndLeavesNoRights(ByVal failure As String)
        ' Each case takes away one thing the load depends on: the active project, the source name,
        ' an openable file, a user row for the principal, a group for that user, or the ixUser
        ' table.
        Select Case failure
            Case "no project"
                XMLProject.ActiveProject = Nothing
                Create("DOM\alice")
            Case "other source"
                Load(Rows, source:="Andere")
            Case "no connection"
                XMLProject.ActiveProject = New XMLProject(New TORTERIODataSource("DRARALIO_SQLServer", "/nonexistent/security.db"))
                Create("DOM\alice")
            Case "unknown user"
                Load(Rows, user:="DOM\bob")
            Case "no group"
                Load(Rows & "DELETE FROM ixUserGroup;")
            Case "load error"
                Load("DROP TABLE ixUser;")
        End Select
        ' Every failure shows a box titled Sicherheit and leaves an empty policy set rather than
        ' Nothing.
        Assert.Contains("Sicherheit", Boxes)
        Assert.False(DRARALIOSecurityProvider.ProviderInstance.IsInitialized)
        Assert.Empty(DRARALIOSecurityProvider.GetSecurityPolicies("Zeichnen"))
    End Sub

    <Fact>
    Public Sub KeepsTheFirstOfADuplicateGroupRow()
        Load(Rows & "INSERT INTO ixUserGroup VALUES (1, 1);")
        ' The duplicate row brings up one box with an empty title, yet the load still succeeds and
        ' no policy is counted twice.
        Assert.Equal({""}, Boxes)
        Assert.True(DRARALIOSecurityProvider.ProviderInstance.IsInitialized)
        Assert.Equal(2, DRARALIOSecurityProvider.GetSecurityPolicies("Zeichnen").Count)
    End Sub

    <Fact>
    Public Sub GivesAProjectToGroupThreeAfterGroupThirteen()
        Load("INSERT INTO ixUser (ID, [User]) VALUES (1, '%ALICE');
INSERT INTO ixGroup VALUES (13, 'G13', ''), (3, 'G3', '');
INSERT INTO ixUserGroup VALUES (1, 13), (1, 3);
INSERT INTO ixGroupProject VALUES ('12-345', 13), ('12-345', 3);
INSERT INTO ixSecPolicy VALUES (1, 3, 'Zeichnen', 1, 1, 1, '');")
        ' The list for 12-345 reads "13,3," and splits into "13", "3" and "". Group 3's policy is
        ' found by an exact match, so Id 1 comes back.
        Assert.Equal(1, DRARALIOSecurityProvider.GetInheritedSecPolicyProjectDependend("Zeichnen", "12-345").Id)
    End Sub

End Class
