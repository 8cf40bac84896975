''' <summary>
''' The contract between the security provider, the host and the other plug-ins.
''' </summary>
Public Interface IGroup
    ''' <summary>
    ''' The base provider turns this number into text and looks for it among the comma-separated
    ''' entries of a project's group list, so a project grants a group's policies only through this
    ''' exact value.
    ''' </summary>
    Property GID() As Integer
    Property Name() As String
    Property Remark() As String
End Interface

Public Interface IUser
    Property ID() As Integer
    Property User() As String
    Property Name() As String
    Property PNR() As String
    Property DSTNRZK() As String
    Property EMail() As String
    Property Organisation() As String
    Property Benutzerhandbuch() As String
    Property RZ() As Boolean
    Property ixFMS() As Boolean
    Property Tip() As Integer
    Property LastLogin() As String
    Property Group() As Integer
    Property Page() As String
    Property Commands() As String
    Property Password() As String
End Interface

Public Interface ISecurityPolicy
    ReadOnly Property Id() As Integer
    ReadOnly Property ProvidedName() As String
    ReadOnly Property AllowRead() As Boolean
    ReadOnly Property AllowWrite() As Boolean
    ''' <summary>
    ''' Lower is stronger: the base provider takes the policy with the smallest level from a set and
    ''' keeps the first one loaded on a tie, except for members of the admin group.
    ''' </summary>
    ReadOnly Property GroupLevel() As Integer
    ReadOnly Property Description() As String
    ''' <summary>
    ''' The project-dependent lookups read Group.GID of every policy they filter, so a policy that
    ''' reaches them needs a group.
    ''' </summary>
    ReadOnly Property Group() As IGroup
End Interface

Public Interface ISecurityProvider
    ''' <summary>
    ''' In SecurityProviderBase this is True only when a current user was loaded and no error was
    ''' flagged.
    ''' </summary>
    ReadOnly Property IsInitialized() As Boolean
    Sub Initialize()
    ReadOnly Property CurrentUser() As IUser
    ''' <summary>
    ''' The base provider returns a new dictionary keyed by policy Id. It is empty, not Nothing,
    ''' when no policy matches or none is loaded.
    ''' </summary>
    Function GetSecurityPolicies(ByVal ProvidedName As String) As Dictionary(Of Integer, ISecurityPolicy)
    Function GetInheritedSecPolicy(ByVal ProvidedName As String) As ISecurityPolicy
    Function GetSecurityPoliciesProjectDependend(ByVal ProvidedName As String, ByVal RKVId As String) As Dictionary(Of Integer, ISecurityPolicy)
    ''' <summary>
    ''' Without a project the base provider checks every key in its project table.
    ''' </summary>
    Function GetInheritedSecPolicyProjectDependend(ByVal ProvidedName As String) As ISecurityPolicy
    Function GetInheritedSecPolicyProjectDependend(ByVal ProvidedName As String, ByVal RKVId As String) As ISecurityPolicy
    Function GetInheritedSecPolicyProjectDependend(ByVal ProvidedName As String, ByVal RKVIds As String()) As ISecurityPolicy
    ''' <summary>
    ''' Keys have the form "ProvidedName;RKVId".
    ''' </summary>
    ReadOnly Property SecPolicesProjectDependend() As Dictionary(Of String, ISecurityPolicy)
End Interface
