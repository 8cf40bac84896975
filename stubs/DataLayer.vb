' Replacement for the data layer (TORTERIO.*) on SQLite through Mono.Data.Sqlite: the project that
' the host has open, its named data sources, and the trace log.
Imports System.Data
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace TORTERIO.XMLStructure
    Public Class XMLProject
        ''' <summary>The project that the host has open; Nothing when none is.</summary>
        Public Shared Property ActiveProject As XMLProject

        Private ReadOnly m_DataSources As New Dictionary(Of String, TORTERIODataSource)

        Public Sub New(ByVal ParamArray DataSources As TORTERIODataSource())
            For Each ds As TORTERIODataSource In DataSources
                m_DataSources(ds.Name) = ds
            Next
        End Sub

        Public Function GetDataSource(ByVal Name As String) As TORTERIODataSource
            Dim ds As TORTERIODataSource = Nothing
            m_DataSources.TryGetValue(Name, ds)
            Return ds
        End Function
    End Class

    Public Class TORTERIODataSource
        Public ReadOnly Property Name As String
        Public ReadOnly Property Connection As DbConnection

        Public Sub New(ByVal Name As String, ByVal SqliteFile As String)
            Me.Name = Name
            Connection = New SqliteConnection("Data Source=" & SqliteFile)
        End Sub

        Public ReadOnly Property ConnOpen As Boolean
            Get
                Return Connection.State = ConnectionState.Open
            End Get
        End Property

        ''' <summary>Opens the connection; False when it cannot be opened.</summary>
        Public Function OpenConnection() As Boolean
            Try
                If Not ConnOpen Then Connection.Open()
                Return True
            Catch ex As DbException
                Return False
            End Try
        End Function

        Public Sub CloseConnection()
            Connection.Close()
        End Sub

        ''' <summary>The parameter for "@Name" in the SQL.</summary>
        Public Function GetNewParameter(ByVal Name As String, ByVal Value As Object) As DbParameter
            Return New SqliteParameter("@" & Name, Value)
        End Function

        ''' <summary>Runs the query on the open connection, or on one that it opens and closes.</summary>
        Public Function RunQuery(ByVal Sql As String) As DataTable
            Using adapter As New SqliteDataAdapter(Sql, CType(Connection, SqliteConnection))
                Dim dt As New DataTable
                adapter.Fill(dt)
                Return dt
            End Using
        End Function
    End Class
End Namespace

Namespace TORTERIO.BLL
    Public Class Trace
        ''' <summary>Writes one row with the given values and the time into ixTrace.</summary>
        Public Shared Sub WriteLog(ByVal ds As XMLStructure.TORTERIODataSource, ByVal UserID As Integer, ByVal Application As String,
                                   ByVal RKVId As String, ByVal Action As String, ByVal Info As String, ByVal Remark As String, ByVal Success As Boolean)
            Dim wasOpen As Boolean = ds.ConnOpen
            If Not wasOpen Then ds.Connection.Open()
            Try
                Using command As DbCommand = ds.Connection.CreateCommand()
                    command.CommandText = "INSERT INTO ixTrace (UserID, Application, RKVId, Action, Info, Remark, Success, LogTime) " &
                                          "VALUES (@UserID, @Application, @RKVId, @Action, @Info, @Remark, @Success, @LogTime)"
                    command.Parameters.AddRange({ds.GetNewParameter("UserID", UserID), ds.GetNewParameter("Application", Application),
                                                 ds.GetNewParameter("RKVId", RKVId), ds.GetNewParameter("Action", Action), ds.GetNewParameter("Info", Info),
                                                 ds.GetNewParameter("Remark", Remark), ds.GetNewParameter("Success", Success), ds.GetNewParameter("LogTime", Now)})
                    command.ExecuteNonQuery()
                End Using
            Finally
                If Not wasOpen Then ds.CloseConnection()
            End Try
        End Sub
    End Class
End Namespace
