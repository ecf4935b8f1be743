Imports System.Configuration
Imports System.IO
Imports System.Web.Hosting
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Domain

    ' Opens the EMR database named in Web.config, making it from App_Data/emr.sql when absent.
    Friend NotInheritable Class Db
        ''' <summary>
        ''' Held around the existence check, the open and the schema script, so two first requests
        ''' cannot both find the file missing and both run emr.sql.
        ''' </summary>
        Private Shared ReadOnly CreateLock As New Object

        Public Shared Function Open() As SqliteConnection
            Dim dataDirectory As String = HostingEnvironment.MapPath("~/App_Data")
            ' The |DataDirectory| placeholder in the connection string becomes the mapped App_Data
            ' folder; a missing "EMR" entry throws here.
            Dim builder As New SqliteConnectionStringBuilder(ConfigurationManager.ConnectionStrings("EMR").ConnectionString.Replace("|DataDirectory|", dataDirectory))
            SyncLock CreateLock
                ' Read before con.Open(), since opening a SQLite connection creates the database
                ' file and the check would then always be False.
                Dim create As Boolean = Not File.Exists(builder.DataSource)
                Dim con As New SqliteConnection(builder.ConnectionString)
                con.Open()
                If create Then
                    Command(con, File.ReadAllText(Path.Combine(dataDirectory, "emr.sql"))).ExecuteNonQuery()
                End If
                Return con
            End SyncLock
        End Function

        Public Shared Function Command(ByVal con As SqliteConnection, ByVal sql As String, ByVal ParamArray values() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Each call opens its own connection and closes it after the fill, so it cannot join a
        ''' transaction; multi-statement work goes through Open and Command on one connection, as
        ''' ReferenceBLL.Save does.
        ''' </summary>
        Public Shared Function Table(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using con As SqliteConnection = Open()
                Dim adapter As New SqliteDataAdapter(Command(con, sql, values))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Returns the number of rows changed; the BLL methods turn "greater than zero" into their
        ''' Boolean results.
        ''' </summary>
        Public Shared Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Using con As SqliteConnection = Open()
                Return Command(con, sql, values).ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' GetReferenceItems parses VREQTODATE back with this same pattern, so both must change
        ''' together; for example, 20 Dec 2026 at 3:30 PM is stored as "2026-12-20 15:30:00".
        ''' </summary>
        Public Shared Function SqlDate(ByVal value As Date) As String
            Return value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
