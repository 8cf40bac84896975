' Stand-in for the host application's types (ISH.*): the host that loads the plug-ins is not
' rebuilt here. These are only the members that the security plug-in and its host program use.
Namespace ISH.PlugInLib
    Public Delegate Sub PlugInClosedHandler(ByVal sender As IPlugIn)
    Public Delegate Sub PlugInErrorHandler(ByVal sender As IPlugIn, ByVal ex As Exception)

    Public Interface IPlugIn
        Property PlugInManager() As PlugInManager
        Event PlugInClosed As PlugInClosedHandler
        Event PlugInError As PlugInErrorHandler
        Sub InitializeContainerForm()
        Function InitializePlugIn(ByVal GraphDoc As ISH2DEngine.ISHDocuments.ISHGDocument, ByVal CurrXMLDoc As XMLStructure.XMLDocument.XMLDoc) As Boolean
        Sub SelectedGraphElementsChanged(ByVal Elements As ISHCollections.ISHHashArrayList)
        Function ShutDownPlugIn() As Boolean
        Sub XMLDocChanged(ByVal CurrXMLDoc As XMLStructure.XMLDocument.XMLDoc)
        Property ContainerForm() As System.Windows.Forms.Form
        Property ContainerFormMenu() As System.Windows.Forms.MenuStrip
        Property DockingForm() As WeifenLuo.WinFormsUI.Docking.IDockContent
        Sub GraphDocChanged(ByVal GraphDoc As ISH2DEngine.ISHDocuments.ISHGDocument)
        Sub PublishInformation(ByVal Receiver As String, ByVal Sender As String, ByVal Key As String, ByVal Data As Object)
        Function QueryInformation(ByVal Key As String, ByVal Queried As String, ByVal sender As String) As Object
        Sub UpgradeTypeDescriptorBeforSelect(ByVal SelectedObject As XMLStructure.ISHTypeDescriptor)
        Sub UpgradeElementProperties(ByVal BaseElement As ISH2DEngine.ISHGraphObjects.ISHGBase, ByVal Values As XMLStructure.ISHTypeDescriptor)
        Sub CollectedDataChanged(ByVal sender As Object)
    End Interface

    ''' <summary>The host's hub: the security plug-in hands its provider on through it.</summary>
    Public Class PlugInManager
        Public Property SecurityProvider As Secure.Interface.ISecurityProvider
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class PlugInInfoAttribute
        Inherits Attribute
        Public Sub New(ByVal Name As String, ByVal HasForm As Boolean, ByVal Caption As String, ByVal AutoLoad As Boolean, ByVal MenuPath As String)
        End Sub
    End Class
End Namespace

Namespace ISH.Backend.Security
    ''' <summary>Marks the class that the host creates as its security provider.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class SecurityProviderAttribute
        Inherits Attribute
    End Class
End Namespace

Namespace ISH.XMLStructure.XMLDocument
    Public Class XMLDoc
        ''' <summary>The document that the host has open; Nothing when none is.</summary>
        Public Shared Property CurrentXMLDoc As XMLDoc
        Public Property XMLPath As String
    End Class
End Namespace

Namespace ISH.XMLStructure
    Public Class ISHTypeDescriptor
    End Class
End Namespace

Namespace ISH.ISH2DEngine.ISHDocuments
    Public Class ISHGDocument
    End Class
End Namespace

Namespace ISH.ISH2DEngine.ISHGraphObjects
    Public Class ISHGBase
    End Class
End Namespace

Namespace ISH.ISHCollections
    Public Class ISHHashArrayList
    End Class
End Namespace
