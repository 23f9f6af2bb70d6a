Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' The program kills any rating engine that is still running, so its runs must not overlap.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs SyleTo.exe as users do: a copy of the build in a temporary folder, and a temporary HOME
''' whose registry values point at the stand-in SQL Server of stubs/, loaded with src/AtDtsData.sql.
''' </summary>
Public Class ProgramRig
    Implements IDisposable

    Private Shared ReadOnly Configuration As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name
    Public Shared ReadOnly Source As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public Shared ReadOnly EnginePath As String = StubPath("RatingEngine", "RatingEngine")

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "syleto-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly ProgramFolder As String = Path.Combine(Root, "program")
    Public ReadOnly DataFolder As String = Path.Combine(Root, "data") & Path.DirectorySeparatorChar
    Private ReadOnly Server As Process
    Private ReadOnly ConnectionString As String

    Public Sub New()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()

        Directory.CreateDirectory(ProgramFolder)
        Directory.CreateDirectory(DataFolder)
        File.Copy(GetType(clsDtsLists.clsDtsList).Assembly.Location, Path.Combine(ProgramFolder, "SyleTo.exe"))

        Dim info As New ProcessStartInfo("dotnet", String.Format("""{0}"" {1} ""{2}"" ""{3}""",
            StubPath("SqlServer", "SqlServer.dll"), port, Path.Combine(Root, "AtDtsData.db"), Path.Combine(Source, "src", "AtDtsData.sql")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Server = Process.Start(info)
        Assert.StartsWith("listening", Server.StandardOutput.ReadLine())

        Dim registry As String = Path.Combine(Root, ".mono", "registry", "CurrentUser", "software", "dts")
        Directory.CreateDirectory(Path.Combine(registry, "dtsserver"))
        File.WriteAllText(Path.Combine(registry, "values.xml"), "<values><value name=""Current"" type=""string"">DtsServer</value></values>")
        File.WriteAllText(Path.Combine(registry, "dtsserver", "values.xml"), String.Format(
            "<values><value name=""ServerDNS"" type=""string"">127.0.0.1,{0}</value><value name=""ServerName"" type=""string"">AtDtsData</value>" &
            "<value name=""ServerID"" type=""string"">sa</value><value name=""ServerPass"" type=""string"">test</value></values>", port))
        ConnectionString = String.Format("Data Source=127.0.0.1,{0};Initial Catalog=AtDtsData;User Id=sa;Password=test", port)
    End Sub

    Private Shared Function StubPath(ByVal Stub As String, ByVal FileName As String) As String
        Return Path.Combine(Source, "stubs", Stub, "bin", Configuration, "net10.0", FileName)
    End Function

    ''' <summary>
    ''' Runs sql on the stand-in with the values bound as @p0, @p1 ... and returns what it selects.
    ''' </summary>
    Public Function RunSql(ByVal sql As String, ByVal ParamArray values As Object()) As DataTable
        Dim table As New DataTable
        Using cmd As New SqlCommand(sql, New SqlConnection(ConnectionString))
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using adapter As New SqlDataAdapter(cmd)
                adapter.Fill(table)
            End Using
            cmd.Connection.Dispose()
        End Using
        Return table
    End Function

    ''' <summary>
    ''' Starts mono SyleTo.exe and fails the test when it does not close by itself in time.
    ''' </summary>
    Public Sub RunProgram()
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(ProgramFolder, "SyleTo.exe") & """")
        info.UseShellExecute = False
        info.EnvironmentVariables("HOME") = Root
        Using program As Process = Process.Start(info)
            If Not program.WaitForExit(60000) Then
                program.Kill()
                Assert.Fail("SyleTo did not close by itself within a minute.")
            End If
        End Using
    End Sub

    Public Shared Sub WriteCrLf(ByVal FileName As String, ByVal ParamArray lines As String())
        File.WriteAllText(FileName, String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Root, True)
    End Sub

End Class
