' Gives typed, read-only access to the assembly's embedded strings: user messages, a plug-in
' definition and SQL text, each looked up by its resource key. All lookups go through one lazily
' created ResourceManager and pass the Culture override. When Culture is left unset, the manager
' uses the current UI culture.
Namespace My.Resources

    Friend Module Resources
        ''' <summary>
        ''' Stays Nothing until ResourceManager is first read; after that it is reused for every
        ''' lookup.
        ''' </summary>
        Private resourceMan As System.Resources.ResourceManager
        Private resourceCulture As System.Globalization.CultureInfo
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As System.Resources.ResourceManager
            Get
                ' The manager is built only once, on the first read, for the base name
                ' GarlaRen.Resources in the assembly that contains this module. Later reads return
                ' the cached instance.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As New System.Resources.ResourceManager("GarlaRen.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <System.ComponentModel.EditorBrowsableAttribute(ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As System.Globalization.CultureInfo)
                ' A culture set here affects every string property on its next read, because each
                ' property passes resourceCulture to GetString.
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property msgErrorLoadSecData() As String
            Get
                ' Each string property looks up its resource at call time rather than caching the
                ' text. A key missing from the resources yields Nothing.
                Return ResourceManager.GetString("msgErrorLoadSecData", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property msgFlushSecData() As String
            Get
                Return ResourceManager.GetString("msgFlushSecData", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property msgGroupsNotFound() As String
            Get
                Return ResourceManager.GetString("msgGroupsNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property msgNoActiveProject() As String
            Get
                Return ResourceManager.GetString("msgNoActiveProject", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property msgNoDatasource() As String
            Get
                Return ResourceManager.GetString("msgNoDatasource", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property msgNoProjectRights() As String
            Get
                Return ResourceManager.GetString("msgNoProjectRights", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property msgNoProvidedSecurity() As String
            Get
                Return ResourceManager.GetString("msgNoProvidedSecurity", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property msgTitle() As String
            Get
                Return ResourceManager.GetString("msgTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property msgUserNotFound() As String
            Get
                Return ResourceManager.GetString("msgUserNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PlugInDefinition() As String
            Get
                Return ResourceManager.GetString("PlugInDefinition", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' The sql-prefixed entries hold SQL text stored as resource strings and return it
        ''' unchanged, in the same way as the message entries.
        ''' </summary>
        Friend ReadOnly Property sqlGIDs2ProjectIDs() As String
            Get
                Return ResourceManager.GetString("sqlGIDs2ProjectIDs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sqlGIDs2SecPolicies() As String
            Get
                Return ResourceManager.GetString("sqlGIDs2SecPolicies", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sqlGIDsFromUIDAndRKVKey() As String
            Get
                Return ResourceManager.GetString("sqlGIDsFromUIDAndRKVKey", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sqlUID2GroupId() As String
            Get
                Return ResourceManager.GetString("sqlUID2GroupId", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property msgErrorWhileInitSec() As String
            Get
                Return ResourceManager.GetString("msgErrorWhileInitSec", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
