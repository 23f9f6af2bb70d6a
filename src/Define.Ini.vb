Option Strict Off
Imports System.Data.SqlClient

''' <summary>
''' Shared state for the form: the settings read from SyleTo.ini.
''' </summary>
Partial Module Define


    Public gConnStr As String
    Public gDataBase As String
    Public gPath As String

    Public gIniFileName As String

    ''' <summary>
    ''' Always returns True. A missing ini file or key leaves its value as it was, so the defaults
    ''' stay in effect.
    ''' </summary>
    Function FGetIniVariable() As Boolean

        Dim DBServer As String
        Dim LogID As String
        Dim Password As String

        Call Common.FAppPath(gPath)
        ' gPath must end with a path separator because the file name is appended directly.
        Call Common.FGetIniString("Database", "DBServer", gPath & "SyleTo.ini", DBServer)
        Call Common.FGetIniString("Database", "LogID", gPath & "SyleTo.ini", LogID)
        Call Common.FGetIniString("Database", "Password", gPath & "SyleTo.ini", Password)
        Call Common.FGetIniString("Database", "Data", gPath & "SyleTo.ini", gDataBase)
        Call Common.FGetIniString("Folder", "RatingData", gPath & "SyleTo.ini", gRatingDataFolder)
        Call Common.FGetIniString("Folder", "RatingExe", gPath & "SyleTo.ini", gRatingRttrFile)
        Call Common.FGetIniString("Application", "ProcessName", gPath & "SyleTo.ini", gProcessName)

        ' Values are joined unquoted, so none of them may contain a semicolon.
        gConnStr = "Data Source=" & DBServer & ";" & _
                   "Initial Catalog=" & gDataBase & ";" & _
                   "User ID=" & LogID & ";" & _
                   "Password=" & Password

        Return True

    End Function

End Module
