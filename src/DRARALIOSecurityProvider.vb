' Wraps a shared security provider for the host's plug-in framework and turns its interface-typed
' results into concrete policy, group and user objects. Constructing DRARALIOSecurityProvider
' creates the shared RootSecurityProvider and initializes it if needed. The PlugInManager setter
' then hands that same instance to the manager. Every Shared query reads that shared field, so a
' provider object must be constructed before any of them is called. Each query fetches
' ISecurityPolicy values and passes them through DRARALIOPolicyFromIPolicy, which builds fresh
' DRARALIOSecurityPolicy and ixFMSGroup copies. Most plug-in interface members are empty;
' QueryInformation answers keyed policy requests from other plug-ins.
Imports WeifenLuo.WinFormsUI.Docking

Imports ISH.Backend.Security
Imports ISH.PlugInLib
Imports ISH.ISH2DEngine
Imports ISH.ISHObjectLibrary
Imports Secure.Interface

''' <summary>
''' Mutable holder for a group's numeric id, name and remark. The constructor sets all three, and
''' each property reads or replaces its own field.
''' </summary>
Public Class ixFMSGroup
    Implements IGroup

    Dim m_GID As Integer
    Dim m_Name As String
    Dim m_Remark As String

    Public Sub New(ByVal GID As Integer, ByVal Name As String, ByVal Remark As String)
        m_GID = GID
        m_Name = Name
        m_Remark = Remark
    End Sub

    Property GID() As Integer Implements IGroup.GID
        Get
            Return m_GID
        End Get
        Set(ByVal Value As Integer)
            m_GID = Value
        End Set
    End Property
    Property Name() As String Implements IGroup.Name
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
    Property Remark() As String Implements IGroup.Remark
        Get
            Return m_Remark
        End Get
        Set(ByVal Value As String)
            m_Remark = Value
        End Set
    End Property

End Class

''' <summary>
''' Mutable record of one user's values behind the IUser interface. It holds data only; CurrentUser
''' fills a fresh instance from the provider's current user on each read.
''' </summary>
Public Class ixFMSUser
    Implements IUser

    Dim m_ID As Integer
    Property ID() As Integer Implements IUser.ID
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    Dim m_User As String
    Property User() As String Implements IUser.User
        Get
            Return m_User
        End Get
        Set(ByVal Value As String)
            m_User = Value
        End Set
    End Property

    Dim m_Name As String
    Property Name() As String Implements IUser.Name
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Dim m_PNR As String
    Property PNR() As String Implements IUser.PNR
        Get
            Return m_PNR
        End Get
        Set(ByVal Value As String)
            m_PNR = Value
        End Set
    End Property

    Dim m_DSTNRZK As String
    Property DSTNRZK() As String Implements IUser.DSTNRZK
        Get
            Return m_DSTNRZK
        End Get
        Set(ByVal Value As String)
            m_DSTNRZK = Value
        End Set
    End Property

    Dim m_EMail As String
    Property EMail() As String Implements IUser.EMail
        Get
            Return m_EMail
        End Get
        Set(ByVal Value As String)
            m_EMail = Value
        End Set
    End Property

    Dim m_Organisation As String
    Property Organisation() As String Implements IUser.Organisation
        Get
            Return m_Organisation
        End Get
        Set(ByVal Value As String)
            m_Organisation = Value
        End Set
    End Property

    Dim m_Benutzerhandbuch As String
    Property Benutzerhandbuch() As String Implements IUser.Benutzerhandbuch
        Get
            Return m_Benutzerhandbuch
        End Get
        Set(ByVal Value As String)
            m_Benutzerhandbuch = Value
        End Set
    End Property

    Dim m_RZ As Boolean
    Property RZ() As Boolean Implements IUser.RZ
        Get
            Return m_RZ
        End Get
        Set(ByVal Value As Boolean)
            m_RZ = Value
        End Set
    End Property

    Dim m_ixFMS As Boolean
    Property ixFMS() As Boolean Implements IUser.ixFMS
        Get
            Return m_ixFMS
        End Get
        Set(ByVal Value As Boolean)
            m_ixFMS = Value
        End Set
    End Property

    Dim m_Tip As Integer
    Property Tip() As Integer Implements IUser.Tip
        Get
            Return m_Tip
        End Get
        Set(ByVal Value As Integer)
            m_Tip = Value
        End Set
    End Property

    Dim m_LastLogin As String
    Property LastLogin() As String Implements IUser.LastLogin
        Get
            Return m_LastLogin
        End Get
        Set(ByVal Value As String)
            m_LastLogin = Value
        End Set
    End Property

    Dim m_Group As Integer
    Property Group() As Integer Implements IUser.Group
        Get
            Return m_Group
        End Get
        Set(ByVal Value As Integer)
            m_Group = Value
        End Set
    End Property

    Dim m_Page As String
    Property Page() As String Implements IUser.Page
        Get
            Return m_Page
        End Get
        Set(ByVal Value As String)
            m_Page = Value
        End Set
    End Property

    Dim m_Commands As String
    Property Commands() As String Implements IUser.Commands
        Get
            Return m_Commands
        End Get
        Set(ByVal Value As String)
            m_Commands = Value
        End Set
    End Property

    Dim m_Password As String
    Property Password() As String Implements IUser.Password
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

