Option Strict Off
Imports System.Data.SqlClient

''' <summary>
''' Shared state for the form. The per-circuit fields from gCIRCDE down are overwritten for every
''' record, so they only ever hold the circuit in progress.
''' </summary>
Module Define


    Public gConnStr As String
    Public gDataBase As String
    Public gPath As String
    Public gRatingDataFolder As String
    Public gRatingRttrFile As String
    Public gProcessName As String

    Public gCIRCDE As String
    Public gCIRNME As String
    Public gUpdateTime As String
    Public gAmbientUpdate As String
    Public gDate As Date
    Public gAMBTMP As Single
    Public gMAXTMP As Single   '本街計算許容最大電流,A.
    Public gLODAMP As Single   '裕度 (%)
    Public gCONTMP As Single   '導体温度上昇値 ℃
    '---------------------------------------------------------------------

    Public gEmergencyData As String

    Public gIniFileName As String

    ''' <summary>
    ''' Always returns True, so a missing ini key leaves its value empty instead of stopping the
    ''' job.
    ''' </summary>
    Function FGetGlobalVariable() As Boolean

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
