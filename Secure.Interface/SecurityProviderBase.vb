''' <summary>
''' The rules that every security provider shares. A subclass loads the user, the groups, the
''' projects and the policies into the protected fields; the resulting policy of a set is the
''' admin policy for a member of the admin group, else the one with the lowest GroupLevel.
''' </summary>
Public MustInherit Class SecurityProviderBase
    Implements ISecurityProvider

    Protected m_HasErrors As Boolean
    Protected m_UID As Integer
    Protected m_CurrentUser As IUser
    Protected m_Groups As Dictionary(Of Integer, IGroup)
    ' A project's key to the comma-terminated list of the GIDs that may see it, e.g. "3,7,".
    Protected m_Projects As Dictionary(Of String, String)
    Protected m_SecPolicies As Dictionary(Of Integer, ISecurityPolicy)
    Protected m_IsInAdminGroup As Boolean
    Protected m_AdminGroupPolicy As ISecurityPolicy
    Private m_SecPolicesProjectDependend As New Dictionary(Of String, ISecurityPolicy)

    Public MustOverride Sub Initialize() Implements ISecurityProvider.Initialize

    Public ReadOnly Property IsInitialized() As Boolean Implements ISecurityProvider.IsInitialized
        Get
            Return m_CurrentUser IsNot Nothing AndAlso Not m_HasErrors
        End Get
    End Property

    Public ReadOnly Property CurrentUser() As IUser Implements ISecurityProvider.CurrentUser
        Get
            Return m_CurrentUser
        End Get
    End Property

    Public ReadOnly Property SecPolicesProjectDependend() As Dictionary(Of String, ISecurityPolicy) Implements ISecurityProvider.SecPolicesProjectDependend
        Get
            Return m_SecPolicesProjectDependend
        End Get
    End Property

    Public Function GetSecurityPolicies(ByVal ProvidedName As String) As Dictionary(Of Integer, ISecurityPolicy) Implements ISecurityProvider.GetSecurityPolicies
        Dim rv As New Dictionary(Of Integer, ISecurityPolicy)
        If m_SecPolicies IsNot Nothing Then
            For Each pol As ISecurityPolicy In m_SecPolicies.Values
                If pol.ProvidedName = ProvidedName Then rv.Add(pol.Id, pol)
            Next
        End If
        Return rv
    End Function

    Public Function GetSecurityPoliciesProjectDependend(ByVal ProvidedName As String, ByVal RKVId As String) As Dictionary(Of Integer, ISecurityPolicy) Implements ISecurityProvider.GetSecurityPoliciesProjectDependend
        Return GetSecurityPoliciesProjectDependend(ProvidedName, {RKVId})
    End Function

    ' The policies of the name, in load order, whose group may see at least one of the projects.
    Private Function GetSecurityPoliciesProjectDependend(ByVal ProvidedName As String, ByVal RKVIds As IEnumerable(Of String)) As Dictionary(Of Integer, ISecurityPolicy)
        Dim rv As New Dictionary(Of Integer, ISecurityPolicy)
        If m_Projects Is Nothing Then Return rv
        For Each pol As ISecurityPolicy In GetSecurityPolicies(ProvidedName).Values
            If RKVIds.Any(Function(rkv) m_Projects.ContainsKey(rkv) AndAlso
                                        m_Projects(rkv).Split(","c).Contains(CStr(pol.Group.GID))) Then rv.Add(pol.Id, pol)
        Next
        Return rv
    End Function

    Public Function GetInheritedSecPolicy(ByVal ProvidedName As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
        Return InheritedSecPolicy(GetSecurityPolicies(ProvidedName).Values)
    End Function

    Public Function GetInheritedSecPolicyProjectDependend(ByVal ProvidedName As String, ByVal RKVId As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
        Return InheritedSecPolicy(GetSecurityPoliciesProjectDependend(ProvidedName, RKVId).Values)
    End Function

    Public Function GetInheritedSecPolicyProjectDependend(ByVal ProvidedName As String, ByVal RKVIds As String()) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
        Return InheritedSecPolicy(GetSecurityPoliciesProjectDependend(ProvidedName, RKVIds).Values)
    End Function

    Public Function GetInheritedSecPolicyProjectDependend(ByVal ProvidedName As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
        Return InheritedSecPolicy(GetSecurityPoliciesProjectDependend(ProvidedName, m_Projects?.Keys).Values)
    End Function

    ''' <summary>
    ''' Fills SecPolicesProjectDependend anew: "ProvidedName;RKVKey" to the resulting policy of
    ''' that project, for every project and name that has at least one policy there.
    ''' </summary>
    Protected Sub BuildSecPolicesProjectDependend()
        m_SecPolicesProjectDependend = New Dictionary(Of String, ISecurityPolicy)
        If m_Projects Is Nothing OrElse m_SecPolicies Is Nothing Then Return
        Dim names = m_SecPolicies.Values.Select(Function(p) p.ProvidedName).Distinct().ToList()
        For Each rkv As String In m_Projects.Keys
            For Each name As String In names
                Dim policies = GetSecurityPoliciesProjectDependend(name, rkv)
                If policies.Count > 0 Then
                    m_SecPolicesProjectDependend.Add(name & ";" & rkv, InheritedSecPolicy(policies.Values))
                End If
            Next
        Next
    End Sub

    ' Level 0 is the strongest; on a tie the first loaded policy wins.
    Private Function InheritedSecPolicy(ByVal policies As IEnumerable(Of ISecurityPolicy)) As ISecurityPolicy
        If m_IsInAdminGroup Then Return m_AdminGroupPolicy
        Dim rv As ISecurityPolicy = Nothing
        For Each pol As ISecurityPolicy In policies
            If rv Is Nothing OrElse pol.GroupLevel < rv.GroupLevel Then rv = pol
        Next
        Return rv
    End Function

End Class
