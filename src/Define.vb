' Holds the program-wide settings and per-circuit working values, and loads them at startup.
' FGetGlobalVariable first calls FGetIniVariable. It then asks stored procedure AS0012S for the
' GLOBAL/RATING rows, which override the rating data folder and executable path; when a row is
' missing, the current value stays. The FGetGlobal* helpers share one lookup: the first row
' matching FLDCDE and GRPCDE, with the value taken from GRPNME.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

Partial Module Define
    Public gUpdateTime As String = "0"
    Public gRatingUse As Boolean = True
    Public gAmbientUpdate As String = "Y"
    Public gRatingDataFolder As String = "C:\GARVOVO\Data\"
    Public gRatingRttrFile As String = "C:\GARVOVO\CYMCAPRTR\CymcapRTR.exe"

    Public gDate As Date
    Public gProcessName As String 'runproces
    Public gEmergencyData As String

    ' The per-circuit fields from gCIRCDE down are overwritten for every record, so they only ever
    ' hold the circuit in progress.
    Public gCIRCDE As String
    Public gCIRNME As String
    Public gMAXTMP As Single   '本街計算許容最大電流,A.
    Public gAMBTMP As Single
    Public gCONTMP As Single   '導体温度上昇値 ℃
    Public gLODAMP As Single   '裕度 (%)

    ''' <summary>
    ''' Login and server settings; FGetServerinof fills the four Server fields and FOpenConnection
    ''' reads them.
    ''' </summary>
    Public gUserInfo As New clsInfo
    Public Class clsInfo
        Public Property UserID() As String
        Public Property UserName() As String
        Public Property PassWord() As String
        Public Property UserGubun() As String
        Public Property ServerDNS() As String
        Public Property ServerName() As String
        Public Property ServerID() As String
        Public Property ServerPass() As String
        Public Property LoginTime() As Date
        Public Property LogOutTime() As Date
    End Class

    ''' <summary>
    ''' Returns False when the query gives no rows, leaving the settings unchanged; throws when the
    ''' configured executable file does not exist.
    ''' </summary>
    Function FGetGlobalVariable() As Boolean
        Dim strNam() As String = {"TBLCDE", "FLDCDE"}
        Dim strVal() As Object = {"GLOBAL", "RATING"}
        Dim Tbl As DataTable
        Dim fi As System.IO.FileInfo

        Call FGetIniVariable()
        Try
            Tbl = Common.FGetTableFromStored("AS0012S", strVal, strNam)
            If Tbl.Rows.Count = 0 Then Return False

            gRatingDataFolder = FGetGlobalString(Tbl, "RATING", "DATA", gRatingDataFolder)
            gRatingRttrFile = FGetGlobalString(Tbl, "RATING", "RTTR", gRatingRttrFile)
            fi = New System.IO.FileInfo(gRatingRttrFile)
            If fi.Exists Then
                ' gProcessName is the file name without its last extension: "Tool.exe" gives
                ' "Tool" and "a.b.exe" gives "a.b". A name whose only dot is its first character
                ' is kept whole.
                If fi.Name.LastIndexOf(".") > 0 Then
                    gProcessName = Microsoft.VisualBasic.Left(fi.Name, fi.Name.LastIndexOf("."))
                Else
                    gProcessName = fi.Name
                End If
            Else
                Throw New Exception("File not found " & gRatingRttrFile)
            End If
            Tbl.Dispose()

            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    Private Function FGetGlobalString(ByVal tbl As DataTable, ByVal FLDCDE As String, ByVal GRPCDE As String, Optional ByVal str As String = "") As String
        Dim rows As DataRow() = tbl.Select(String.Format("FLDCDE = '{0}' and GRPCDE='{1}'", FLDCDE, GRPCDE))
        If rows.Length > 0 Then
            Return rows(0)("GRPNME").ToString()
        End If
        Return str
    End Function

    Private Function FGetGlobalNumber(ByVal tbl As DataTable, ByVal FLDCDE As String, ByVal GRPCDE As String, Optional ByVal Value As Double = 0) As Double
        Dim rows As DataRow() = tbl.Select(String.Format("FLDCDE = '{0}' and GRPCDE='{1}'", FLDCDE, GRPCDE))
        If rows.Length > 0 Then
            ' Double.Parse uses the current culture, so the stored decimal separator must match
            ' it.
            Return Double.Parse(rows(0)("GRPNME").ToString())
        End If
        Return Value
    End Function

    Private Function FGetGlobalInteger(ByVal tbl As DataTable, ByVal FLDCDE As String, ByVal GRPCDE As String, Optional ByVal Value As Integer = 0) As Integer
        Dim rows As DataRow() = tbl.Select(String.Format("FLDCDE = '{0}' and GRPCDE='{1}'", FLDCDE, GRPCDE))
        If rows.Length > 0 Then
            Return Integer.Parse(rows(0)("GRPNME").ToString())
        End If
        Return Value
    End Function

    Private Function FGetGlobalBoolean(ByVal tbl As DataTable, ByVal FLDCDE As String, ByVal GRPCDE As String, Optional ByVal Value As Boolean = False) As Boolean
        Dim rows As DataRow() = tbl.Select(String.Format("FLDCDE = '{0}' and GRPCDE='{1}'", FLDCDE, GRPCDE))
        If rows.Length > 0 Then
            ' Only "YES", in any case, counts as True; any other stored text gives False, and the
            ' default applies only when no row matches.
            If UCase(rows(0)("GRPNME").ToString) = "YES" Then Return True
            Return False
        End If
        Return Value
    End Function


End Module
