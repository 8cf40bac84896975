' Stand-in for the host application: it does the host's part in loading the security plug-in and
' no more. Usage: Host.exe <SQLite file> ["ProvidedName;RKVId" ...]
Imports System.Reflection
Imports ISH.PlugInLib
Imports TORTERIO.XMLStructure

Module Program
    Sub Main(ByVal args As String())
        ' Makes the thread principal the Windows user, in the way the tests set
        ' Thread.CurrentPrincipal by hand before creating the plug-in.
        AppDomain.CurrentDomain.SetPrincipalPolicy(Security.Principal.PrincipalPolicy.WindowsPrincipal)
        ' The name must be DRARALIO_SQLServer: the load fails with a message box when the active
        ' project has no source of that name.
        XMLProject.ActiveProject = New XMLProject(New TORTERIODataSource("DRARALIO_SQLServer", args(0)))

        ' First throws if no type of the assembly carries SecurityProviderAttribute.
        Dim pluginType As Type = Assembly.Load("GarlaRen").GetTypes().First(
            Function(t) t.IsDefined(GetType(ISH.Backend.Security.SecurityProviderAttribute), False))
        Dim plugin As IPlugIn = CType(Activator.CreateInstance(pluginType), IPlugIn)
        Dim manager As New PlugInManager
        ' This assignment is what hands the provider to the manager, and the next lines read it
        ' from there.
        plugin.PlugInManager = manager

        Dim user = manager.SecurityProvider.CurrentUser
        Console.WriteLine("User: " & user.User & " Name: " & user.Name & " ID: " & user.ID)
        For Each key As String In args.Skip(1)
            ' For a "ProvidedName;RKVId" key the plug-in answers with the global policy and then
            ' the project policy.
            For Each policy As Object In CType(plugin.QueryInformation(key, "", "Host"), Object())
                Console.WriteLine(key & " " & policy.ToString)
            Next
        Next
        ' ToStringExt is Shared, hence the Nothing target.
        Console.Write(pluginType.GetMethod("ToStringExt").Invoke(Nothing, Nothing))
    End Sub
End Module