End Class

''' <summary>
''' Policy snapshot whose values are fixed at construction, since every property is read-only. Group
''' and ixFMSGroup return the same stored group, typed once as the interface and once as the
''' concrete class. The group may be Nothing, as in the fallback policy built when no XML document
''' is open.
''' </summary>
Public Class DRARALIOSecurityPolicy
    Implements ISecurityPolicy

    Dim m_Id As Integer
    ReadOnly Property Id() As Integer Implements ISecurityPolicy.Id
        Get
            Return m_Id
        End Get
    End Property

    Dim m_ProvidedName As String
    ReadOnly Property ProvidedName() As String Implements ISecurityPolicy.ProvidedName
        Get
            Return m_ProvidedName
        End Get
    End Property
    Dim m_AllowRead As Boolean
    ReadOnly Property AllowRead() As Boolean Implements ISecurityPolicy.AllowRead
        Get
            Return m_AllowRead
        End Get
    End Property
    Dim m_AllowWrite As Boolean
    ReadOnly Property AllowWrite() As Boolean Implements ISecurityPolicy.AllowWrite
        Get
            Return m_AllowWrite
        End Get
    End Property
    Dim m_GroupLevel As Integer
    ReadOnly Property GroupLevel() As Integer Implements ISecurityPolicy.GroupLevel
        Get
            Return m_GroupLevel
        End Get
    End Property
    Dim m_Description As String
    ReadOnly Property Description() As String Implements ISecurityPolicy.Description
        Get
            Return m_Description
        End Get
    End Property
    Dim m_ixFMSGroup As ixFMSGroup
    ReadOnly Property Group() As IGroup Implements ISecurityPolicy.Group
        Get
            Return m_ixFMSGroup
        End Get
    End Property
    ReadOnly Property ixFMSGroup() As ixFMSGroup
        Get
            Return m_ixFMSGroup
        End Get
    End Property

    Public Sub New(ByVal Id As Integer, ByVal ProvidedName As String, ByVal AllowRead As Boolean, ByVal AllowWrite As Boolean, ByVal GroupLevel As Integer, ByVal Description As String, ByVal tixFMSGroup As ixFMSGroup)
        m_Id = Id
        m_ProvidedName = ProvidedName
        m_AllowRead = AllowRead
        m_AllowWrite = AllowWrite
        m_GroupLevel = GroupLevel
        m_Description = Description
        m_ixFMSGroup = tixFMSGroup
    End Sub

    ''' <summary>
    ''' Booleans concatenate as True or False, so Id 3, name Wall, read True, write False, level 2
    ''' and description x give "ID: 3 ProvidedName: Wall Read: True Write: False GroupLevel: 2
    ''' Description: x".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim tString As String = "ID: " & m_Id & " ProvidedName: " & m_ProvidedName & " Read: " & m_AllowRead & " Write: " & m_AllowWrite
        tString &= " GroupLevel: " & m_GroupLevel & " Description: " & m_Description
        Return tString
    End Function

End Class

