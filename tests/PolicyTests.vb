Imports GarlaRen
Imports ISH.XMLStructure.XMLDocument
Imports Xunit

Public Class PolicyTests

    <Fact>
    Public Sub GlobalPoliciesAndTheLowestLevelWins()
        Load(Rows)
        ' Zeichnen has policy 1 (group 1, level 1) and policy 2 (group 2, level 2), keyed in load
        ' order.
        Assert.Equal({1, 2}, DRARALIOSecurityProvider.GetSecurityPolicies("Zeichnen").Keys)
        ' Level 1 beats level 2, so policy 1 wins.
        Assert.Equal(1, DRARALIOSecurityProvider.GetInheritedSecPolicy("Zeichnen").Id)
        Assert.Empty(DRARALIOSecurityProvider.GetSecurityPolicies("Unbekannt"))
        ' An empty set gives Nothing, because the lowest-level search starts from Nothing.
        Assert.Null(DRARALIOSecurityProvider.ProviderInstance.GetInheritedSecPolicy("Unbekannt"))
    End Sub

    <Fact>
    Public Sub ProjectPoliciesLeaveOutGroupsWithoutTheProjectsRight()
        Load(Rows)
        ' Only group 2 sees 67-890, so only its policy passes.
        Assert.Equal({2}, DRARALIOSecurityProvider.GetSecurityPoliciesProjectDependend("Zeichnen", "67-890").Keys)
        Assert.Empty(DRARALIOSecurityProvider.GetSecurityPoliciesProjectDependend("Zeichnen", "99-999"))
    End Sub

    <Fact>
    Public Sub ProjectPoliciesOfTheOpenDocumentOrDenyAll()
        Load(Rows)
        ' A document path ending in 12_345.xml yields the policies of project 12-345, which both
        ' groups see.
        XMLDoc.CurrentXMLDoc = New XMLDoc With {.XMLPath = "/projekte/12_345.xml"}
        Try
            Assert.Equal({1, 2}, DRARALIOSecurityProvider.GetSecurityPoliciesProjectDependend("Zeichnen").Keys)
        Finally
            ' CurrentXMLDoc is shared, so it is reset even when the assertion throws; otherwise it
            ' would carry into later tests.
            XMLDoc.CurrentXMLDoc = Nothing
        End Try
        ' With no document open, a single policy under key 0 comes back that denies both reading
        ' and writing at level 9999.
        Dim deny = DRARALIOSecurityProvider.GetSecurityPoliciesProjectDependend("Zeichnen").Single()
        Assert.Equal(0, deny.Key)
        Assert.Equal({False, False}, {deny.Value.AllowRead, deny.Value.AllowWrite})
        Assert.Equal(9999, deny.Value.GroupLevel)
    End Sub

    <Fact>
    Public Sub InheritedProjectPolicyOfOneSeveralOrAllProjects()
        Load(Rows)
        ' 67-890 alone gives group 2's policy. Adding 12-345 brings in policy 1 at level 1, and
        ' with all projects the result is also 1.
        Assert.Equal(2, DRARALIOSecurityProvider.GetInheritedSecPolicyProjectDependend("Zeichnen", "67-890").Id)
        Assert.Equal(1, DRARALIOSecurityProvider.GetInheritedSecPolicyProjectDependend("Zeichnen", {"67-890", "12-345"}).Id)
        Assert.Equal(1, DRARALIOSecurityProvider.GetInheritedSecPolicyProjectDependend("Zeichnen").Id)
        ' Planen's only policy belongs to group 1, which does not see 67-890, so the result is
        ' Nothing.
        Assert.Null(DRARALIOSecurityProvider.ProviderInstance.GetInheritedSecPolicyProjectDependend("Planen", "67-890"))
    End Sub

    <Fact>
    Public Sub ProjectDependentPoliciesByNameAndProject()
        Load(Rows)
        Dim policies = DRARALIOSecurityProvider.SecPolicesProjectDependend
        ' Projects make up the outer order and names the inner one, each name in the order it
        ' first appears among the loaded policies.
        Assert.Equal({"Zeichnen;12-345", "Drucken;12-345", "Planen;12-345", "Zeichnen;67-890", "Drucken;67-890"}, policies.Keys)
        ' Drucken has only policy 3, so that policy is the result in both projects.
        Assert.Equal({1, 3, 4, 2, 3}, policies.Values.Select(Function(p) p.Id))
    End Sub

    <Fact>
    Public Sub QueryInformationGivesGlobalThenProjectPolicy()
        Dim plugin = Load(Rows)
        ' The global result for Zeichnen (1) comes first, then the result for 67-890 (2).
        Dim policies = CType(plugin.QueryInformation("Zeichnen;67-890", "", ""), Object())
        Assert.Equal({1, 2}, policies.Select(Function(p) CType(p, DRARALIOSecurityPolicy).Id))
        Assert.Null(plugin.QueryInformation("", "", ""))
        ' An empty key and a key without a project part both give Nothing.
        Assert.Null(plugin.QueryInformation("Zeichnen", "", ""))
    End Sub

    <Fact>
    Public Sub AdminGetsTheAdminPolicyEverywhere()
        ' Membership in the group named 'sg ADMIN' makes Alice an admin.
        Load(Rows & "INSERT INTO ixGroup VALUES (5, 'sg ADMIN', ''); INSERT INTO ixUserGroup VALUES (1, 5);")
        Dim policies = {DRARALIOSecurityProvider.GetInheritedSecPolicy("Zeichnen"),
                        DRARALIOSecurityProvider.GetInheritedSecPolicyProjectDependend("Planen", "67-890")}.
                        Concat(DRARALIOSecurityProvider.SecPolicesProjectDependend.Values)
        ' The admin policy comes back even for Planen in 67-890, where no policy of hers applies.
        Assert.All(policies, Sub(p) Assert.Equal({"ADMIN", "True", "True", "0"},
                                                {p.ProvidedName, CStr(p.AllowRead), CStr(p.AllowWrite), CStr(p.GroupLevel)}))
    End Sub

    <Fact>
    Public Sub WritesPoliciesAsText()
        Load(Rows)
        ' ToStringExt writes one line per project-dependent entry, in the order of that
        ' dictionary.
        Dim lines = DRARALIOSecurityProvider.ToStringExt().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(5, lines.Length)
        ' The fourth entry is Zeichnen;67-890, and its policy is 2.
        Assert.Equal("Zeichnen;67-890 ID: 2 ProvidedName: Zeichnen Read: True Write: False GroupLevel: 2 Description: lesen", lines(3))
    End Sub

End Class
