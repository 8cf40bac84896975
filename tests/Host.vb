Imports System.Security.Principal
Imports System.Windows.Forms
Imports GarlaRen
Imports TORTERIO.XMLStructure

' The tests share the plug-in's static state: they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Does the host's part for a test: the open project, its data source and the user.</summary>
Friend Module Host
    ' Two groups of different levels: group 1 sees 12-345, group 2 sees 12-345 and 67-890.
    Public Const Rows As String = "
INSERT INTO ixUser (ID, [User], Name) VALUES (1, '%ALICE', 'Alice');
INSERT INTO ixGroup VALUES (1, 'Planer', ''), (2, 'Leser', '');
INSERT INTO ixUserGroup VALUES (1, 1), (1, 2);
INSERT INTO ixGroupProject VALUES ('12-345', 1), ('12-345', 2), ('67-890', 2);
INSERT INTO ixSecPolicy VALUES (1, 1, 'Zeichnen', 1, 1, 1, 'schreiben'), (2, 2, 'Zeichnen', 1, 0, 2, 'lesen'),
  (3, 2, 'Drucken', 1, 0, 2, 'drucken'), (4, 1, 'Planen', 1, 1, 0, 'planen');"

    ''' <summary>The titles of the message boxes that the last Load showed.</summary>
    Public Boxes As List(Of String)

    ''' <summary>
    ''' Makes a fresh database from src/Schema.sql and the rows, opens it as the active project's
    ''' data source and creates the plug-in as the host does.
    ''' </summary>
    Function Load(ByVal sql As String, Optional ByVal user As String = "DOM\alice", Optional ByVal source As String = "DRARALIO_SQLServer") As DRARALIOSecurityProvider
        Dim ds As New TORTERIODataSource(source, IO.Path.GetTempFileName())
        ds.OpenConnection()
        Using command = ds.Connection.CreateCommand()
            command.CommandText = IO.File.ReadAllText("Schema.sql") & sql
            command.ExecuteNonQuery()
        End Using
        ds.CloseConnection()
        XMLProject.ActiveProject = New XMLProject(ds)
        Return Create(user)
    End Function

    ''' <summary>Creates the plug-in as the given user, closing every message box it shows.</summary>
    Function Create(ByVal user As String) As DRARALIOSecurityProvider
        Threading.Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity(user), {})
        Dim titles As New List(Of String)
        Using closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            titles.Add(f.Text)
                                            f.Close()
                                        Next
                                    End Sub
            closer.Start()
            Boxes = titles
            Return New DRARALIOSecurityProvider()
        End Using
    End Function

    Function Query(ByVal sql As String) As DataTable
        Return XMLProject.ActiveProject.GetDataSource("DRARALIO_SQLServer").RunQuery(sql)
    End Function
End Module