''' <summary>
''' Plug-in class that owns the process-wide security provider; its attributes mark it for the host
''' as a security provider and carry its plug-in metadata.
''' </summary>
<SecurityProvider()> _
<PlugInInfo("Security", False, "Sicherheit", True, "_")> _
Public Class DRARALIOSecurityProvider
    Implements IPlugIn

    ''' <summary>
    ''' Shared by every instance and every Shared method. It is Nothing until the first constructor
    ''' runs, and each later construction replaces it with a new provider.
    ''' </summary>
    Private Shared m_ProviderInstance As ISecurityProvider

    Public Shared ReadOnly Property ProviderInstance() As ISecurityProvider
        Get
            Return m_ProviderInstance
        End Get
    End Property

    Dim m_PluginManager As PlugInManager
    Property PlugInManager() As PlugInManager Implements IPlugIn.PlugInManager
        Get
            Return m_PluginManager
        End Get
        Set(ByVal Value As PlugInManager)
            m_PluginManager = Value
            ' Pushes the shared provider into the manager whenever a manager is assigned, so the
            ' manager receives whatever instance the most recent constructor created.
            m_PluginManager.SecurityProvider = m_ProviderInstance
        End Set
    End Property

    Public Sub New()
        m_ProviderInstance = New RootSecurityProvider
        ' Initialize is called only when the new provider does not already report itself as
        ' initialized.
        If Not m_ProviderInstance.IsInitialized Then
            m_ProviderInstance.Initialize()
        End If
    End Sub

    ''' <summary>
    ''' Fetches project-dependent policies for a name and project key from the shared provider. It
    ''' returns a new dictionary under the same integer keys, with each value converted to a
    ''' concrete policy, so adding or removing entries in the result does not touch the provider's
    ''' dictionary.
    ''' </summary>
    Public Overloads Shared Function GetSecurityPoliciesProjectDependend(ByVal ProvidedName As String, _
                                                                 ByVal RKVId As String) As Dictionary(Of Integer, DRARALIOSecurityPolicy)

        Dim SecurityPolicies As Dictionary(Of Integer, ISecurityPolicy) = m_ProviderInstance.GetSecurityPoliciesProjectDependend(ProvidedName, RKVId)
        Dim tmp As New Dictionary(Of Integer, DRARALIOSecurityPolicy)
        For Each x As Integer In SecurityPolicies.Keys
            ' Keys are copied unchanged from a dictionary, so they are unique and Add cannot fail
            ' on a duplicate; the result has the same count as the source.
            tmp.Add(x, DRARALIOPolicyFromIPolicy(SecurityPolicies(x)))
        Next

        Return tmp
    End Function

    Public Overloads Shared Function GetSecurityPoliciesProjectDependend(ByVal ProvidedName As String) As Dictionary(Of Integer, DRARALIOSecurityPolicy)

        Dim fileName As String
        ' The project key comes from the open XML document's file name. A path ending in
        ' AB_12_3.xml gives AB_12_3, and replacing underscores gives AB-12-3, which is passed to
        ' the two-argument overload.
        If ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing Then
            fileName = IO.Path.GetFileNameWithoutExtension(ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.XMLPath)

            Return GetSecurityPoliciesProjectDependend(ProvidedName, fileName.Replace("_", "-"))
        Else

            'Return default
            Dim tSecPol As New Dictionary(Of Integer, DRARALIOSecurityPolicy)
            ' With no open document, one fallback policy is returned under key 0. It has id 0 and
            ' the requested name, denies both read and write, and has group level 9999, an empty
            ' description and no group.
            tSecPol.Add(0, New DRARALIOSecurityPolicy(0, ProvidedName, False, False, 9999, "", Nothing))
            Return tSecPol

        End If
    End Function

    ''' <summary>
    ''' The three inherited-policy overloads pass no project key, one key or an array of keys
    ''' straight to the shared provider. Each converts the single policy the provider returns.
    ''' </summary>
    Public Overloads Shared Function GetInheritedSecPolicyProjectDependend(ByVal ProvidedName As String) As DRARALIOSecurityPolicy
        Return DRARALIOPolicyFromIPolicy(m_ProviderInstance.GetInheritedSecPolicyProjectDependend(ProvidedName))
    End Function

    Public Overloads Shared Function GetInheritedSecPolicyProjectDependend(ByVal ProvidedName As String, ByVal RKVId As String) As DRARALIOSecurityPolicy
        Return DRARALIOPolicyFromIPolicy(m_ProviderInstance.GetInheritedSecPolicyProjectDependend(ProvidedName, RKVId))
    End Function

    Public Overloads Shared Function GetInheritedSecPolicyProjectDependend(ByVal ProvidedName As String, ByVal RKVIds As String()) As DRARALIOSecurityPolicy


        Return DRARALIOPolicyFromIPolicy(m_ProviderInstance.GetInheritedSecPolicyProjectDependend(ProvidedName, RKVIds))
    End Function

    ' global == projectindepenend
    Public Overloads Shared Function GetSecurityPolicies(ByVal ProvidedName As String) As Dictionary(Of Integer, DRARALIOSecurityPolicy)

        ' Same key-preserving copy and conversion as the project-dependent list, applied to the
        ' provider's project-independent policies.
        Dim SecurityPolicies As Dictionary(Of Integer, ISecurityPolicy) = m_ProviderInstance.GetSecurityPolicies(ProvidedName)
        Dim tmp As New Dictionary(Of Integer, DRARALIOSecurityPolicy)
        For Each x As Integer In SecurityPolicies.Keys
            tmp.Add(x, DRARALIOPolicyFromIPolicy(SecurityPolicies(x)))
        Next

        Return tmp
    End Function

    ''' <summary>
    ''' Returns the converted project-independent inherited policy for the name; QueryInformation
    ''' pairs it with the project-dependent one for the same name.
    ''' </summary>
    Public Shared Function GetInheritedSecPolicy(ByVal ProvidedName As String) As DRARALIOSecurityPolicy
        Return DRARALIOPolicyFromIPolicy(m_ProviderInstance.GetInheritedSecPolicy(ProvidedName))
    End Function

    Public Shared ReadOnly Property CurrentUser() As ixFMSUser
        Get
            ' Builds a new ixFMSUser on every read and copies the fields one by one from the
            ' provider's current user. Setting properties on the returned object therefore does
            ' not change the provider's user.
            Dim tmp As New ixFMSUser
            tmp.Name = m_ProviderInstance.CurrentUser.Name
            tmp.ID = m_ProviderInstance.CurrentUser.ID
            tmp.Group = m_ProviderInstance.CurrentUser.Group
            tmp.ixFMS = m_ProviderInstance.CurrentUser.ixFMS
            tmp.Organisation = m_ProviderInstance.CurrentUser.Organisation
            tmp.LastLogin = m_ProviderInstance.CurrentUser.LastLogin
            tmp.Page = m_ProviderInstance.CurrentUser.Page
            tmp.Password = m_ProviderInstance.CurrentUser.Password
            tmp.PNR = m_ProviderInstance.CurrentUser.PNR
            tmp.RZ = m_ProviderInstance.CurrentUser.RZ
            tmp.Tip = m_ProviderInstance.CurrentUser.Tip
            tmp.User = m_ProviderInstance.CurrentUser.User
            tmp.DSTNRZK = m_ProviderInstance.CurrentUser.DSTNRZK
            Return tmp
        End Get
    End Property

    Public Shared ReadOnly Property SecPolicesProjectDependend() As Dictionary(Of String, DRARALIOSecurityPolicy)
        Get
            ' Copies the provider's string-keyed project-dependent policies into a new dictionary
            ' of converted policies. A fresh copy is built on each read, and ToStringExt
            ' enumerates it.
            Dim tmp As New Dictionary(Of String, DRARALIOSecurityPolicy)
            For Each x As String In m_ProviderInstance.SecPolicesProjectDependend.Keys
                tmp.Add(x, DRARALIOPolicyFromIPolicy(m_ProviderInstance.SecPolicesProjectDependend(x)))
            Next
            Return tmp
        End Get
    End Property

    ''' <summary>
    ''' Conversion used by every query. It copies the policy's group into a new ixFMSGroup and all
    ''' policy values into a new DRARALIOSecurityPolicy. Because it reads pol.Group members
    ''' directly, a Nothing policy or a policy without a group raises a NullReferenceException here.
    ''' </summary>
    Private Shared Function DRARALIOPolicyFromIPolicy(ByVal pol As ISecurityPolicy) As DRARALIOSecurityPolicy
        Dim tixFMSGroup As ixFMSGroup = New ixFMSGroup(pol.Group.GID, pol.Group.Name, pol.Group.Remark)
        Return New DRARALIOSecurityPolicy(pol.Id, pol.ProvidedName, pol.AllowRead, pol.AllowWrite, pol.GroupLevel, pol.Description, tixFMSGroup)
    End Function

#Region "IPlugIn Members"

    ''' <summary>
    ''' Declared to satisfy the plug-in interface; nothing in this class raises either event.
    ''' </summary>
    Public Event PlugInClosed As PlugInClosedHandler Implements IPlugIn.PlugInClosed
    Public Event PlugInError As PlugInErrorHandler Implements IPlugIn.PlugInError

    Public Sub InitializeContainerForm() Implements IPlugIn.InitializeContainerForm
    End Sub

    Public Function InitializePlugIn(ByVal GraphDoc As ISHDocuments.ISHGDocument, ByVal CurrXMLDoc As ISH.XMLStructure.XMLDocument.XMLDoc) As Boolean Implements IPlugIn.InitializePlugIn
    End Function

    Public Sub SelectedGraphElementsChanged(ByVal Elements As ISH.ISHCollections.ISHHashArrayList) Implements IPlugIn.SelectedGraphElementsChanged
    End Sub

    Public Function ShutDownPlugIn() As Boolean Implements IPlugIn.ShutDownPlugIn
    End Function

    Public Sub XMLDocChanged(ByVal CurrXMLDoc As ISH.XMLStructure.XMLDocument.XMLDoc) Implements IPlugIn.XMLDocChanged
    End Sub

    ''' <summary>
    ''' The container, menu and docking properties have empty accessors: the getters return Nothing
    ''' and assigned values are discarded.
    ''' </summary>
    Property ContainerForm() As System.Windows.Forms.Form Implements IPlugIn.ContainerForm
        Get

        End Get
        Set(ByVal Value As System.Windows.Forms.Form)

        End Set
    End Property

    Property ContainerFormMenu() As MenuStrip Implements IPlugIn.ContainerFormMenu
        Get

        End Get
        Set(ByVal Value As MenuStrip)

        End Set
    End Property

    Property DockingForm() As IDockContent Implements IPlugIn.DockingForm
        Get

        End Get
        Set(ByVal Value As IDockContent)

        End Set
    End Property

    Public Sub GraphDocChanged(ByVal GraphDoc As ISHDocuments.ISHGDocument) Implements IPlugIn.GraphDocChanged

    End Sub

    Public Sub PublishInformation(ByVal Receiver As String, ByVal Sender As String, ByVal Key As String, ByVal Data As Object) Implements IPlugIn.PublishInformation

    End Sub

    Public Function QueryInformation(ByVal Key As String, ByVal Queried As String, ByVal sender As String) As Object Implements IPlugIn.QueryInformation
        ' Keys take the form name;project. For example, Roof;12-34 splits into the name Roof and
        ' the project key 12-34. Any parts after a second semicolon are ignored. An empty key, or
        ' one without a semicolon, returns Nothing before any split.
        If Key = String.Empty OrElse Key.Contains(";") = False Then
            Return Nothing
        End If
        Dim tProvName As String = Key.Split(";"c)(0)
        Dim tRKV As String = Key.Split(";"c)(1)
        ' Both lookups use the name, but only the second uses the project key. The result is a
        ' two-element array with the project-independent policy first and the project-dependent
        ' one second.
        Dim tSecPolGen As ISecurityPolicy = GetInheritedSecPolicy(tProvName)
        Dim tSecPolProjectDep As ISecurityPolicy = GetInheritedSecPolicyProjectDependend(tProvName, tRKV)

        Return {tSecPolGen, tSecPolProjectDep}
    End Function

    Public Sub UpgradeTypeDescriptorBeforSelect(ByVal SelectedObject As ISH.XMLStructure.ISHTypeDescriptor) Implements IPlugIn.UpgradeTypeDescriptorBeforSelect
    End Sub

    Public Sub UpgradeElementProperties(ByVal BaseElement As ISHGraphObjects.ISHGBase, ByVal Values As ISH.XMLStructure.ISHTypeDescriptor) Implements IPlugIn.UpgradeElementProperties
    End Sub

    Public Sub CollectedDataChanged(ByVal sender As Object) Implements IPlugIn.CollectedDataChanged
    End Sub

#End Region

    Public Shared Function ToStringExt() As String
        ' One line for each project-dependent resulting policy: its key, then the policy.
        Dim tString As New System.Text.StringBuilder
        For Each x As KeyValuePair(Of String, DRARALIOSecurityPolicy) In SecPolicesProjectDependend
            tString.AppendLine(x.Key & " " & x.Value.ToString)
        Next
        Return tString.ToString
    End Function

End Class
