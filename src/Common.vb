' Shared helpers for database access, ini and registry settings, and processes. FOpenConnection
' builds a SQL Server connection string once and caches it in gOldConnection. It gets the server
' settings from FGetServerinof, which reads them from the current user's registry and creates
' defaults on first run. The stored-procedure helpers each get an open connection from
' FOpenConnection and close it before returning. They always put a return-value parameter at index
' 0. FGetIniString uses FGetString to read section headers, and the process helpers all find
' processes through FGetProcess.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32

Module Common

    Public gMessageString As String = ""
    Public gMessageDetail As String = ""
    Public gMessageTime As Date
    ''' <summary>
    ''' Connection string built by the first FOpenConnection call; once it is non-empty, later calls
    ''' skip the registry and reuse it for the rest of the process.
    ''' </summary>
    Private gOldConnection As String

    ''' <summary>
    ''' Fills the four server fields of gUserInfo from the registry. The root key's Current value
    ''' names the subkey that holds the settings, so several profiles can sit side by side and
    ''' switching means changing Current. When the root key is absent it is created with one default
    ''' profile and Current pointing at it, so a first run always finds a profile. Values are
    ''' trimmed, and errors are rethrown with the same message and the original as inner exception.
    ''' </summary>
    Sub FGetServerinof()
        Dim RRegKey As RegistryKey
        Dim RegKey As RegistryKey
        Dim ServerName As String

        RegKey = Registry.CurrentUser.OpenSubKey("Software\DTS", False)
        Try
            If RegKey Is Nothing Then
                RegKey = Registry.CurrentUser.CreateSubKey("Software\DTS", RegistryKeyPermissionCheck.ReadWriteSubTree)
                RegKey.SetValue("Current", "DtsServer")

                RRegKey = RegKey.CreateSubKey("DtsServer", RegistryKeyPermissionCheck.ReadWriteSubTree)
                RRegKey.SetValue("ServerDNS", "DTS")
                RRegKey.SetValue("ServerName", "AtDtsData")
                RRegKey.SetValue("ServerID", "sa")
                RRegKey.SetValue("ServerPass", "<db-password>")
                RRegKey.Close()
            End If
            ServerName = CStr(RegKey.GetValue("Current"))
            RRegKey = RegKey.OpenSubKey(ServerName)

            gUserInfo.ServerDNS = Trim(CStr(RRegKey.GetValue("ServerDNS")))
            gUserInfo.ServerName = Trim(CStr(RRegKey.GetValue("ServerName")))
            gUserInfo.ServerID = Trim(CStr(RRegKey.GetValue("ServerID")))
            gUserInfo.ServerPass = Trim(CStr(RRegKey.GetValue("ServerPass")))

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If RRegKey IsNot Nothing Then RRegKey.Close()
            If RegKey IsNot Nothing Then RegKey.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns a new, already opened SqlConnection, which the caller must close. On any failure a
    ''' message box shows the server and database names and the connection comes back unopened, so
    ''' no exception reaches the caller.
    ''' </summary>
    Function FOpenConnection() As SqlConnection
        Dim cnt As New SqlConnection
        Try
            If gOldConnection <> "" Then
                cnt.ConnectionString = gOldConnection
                cnt.Open()
                Return cnt
            Else
                ' An unset property is Nothing, which VB's = treats as equal to "", so the
                ' registry is read only while no server is known. When both login and password are
                ' empty, Windows authentication is used.
                If gUserInfo.ServerDNS = "" Then FGetServerinof()
                If gUserInfo.ServerID = "" And gUserInfo.ServerPass = "" Then
                    gOldConnection = String.Format("Data Source={0};Initial Catalog={1};Integrated Security=True", _
                                        gUserInfo.ServerDNS, _
                                        gUserInfo.ServerName)
                Else
                    gOldConnection = String.Format("Data Source={0};Initial Catalog={1};User Id={2};Password={3}", _
                                         gUserInfo.ServerDNS, _
                                         gUserInfo.ServerName, _
                                         gUserInfo.ServerID, _
                                         gUserInfo.ServerPass)
                End If
                ' gOldConnection is assigned before Open, so later calls reuse this string even
                ' when this open fails.
                cnt.ConnectionString = gOldConnection
                cnt.Open()
            End If
        Catch ex As Exception
            MsgBox("Can't not open database!! " & vbCrLf & vbCrLf & _
                    "DNS is " & gUserInfo.ServerDNS & vbCrLf & _
                    "Database is " & gUserInfo.ServerName & vbCrLf & _
                    "Input argument DNS name in command line " & vbCrLf & _
                    "Please Excute DbSetup.exe and input correct database setting.", _
                    MsgBoxStyle.Critical, "DB Connection Error !")
        End Try
        Return cnt

    End Function

    ''' <summary>
    ''' Runs a stored procedure without inputs and returns its first result set; TimeOut is in
    ''' seconds. Finally closes the connection, so a failing procedure still releases it before the
    ''' exception propagates.
    ''' </summary>
    Public Function FGetTableFromStored(ByRef StoredNme As String, Optional ByVal TimeOut As Integer = 30) As DataTable
        Dim cmm As SqlCommand = New SqlCommand
        Dim adp As SqlDataAdapter = New SqlDataAdapter
        Dim SqlParam As SqlParameter
        Dim dt As DataTable = New DataTable

        SqlParam = New SqlParameter
        With SqlParam
            .ParameterName = "RETURN_VALUE"
            .Value = 0
            .IsNullable = True
            .SqlDbType = SqlDbType.Int
            .Direction = ParameterDirection.ReturnValue
        End With
        cmm.Parameters.Add(SqlParam)
        cmm.Connection = FOpenConnection()
        cmm.CommandText = StoredNme
        cmm.CommandType = CommandType.StoredProcedure
        cmm.CommandTimeout = TimeOut
        adp.SelectCommand = cmm
        Try
            adp.Fill(dt)
        Finally
            adp.Dispose()
            cmm.Connection.Close()
            cmm.Dispose()
        End Try
        Return dt
    End Function

    Function FGetTableFromStored(ByRef StoredNme As String, ByRef aValue As System.Array, ByVal aField As System.Array, Optional ByVal TimeOut As Integer = 30) As DataTable
        Dim cmm As SqlCommand = New SqlCommand
        Dim adp As SqlDataAdapter = New SqlDataAdapter
        Dim i As Integer
        Dim SqlParam As SqlParameter
        Dim dt As DataTable = New DataTable

        SqlParam = New SqlParameter
        Try
            With SqlParam
                .ParameterName = "RETURN_VALUE"
                .Value = 0
                .IsNullable = True
                .SqlDbType = SqlDbType.Int
                .Direction = ParameterDirection.ReturnValue
            End With
            cmm.Parameters.Add(SqlParam)

            For i = 0 To aField.Length - 1
                SqlParam = New SqlParameter
                With SqlParam
                    .ParameterName = "@" & aField(i)
                    .Value = aValue(i)
                    .Direction = ParameterDirection.Input
                End With
                cmm.Parameters.Add(SqlParam)
            Next
            cmm.Connection = FOpenConnection()
            cmm.CommandText = StoredNme
            cmm.CommandType = CommandType.StoredProcedure
            cmm.CommandTimeout = TimeOut
            adp.SelectCommand = cmm
            adp.Fill(dt)

            adp.Dispose()
            cmm.Dispose()
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If cmm.Connection IsNot Nothing Then cmm.Connection.Close()
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Reports True only when the procedure's RETURN value is exactly 1. Parameters pair aFields(i)
    ''' with aValue(i), bounded by aValue's length. No CommandTimeout is set, so the SqlCommand
    ''' default applies.
    ''' </summary>
    Public Function FExecStored(ByRef StoredNme As String, _
                                ByRef aValue() As Object, _
                                ByRef aFields() As String) As Boolean

        Dim cmm As SqlCommand = New SqlCommand
        Dim i As Integer
        Dim SqlParam As SqlParameter

        SqlParam = New SqlParameter
        Try
            With SqlParam
                .ParameterName = "RETURN_VALUE"
                .Value = 0
                .IsNullable = True
                .SqlDbType = SqlDbType.Int
                .Direction = ParameterDirection.ReturnValue
            End With
            cmm.Parameters.Add(SqlParam)

            For i = 0 To aValue.Length - 1
                SqlParam = New SqlParameter
                With SqlParam
                    .ParameterName = "@" & aFields(i)
                    .Value = aValue(i)
                End With
                cmm.Parameters.Add(SqlParam)
            Next

            With cmm
                .Connection = FOpenConnection()
                .CommandText = StoredNme
                .CommandType = CommandType.StoredProcedure
                .ExecuteNonQuery()
            End With
            cmm.Dispose()
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If cmm.Connection IsNot Nothing Then cmm.Connection.Close()
        End Try

        ' Index 0 is the return-value parameter added first; its value is still readable after the
        ' connection is closed.
        If CInt(cmm.Parameters.Item(0).Value) = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the text between the first LeftChar and the first RightChar. For example, "[Rating]"
    ''' with '[' and ']' gives l = 0, i = 7 and Substring(1, 6) = "Rating". Without RightChar it
    ''' returns the text after LeftChar, and if neither character is found the input comes back
    ''' unchanged. With only LeftChar missing, l = -1 yields the text before RightChar. Nothing
    ''' gives "". The default RightChar is the null character.
    ''' </summary>
    Public Function FGetString(ByVal str As String, ByVal LeftChar As Char, Optional ByVal RightChar As Char = Nothing) As String
        Dim l, i As Integer

        If str Is Nothing Then
            str = ""
            GoTo e
        End If

        l = str.IndexOf(LeftChar)
        i = str.IndexOf(RightChar)
        If i = -1 Then
            If l <= -1 Then
                GoTo e
            End If
            str = str.Substring(l + 1)
        Else
            str = str.Substring(l + 1, i - l - 1)
        End If
e:      Return str
    End Function


    ''' <summary>
    ''' Sets path to the program's folder, ending with a path separator.
    ''' </summary>
    Sub FAppPath(ByRef path As String)
        path = Application.StartupPath
        If Not path.EndsWith(IO.Path.DirectorySeparatorChar) Then path = path & IO.Path.DirectorySeparatorChar
    End Sub

    ''' <summary>
    ''' Reads Key=Value under [Section] of an ini file; names match in any case. Value is set only
    ''' when the key is found, so a missing file or key leaves it as it was.
    ''' </summary>
    Sub FGetIniString(ByVal Section As String, ByVal Key As String, ByVal FileName As String, ByRef Value As String)
        Dim sLine As String
        Dim bSection As Boolean = False
        Dim iPos As Integer

        If Not IO.File.Exists(FileName) Then Exit Sub
        For Each sLine In IO.File.ReadAllLines(FileName, System.Text.Encoding.Default)
            sLine = Trim(sLine)
            iPos = sLine.IndexOf("="c)
            ' Each header line resets bSection, so only keys between the matching header and the
            ' next header count; lines before the first header are ignored.
            If sLine.StartsWith("[") Then
                bSection = String.Compare(FGetString(sLine, "["c, "]"c), Section, True) = 0
            ElseIf bSection And iPos > 0 Then
                If String.Compare(Trim(sLine.Substring(0, iPos)), Key, True) = 0 Then
                    Value = Trim(sLine.Substring(iPos + 1))
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Polls once a second, for up to DelayTime seconds, for a process whose name contains PrcName
    ''' to go away. It returns False if the process disappears or never ran. If it is still there
    ''' after the wait, Kill kills it and returns False; otherwise the result is True. For example,
    ''' DelayTime = 3 with the process staying up gives three checks and three seconds of sleep. A
    ''' DelayTime of 0 or less returns False without looking.
    ''' </summary>
    Function FCheckProcess(ByVal PrcName As String, ByVal DelayTime As Integer, ByVal Kill As Boolean) As Boolean
        Dim t As Integer = 0
        Dim m As Process = Nothing

        Do While t < DelayTime
            m = FGetProcess(PrcName)
            If m IsNot Nothing Then
                Threading.Thread.Sleep(1000)
                t = t + 1
            Else
                t = DelayTime
            End If
        Loop

        If m Is Nothing Then
            Return False
        Else
            If Kill = True Then
                m.Kill()
                Return False
            Else
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Matches a substring case-insensitively, so "note" also finds "notepad"; when several match,
    ''' the order from GetProcesses decides which is returned.
    ''' </summary>
    Function FGetProcess(ByVal PrcName As String) As Process
        Dim MyProcess As Process
        Dim li As Integer
        Dim MyProcesses As Process()

        PrcName = UCase(PrcName)
        MyProcesses = Process.GetProcesses()


        For Each MyProcess In MyProcesses
            li = InStr(UCase(MyProcess.ProcessName), PrcName)
            If li > 0 Then
                Return MyProcess
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' When a match is running, it is killed if Kill is set; otherwise Nothing is returned and no
    ''' second copy starts. The explicit Path is tried first, then PrcName.exe in the program
    ''' folder, and the result is Nothing when neither exists. Errors are rethrown with only the
    ''' process name.
    ''' </summary>
    Function FRunProcess(ByVal PrcName As String, ByVal Kill As Boolean, Optional ByVal Path As String = "", Optional ByVal Arguments As String = "") As Process
        Dim Exists As Boolean = False

        Try

            Dim MyProess As Process = FGetProcess(PrcName)
            If MyProess IsNot Nothing Then
                If Kill Then
                    MyProess.Kill()
                Else
                    Exists = True
                End If
            End If

            If Not Exists Then
                If Path <> "" AndAlso IO.File.Exists(Path) Then
                    MyProess = New Process()
                    MyProess.StartInfo.FileName = Path
                    MyProess.StartInfo.Arguments = Arguments
                    MyProess.Start()
                    Return MyProess

                End If

                Path = Application.StartupPath & "\" & PrcName & ".exe"
                If IO.File.Exists(Path) Then
                    MyProess = New Process()
                    MyProess.StartInfo.FileName = Path
                    MyProess.StartInfo.Arguments = Arguments
                    MyProess.Start()
                    Return MyProess

                End If
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception("Can not excute process : " & PrcName)
        End Try
    End Function

    ''' <summary>
    ''' Kills only the first match FGetProcess finds and reports whether one existed.
    ''' </summary>
    Function FKillProcess(ByVal PrcName As String) As Boolean
        Dim MyProess As Process = FGetProcess(PrcName)
        If MyProess IsNot Nothing Then
            MyProess.Kill()
            Return True
        Else
            Return False
        End If
    End Function

End Module
