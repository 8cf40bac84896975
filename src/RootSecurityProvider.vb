' Loads the current Windows user's security data from the active project's data source: the user
' row, the user's groups, the projects each group may access and the policies granted to those
' groups, then records the login. Initialize drives the sequence, and LoadSecurityData fills the
' shared fields m_UID, m_CurrentUser, m_Groups, m_Projects and m_SecPolicies. Groups must load
' before projects and policies, because both queries are built from the group IDs. Any failure
' sets m_HasErrors, shows a message box and calls FlushSecData, which empties the three
' dictionaries.
Option Explicit On
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Secure.Interface
Imports TORTERIO.XMLStructure
Public Class RootSecurityProvider
    Inherits SecurityProviderBase

    ''' <summary>
    ''' Resets m_HasErrors, then resolves the data source named in settings; a missing project or
    ''' data source is reported and flagged without loading anything. The two login steps run after
    ''' LoadSecurityData because they use the m_UID and m_CurrentUser it sets.
    ''' </summary>
    Public Overrides Sub Initialize()
        Try
            m_HasErrors = False

            If XMLProject.ActiveProject IsNot Nothing Then
                Dim tds As TORTERIODataSource = XMLProject.ActiveProject.GetDataSource(My.Settings.DataSorce)
                If tds IsNot Nothing Then
                    LoadSecurityData(tds)
                    LogUserLogin(tds)
                    LogUserLoginEx(tds)
                Else
                    DisplayLog(My.Resources.msgNoDatasource, MsgBoxStyle.Critical, My.Resources.msgTitle)
                    m_HasErrors = True
                End If
            Else
                DisplayLog(My.Resources.msgNoActiveProject, MsgBoxStyle.Critical, My.Resources.msgTitle)
                m_HasErrors = True
            End If
        Catch ex As Exception
            ' Also catches the exception LoadSecurityData rethrows, so a load that threw ends here
            ' with the login steps skipped.
            DisplayLog(My.Resources.msgErrorWhileInitSec & vbNewLine & ex.ToString, MsgBoxStyle.Critical, My.Resources.msgTitle)
            m_HasErrors = True
        End Try
        ' Reached for every error path, including one flagged inside LoadSecurityData, so the
        ' dictionaries are cleared again and the flush is announced.
        If m_HasErrors Then
            FlushSecData()
            DisplayLog(My.Resources.msgFlushSecData, MsgBoxStyle.Critical, My.Resources.msgTitle)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when no stage added a message. Messages from every stage are collected in
    ''' strBuilder rather than stopping at the first one. The Finally block closes the connection,
    ''' shows them in one box, flushes the data and then rethrows any caught exception.
    ''' </summary>
    Public Function LoadSecurityData(ByVal SqlDataSource As TORTERIODataSource) As Boolean
        Dim strBuilder As New System.Text.StringBuilder()
        Dim exceptionOccured As Exception = Nothing
        Try
            If SqlDataSource.OpenConnection() Then
                Dim userCommand As System.Data.Common.DbCommand
                userCommand = SqlDataSource.Connection.CreateCommand
                userCommand.CommandText = "SELECT * From ixUser WHERE @userName LIKE Upper([User])"
                ' The name is upper-cased before binding and compared against the upper-cased User
                ' column, so case does not matter.
                userCommand.Parameters.Add(SqlDataSource.GetNewParameter("userName", My.User.Name.ToUpper))
                Dim dt As New DataTable
                Using reader As System.Data.Common.DbDataReader = userCommand.ExecuteReader()
                    dt.Load(reader)
                End Using
                userCommand.Dispose()
                ' Only the first matching row is used when several match.
                If dt.Rows.Count > 0 Then
                    Dim row As DataRow = dt.Rows(0)
                    m_UID = CInt(row("ID"))
                    m_CurrentUser = New ixFMSUser
                    m_CurrentUser.Benutzerhandbuch = row("Benutzerhandbuch").ToString
                    m_CurrentUser.Commands = row("Commands").ToString
                    m_CurrentUser.DSTNRZK = row("DSTNRZK").ToString
                    m_CurrentUser.EMail = row("email").ToString
                    ' Val reads the leading number of the text and gives 0 when there is none, so
                    ' an empty Group or Tip becomes 0. The CInt and CBool conversions on Id, ixfms
                    ' and RZ throw on empty text and end in the Catch below.
                    m_CurrentUser.Group = CInt(Val(row("Group").ToString))
                    m_CurrentUser.ID = CInt(row("Id").ToString)
                    m_CurrentUser.ixFMS = CBool(row("ixfms").ToString)
                    m_CurrentUser.LastLogin = row("LastLogin").ToString
                    ' An empty Name column falls back to the Windows account name.
                    m_CurrentUser.Name = If(row("Name").ToString = String.Empty, _
                                            My.User.Name, row("Name").ToString)
                    m_CurrentUser.Organisation = row("Organisation").ToString
                    m_CurrentUser.Page = row("Page").ToString
                    m_CurrentUser.Password = row("Password").ToString
                    m_CurrentUser.PNR = row("PNR").ToString
                    m_CurrentUser.RZ = CBool(row("RZ").ToString)
                    m_CurrentUser.Tip = CInt(Val(row("Tip").ToString))
                    m_CurrentUser.User = row("User").ToString
                Else
                    ' Without a matching row a placeholder user with ID -1 is stored, so
                    ' m_CurrentUser is set whenever the connection opened.
                    m_CurrentUser = New ixFMSUser()
                    m_CurrentUser.PNR = "0000000"
                    m_CurrentUser.Name = "kein User geladen."
                    m_CurrentUser.User = "kein User geladen."
                    m_CurrentUser.ID = -1
                End If
                ' An empty or failed group lookup skips both the project and the policy loads and
                ' reports the groups as not found.
                If m_UID > 0 Then
                    m_Groups = LoadGroups(SqlDataSource, m_UID)
                    If m_Groups IsNot Nothing AndAlso
                               m_Groups.Count > 0 Then
                        m_Projects = LoadProjects(SqlDataSource, m_Groups)
                        ' LoadProjects and LoadSecPolicies return Nothing only on an exception. An
                        ' empty result gives an empty dictionary and no message.
                        If m_Projects Is Nothing Then
                            strBuilder.Append(My.Resources.msgNoProjectRights)
                        End If
                        m_SecPolicies = LoadSecPolicies(SqlDataSource, m_Groups)
                        If m_SecPolicies Is Nothing Then
                            strBuilder.Append(My.Resources.msgNoProvidedSecurity)
                        End If
                        ' Runs even when one of the two lookups above returned Nothing.
                        BuildSecPolicesProjectDependend()
                    Else
                        strBuilder.Append(My.Resources.msgGroupsNotFound)
                    End If
                Else
                    strBuilder.Append(My.Resources.msgUserNotFound)
                End If
            Else
                strBuilder.Append(My.Resources.msgErrorLoadSecData)
            End If
        Catch ex As Exception
            DisplayLog("Fehler beim Initialisieren der Programmsicherheit!", MsgBoxStyle.Critical, "Fehler...")
            strBuilder.Append(My.Resources.msgErrorLoadSecData & vbNewLine & ex.Message)
            ' Kept so Finally can rethrow it after the connection is closed and the data flushed.
            exceptionOccured = ex
        Finally
            ' ConnOpen is checked so that a connection that never opened is not closed.
            If SqlDataSource IsNot Nothing AndAlso
               SqlDataSource.ConnOpen Then
                SqlDataSource.CloseConnection()
            End If
            If strBuilder.Length > 0 Then
                DisplayLog(strBuilder.ToString, MsgBoxStyle.Critical, My.Resources.msgTitle)
                m_HasErrors = True
                FlushSecData()
                If exceptionOccured IsNot Nothing Then
                    Throw exceptionOccured
                End If
            Else
                m_HasErrors = False
            End If
        End Try
        Return Not m_HasErrors
    End Function

    Private Function LoadGroups(ByVal ds As TORTERIODataSource, ByVal UID As Integer) As Dictionary(Of Integer, IGroup)
        Try
            Dim rv As New Dictionary(Of Integer, IGroup)
            Dim tableGroups As DataTable = ds.RunQuery(My.Resources.sqlUID2GroupId.Replace("@UID", CStr(UID)))
            Dim grp As ixFMSGroup
            For Each row As DataRow In tableGroups.Rows
                grp = New ixFMSGroup(CInt(row("ID")), row("GName").ToString, row("GRemark").ToString)
                ' A group with this name, compared in lower case, sets the admin flag and builds
                ' an admin policy for that group with read and write allowed.
                If grp.Name.ToLower = "sg admin" Then
                    m_IsInAdminGroup = True
                    m_AdminGroupPolicy = New DRARALIOSecurityPolicy(0, "ADMIN", True, True, 0, "ADMIN", grp)
                End If
                If rv.ContainsKey(grp.GID) Then
                    DisplayLog("Doppelte Gruppenzuweisung:" & grp.GID & " " & grp.Name, MsgBoxStyle.OkOnly, "")
                Else
                    rv.Add(grp.GID, grp)
                End If
            Next

            Return rv
        Catch ex As Exception
            DisplayLog("Fehler beim abfragem der Gruppen" & vbNewLine & ex.ToString, MsgBoxStyle.Critical, "")
            Return Nothing
        End Try
    End Function

    Private Function LoadProjects(ByVal ds As TORTERIODataSource, ByVal Groups As Dictionary(Of Integer, IGroup)) As Dictionary(Of String, String)
        Dim rv As New Dictionary(Of String, String)()
        Try

            'Groups - Projects
            Dim gids As String = ""
            For Each i In Groups.Keys
                gids &= i & ","
            Next

            ' Drops the trailing comma the loop leaves after the last ID.
            gids = gids.TrimEnd(","c)

            Dim tableProjects As DataTable = ds.RunQuery(My.Resources.sqlGIDs2ProjectIDs.Replace("@gids", gids))
            Dim PRJKEY As String
            Dim s As String
            For Each row As DataRow In tableProjects.Rows
                If rv.ContainsKey(CStr(row("RKV_KEY"))) Then
                    PRJKEY = CStr(row("RKV_KEY"))
                    s = rv(PRJKEY)
                    ' Each project maps to a comma-terminated list of group IDs. Rows for project
                    ' K with GIDs 3, 7 and 3 give "3,7,". Whole entries are compared, so "3," is
                    ' not found inside "13,".
                    If Not ("," & s).Contains(CStr("," & row("GID") & ",")) Then
                        rv(PRJKEY) = CStr(s & row("GID") & ",")
                    End If
                Else
                    ' The first row for a key starts its list with that GID and a trailing comma.
                    rv.Add(CStr(row("RKV_KEY")), CStr(row("GID") & ","))
                End If
            Next

            Return rv
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds policies keyed by policy Id from the same comma list of group IDs. A policy reached
    ''' through several groups is kept once, tied to the group on the first row that names it. That
    ''' group is looked up in m_Groups by the Id1 column, so m_Groups must already be filled. A GID
    ''' missing there throws, and the method returns Nothing.
    ''' </summary>
    Private Function LoadSecPolicies(ByVal ds As TORTERIODataSource, ByVal Groups As Dictionary(Of Integer, IGroup)) As Dictionary(Of Integer, ISecurityPolicy)
        Dim rv As New Dictionary(Of Integer, ISecurityPolicy)()
        Try

            'Groups - Policies
            Dim gids As String = ""
            For Each i In Groups.Keys
                gids &= i & ","
            Next

            gids = gids.TrimEnd(","c)

            Dim sqlSecPolicies As String = My.Resources.sqlGIDs2SecPolicies.Replace("@gids", gids)
            Dim tableSecPolicies As DataTable = ds.RunQuery(sqlSecPolicies)
            For Each row As DataRow In tableSecPolicies.Rows
                If Not rv.ContainsKey(CInt(row("Id"))) Then
                    Dim grp As ixFMSGroup = CType(m_Groups.Item(CInt(row("Id1"))), ixFMSGroup)
                    Dim sec As New DRARALIOSecurityPolicy(CInt(row("Id")), CStr(row("ProvidedName")), CBool(row("AllowRead")), CBool(row("AllowWrite")),
                                      CInt(row("GroupLevel")), row("Description").ToString, grp)

                    rv.Add(CInt(row("Id")), sec)
                End If
            Next
            Return rv
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clears the dictionaries in place and skips any that were never loaded. m_CurrentUser, m_UID
    ''' and the admin fields keep their values.
    ''' </summary>
    Private Sub FlushSecData()
        If m_Projects IsNot Nothing Then
            m_Projects.Clear()
        End If
        If m_Groups IsNot Nothing Then
            m_Groups.Clear()
        End If
        If m_SecPolicies IsNot Nothing Then
            m_SecPolicies.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Stamps the current time into LastLogin for the row with m_UID. Any exception is swallowed,
    ''' so a failed stamp does not affect initialization. The connection is closed in every case.
    ''' </summary>
    Private Sub LogUserLogin(ByVal SqlDataSource As TORTERIODataSource)
        Try
            If SqlDataSource.OpenConnection Then
                Dim command As System.Data.Common.DbCommand
                command = SqlDataSource.Connection.CreateCommand
                command.CommandText = "UPDATE ixUser SET LastLogin=@login WHERE Id=@uid"
                command.Parameters.Add(SqlDataSource.GetNewParameter("login", Now))
                command.Parameters.Add(SqlDataSource.GetNewParameter("uid", m_UID))
                command.ExecuteNonQuery()
                command.Dispose()
            End If
        Catch ex As Exception
        Finally
            If SqlDataSource IsNot Nothing Then
                SqlDataSource.CloseConnection()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes a login trace entry with the current user's ID, which is -1 for the placeholder user.
    ''' Nothing is written when no user object was built.
    ''' </summary>
    Private Sub LogUserLoginEx(ByVal tds As TORTERIODataSource)
        If m_CurrentUser IsNot Nothing Then
            TORTERIO.BLL.Trace.WriteLog(tds, m_CurrentUser.ID, "RKV-View", String.Empty, "Login", String.Empty, String.Empty, True)
        End If
    End Sub

    ''' <summary>
    ''' Every message, whether error or notice, goes through this modal box, so initialization waits
    ''' until the user dismisses each one.
    ''' </summary>
    Private Shared Sub DisplayLog(ByVal msg As String, ByVal style As Microsoft.VisualBasic.MsgBoxStyle, ByVal title As String)
        MsgBox(msg, style, title)
    End Sub

End Class
