' Processes queued rating requests one circuit at a time. For each pending row from CS1002S it
' loads the circuit's load and temperatures, rewrites that circuit's conductor-temperature input
' file, and runs the rating calculation for conductor temperature and then emergency analysis. The
' calculation runs through an external executable, with a library call added when the checkbox is
' set. It then parses the result files and saves the outcome through CS1210I. Form fields hold the
' per-circuit file paths, while circuit values pass between methods in module-level globals, so
' the steps in FExcuteRTTR must run in their listed order. The input file is edited as a list of
' lines: the oldest data line of a section is dropped and the new reading is placed at the
' section's end.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Data
Public Class FrmGarvovo


    ''' <summary>
    ''' Per-circuit file paths, rebuilt for every circuit in FExcuteRTTR before the run steps read
    ''' them; C files belong to the conductor-temperature run and E files to the emergency run.
    ''' </summary>
    Dim CondTemp_Input As String
    Dim Emergency_Input As String
    Dim CondTemp_Result As String
    Dim CondTemp_P As String
    Dim CondTemp_Error As String
    Dim Emergency_Result As String
    Dim Emergency_Error As String
    Dim Emergency_P As String

    ''' <summary>
    ''' The checkbox only sets the DLL flag; with these defaults each run launches the external
    ''' executable, and the library call is added when the box is checked.
    ''' </summary>
    Dim RunRTTR_DLL As Boolean = False
    Dim RunRTTR_EXE As Boolean = True
    '----------------------------------------------------------
    Private Sub FrmGarvovo_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        GC.Collect()
    End Sub

    Private Sub FrmGarvovo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.Visible = False
        Threading.Thread.Sleep(50)

        ' A False from FGetGlobalVariable closes the form without processing. If the timer is off,
        ' the form runs one pass and the Finally closes it, even after an exception; with the
        ' timer on, the form stays open.
        Try
            If FGetGlobalVariable() = True Then
                Me.chkRunRttr.Checked = RunRTTR_DLL
                If Me.timCheckNewData.Enabled = False Then
                    Call FExcuteRTTR()
                End If
            Else
                Me.Close()
            End If
        Catch ex As Exception
            ' Any exception from the run steps, such as a missing rating file or an unparsable
            ' result value, lands here and stops the remaining circuits of this pass.
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
        Finally
            If Me.timCheckNewData.Enabled = False Then
                Me.Close()
            End If
        End Try
    End Sub
    Private Sub FExcuteRTTR()
        Dim aSQLCmd As SqlCommand

        Dim aCircuit As DataTable
        Dim aCirRow As DataRow
        Me.labMessage.Text = "Finding new data ..."
        '==================================
        If Common.FCheckProcess(gProcessName, 60, True) = True Then
            Me.labMessage.Text = "SyleTo program not yet finished ! "
            Exit Sub
        End If
        '-----------------------------------------------
        aCircuit = Common.FGetTableFromStored("CS1002S", 30)
        For Each aCirRow In aCircuit.Rows
            gCIRCDE = aCirRow.Item("CIRCDE")
            gUpdateTime = aCirRow.Item("DATTME")
            gAmbientUpdate = aCirRow.Item("AMBUPT")
            '-------------------------------------------------------
            If Me.FGetCircuitData(gUpdateTime, gCIRCDE) = True Then
                Me.labMessage.Text = "Found new data ... " & "(" & gCIRCDE & ")" & gCIRNME
                ' gRatingDataFolder is joined directly to the name, so it must end with a path
                ' separator; for circuit code A01 this gives the folder followed by A01-CI.txt.
                CondTemp_Input = gRatingDataFolder & String.Format("{0}-CI.txt", gCIRCDE)
                CondTemp_Result = gRatingDataFolder & String.Format("{0}-CR.txt", gCIRCDE)
                CondTemp_Error = gRatingDataFolder & String.Format("{0}-CE.txt", gCIRCDE)
                CondTemp_P = gRatingDataFolder & String.Format("{0}-CP.txt", gCIRCDE)

                Emergency_Input = gRatingDataFolder & String.Format("{0}-EI.txt", gCIRCDE)
                Emergency_Result = gRatingDataFolder & String.Format("{0}-ER.txt", gCIRCDE)
                Emergency_Error = gRatingDataFolder & String.Format("{0}-EE.txt", gCIRCDE)
                Emergency_P = gRatingDataFolder & String.Format("{0}-EP.txt", gCIRCDE)
                '-------------------------------------------------------
                Call FExcuteConductTemp()
                Call FGetConductResultTemp()
                Call FExcuteEmergency()
                Call FGetEmergencyResult()
                Call FSaveToDB1210()
                Common.FExecStored("CS1002D", New Object() {gUpdateTime, gCIRCDE}, New String() {"DATTME", "CIRCDE"})
            End If
        Next
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Looks up the request by time and circuit code through CS1030S1 and copies the first row's
    ''' name, maximum temperature, ambient temperature and load into globals; no rows or any
    ''' exception gives False.
    ''' </summary>
    Private Function FGetCircuitData(ByVal DATTME As String, ByVal CIRCDE As String) As Boolean
        ' 讀取CD1002S.CIRNME 迴路名稱,語音顯示用
        Dim aColumn() As Object, aValue() As Object

        Dim aTable As DataTable

        aColumn = New Object() {"DATTME", "CIRCDE"}
        ReDim aValue(aColumn.Length - 1)

        Try
            aValue(0) = DATTME
            aValue(1) = CIRCDE
            aTable = Common.FGetTableFromStored("CS1030S1", aValue, aColumn, 30)
            If aTable.Rows.Count <= 0 Then
                Return False
            End If

            gCIRNME = aTable.Rows(0).Item("CIRNME")
            gMAXTMP = aTable.Rows(0).Item("MAXTMP")
            gAMBTMP = aTable.Rows(0).Item("AMBTMP")
            gLODAMP = aTable.Rows(0).Item("LODAMP")

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the input file with the new reading, then runs the calculation; when the executable
    ''' is launched, the method blocks and polls once a second until it exits, so the result file is
    ''' complete before FGetConductResultTemp reads it.
    ''' </summary>
    Private Function FExcuteConductTemp() As Boolean

        FSaveConductTempFile(CondTemp_Input)

        If RunRTTR_DLL = True Then
            Dim aVal As UShort

            aVal = Garvovo.GarvovoLib.RunConductorTemperatureAnalysis(CondTemp_Input, CondTemp_Result, CondTemp_Error)
        End If
        If RunRTTR_EXE = True Then
            Dim aParam As String

            aParam = CondTemp_Input & " " & CondTemp_Result & " " & CondTemp_Error & " " & CondTemp_P & " -hide_pg"
            Dim aExeProcess As Process = Common.FRunProcess(gProcessName, True, gRatingRttrFile, aParam)
            If aExeProcess IsNot Nothing Then
                Do While Not aExeProcess.HasExited = True
                    Threading.Thread.Sleep(1000)
                Loop
            End If

        End If

    End Function

    ''' <summary>
    ''' Reads the whole existing input file (FileMode.Open throws if it is missing), updates the
    ''' circuit's section and, when the ambient flag is Y, the [AMBIENT] section, then writes the
    ''' file back.
    ''' </summary>
    Private Function FSaveConductTempFile(ByVal ConductFile As String) As Boolean

        Dim aLineList As List(Of String)
        Dim aRow() As String
        Dim sName As String, sValue As String
        Dim sFormat As String, sFindIntervalName As String
        Dim iFindIntervalPosition As Integer

        Dim aFilStream As FileStream
        Dim rdFile As StreamReader

        aFilStream = New FileStream(ConductFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        rdFile = New StreamReader(aFilStream, System.Text.Encoding.Default)

        aLineList = New List(Of String)

        ' Example, with gDate at 14:05 on 3 March, load 512.34 and maximum temperature 90: the
        ' line becomes "14.05 03/03 512.3 90.0".
        sFormat = "{0:HH.mm} {1:MM}/{2:dd} {3:###0.0} {4:##0.0}"
        iFindIntervalPosition = 0
        aRow = Split(rdFile.ReadToEnd, vbCrLf)
        rdFile.Close()
        aFilStream.Close()

        For i As Integer = 0 To aRow.Length - 1
            aLineList.Add(aRow(i))
        Next

        gDate = gUpdateTime

        '---------------------------------------------------------------------------
        sFindIntervalName = "(" & gCIRCDE & ")" & gCIRNME
        sValue = String.Format(sFormat, gDate, gDate, gDate, gLODAMP, gMAXTMP)
        ' The returned index lets the ambient search start after the circuit section; when the
        ' circuit header is not found it is 0, so the ambient search starts from the top.
        iFindIntervalPosition = FUpdateTempList(aLineList, sFindIntervalName, sValue, iFindIntervalPosition)

        '-------------------------------------------------------------------------
        If gAmbientUpdate = "Y" Then
            sFindIntervalName = "[AMBIENT]"
            sFormat = "{0:HH.mm} {1:MM}/{2:dd} {3:##0.0}"
            sValue = String.Format(sFormat, gDate, gDate, gDate, gAMBTMP)
            iFindIntervalPosition = FUpdateTempList(aLineList, sFindIntervalName, sValue, iFindIntervalPosition)
        End If
        '-------------------------------------------------------------------
        Call FWriteFile(ConductFile, aLineList)
    End Function
    ''' <summary>
    ''' Skips empty, space-led and ";" lines; every other line overwrites gCONTMP, so the value from
    ''' the last data line is kept. A value Convert.ToSingle cannot parse throws after the Finally
    ''' closes the file.
    ''' </summary>
    Private Function FGetConductResultTemp() As Boolean
        Dim Key As String, sValue As String

        Dim aFilStream As FileStream
        Dim rdFile As StreamReader

        Dim sLine As String

        aFilStream = New FileStream(CondTemp_Result, FileMode.Open, FileAccess.Read, FileShare.Read)
        rdFile = New StreamReader(aFilStream, System.Text.Encoding.Default)

        Try
            Do Until rdFile.EndOfStream = True
                sLine = rdFile.ReadLine

                If FIsCommant(sLine) = True Then
                    Continue Do
                End If
                '--------------------------------------------------------------------
                Key = Common.FGetString(sLine, "("c, ")"c)
                sValue = Common.FGetString(sLine, ","c)
                gCONTMP = Convert.ToSingle(sValue)
            Loop
        Finally
            rdFile.Close()
            aFilStream.Close()
        End Try

    End Function
    ''' <summary>
    ''' Uses the conductor-temperature input file as well as the emergency files, so it runs after
    ''' FExcuteConductTemp has rewritten that file; like that step, it waits for the executable to
    ''' exit.
    ''' </summary>
    Private Function FExcuteEmergency() As Boolean


        If RunRTTR_DLL = True Then
            Dim aVal As Integer
            aVal = Garvovo.GarvovoLib.RunEmergencyAnalysis(CondTemp_Input, Emergency_Input, Emergency_Result, Emergency_Error)
        End If

        If RunRTTR_EXE = True Then
            Dim aParam As String
            aParam = CondTemp_Input & " " & Emergency_Input & " " & Emergency_Result & " " & Emergency_Error & " " & Emergency_P & " -hide_pg"
            Dim aExeProcess As Process = Common.FRunProcess(gProcessName, True, gRatingRttrFile, aParam)
            If aExeProcess IsNot Nothing Then
                Do While Not aExeProcess.HasExited = True
                    Threading.Thread.Sleep(1000)
                Loop
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' gEmergencyData starts as the first line of the P file, or -1 when that file is missing or
    ''' empty. Each non-empty result line then appends one field chosen by its second field: 1, 2 or
    ''' 3 selects the fifth, sixth or seventh field.
    ''' </summary>
    Private Function FGetEmergencyResult() As Boolean
        Dim aLineList As List(Of String)
        Dim arrStr() As String
        Dim aLine As String
        Dim iPos As Integer

        aLineList = Me.FGetListFromFile(Emergency_P)
        If aLineList IsNot Nothing AndAlso aLineList.Count > 0 Then
            gEmergencyData = aLineList(0)
        Else
            gEmergencyData = "-1"
        End If
        aLineList = Me.FGetListFromFile(Emergency_Result)
        For Each aLine In aLineList
            If aLine = "" Then
                Continue For
            End If
            arrStr = Split(aLine, ",")

            ' Example: a P line of 85.2 and a result line of x,2,a,b,c,d,e give 85.2,d.
            Select Case arrStr(1)
                Case "1"
                    gEmergencyData = gEmergencyData & "," & arrStr(4)
                Case "2"
                    gEmergencyData = gEmergencyData & "," & arrStr(5)
                Case "3"
                    gEmergencyData = gEmergencyData & "," & arrStr(6)
            End Select
            iPos = iPos + 1
        Next


    End Function

    ''' <summary>
    ''' Saves one row per processed request through CS1210I, with the time, circuit, load, computed
    ''' conductor temperature, ambient temperature and the joined emergency string.
    ''' </summary>
    Private Sub FSaveToDB1210()
        Dim aColumn() As String, aValue() As Object

        aColumn = New String() {"DATTME", "CIRCDE", "CURLOD", "CONTMP", "AMBTMP", "EMGDAT"}
        ReDim aValue(aColumn.Length - 1)

        aValue(0) = gUpdateTime
        aValue(1) = gCIRCDE
        aValue(2) = gLODAMP
        aValue(3) = gCONTMP
        aValue(4) = gAMBTMP
        aValue(5) = gEmergencyData

        Common.FExecStored("CS1210I", aValue, aColumn)
    End Sub

    '========================================================================
    Private Function FUpdateTempList(ByRef aLineList As List(Of String), ByVal IntervalName As String, _
                                        ByVal strNewTemp As String, ByVal StartPos As Integer) As Integer
        ' Finds the first line at or after StartPos that contains IntervalName; if none does,
        ' returns 0 with the list unchanged. Otherwise it removes the first non-comment line after
        ' the header, inserts strNewTemp before the first following line that does not start with
        ' a digit, and returns the index just past the inserted line.
        Dim i As Integer, bRead As Boolean = True
        Dim iStartPos As Integer, iArrPos As Integer

        iStartPos = StartPos
        For i = iStartPos To aLineList.Count - 1      ' 找小時區間
            If InStr(aLineList(i), IntervalName) > 0 Then
                Exit For
            End If
        Next
        If i = aLineList.Count Then
            Return 0
        End If

        i = i + 1
        iArrPos = 0
        ' The removal stops before the last list line, which is never removed.
        Do While bRead = True And i < aLineList.Count - 1
            If FIsCommant(aLineList(i)) = False Then
                aLineList.RemoveAt(i)
                bRead = False
            Else
                i = i + 1
            End If
        Loop
        '-----------------------------------
        bRead = True
        ' If no end line is found, the value is not inserted and the list length is returned.
        Do While bRead = True And i < aLineList.Count
            If FIsEndofSesion(aLineList(i)) = True Then
                aLineList.Insert(i, strNewTemp)
                bRead = False
            End If
            i = i + 1
        Loop
        '--------------------------------------------------
        Return i
    End Function
    '=====================================================================
    Private Function FIsCommant(ByVal strLine As String) As Boolean
        Dim sTemp As String

        sTemp = Trim(Strings.Left(strLine, 1))
        If sTemp = "" Or sTemp = ";" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Any line whose first character is not a digit ends a section, including empty and space-led
    ''' lines.
    ''' </summary>
    Private Function FIsEndofSesion(ByVal strLine As String) As Boolean
        Dim sTemp As String
        Dim bEnd As Boolean
        '------------------------------------------------------------
        sTemp = Trim(Strings.Left(strLine, 1))
        If sTemp >= "0" And sTemp <= "9" Then
            bEnd = False
        Else
            bEnd = True
        End If
        Return bEnd
    End Function
    ''' <summary>
    ''' FileMode.Create truncates the file. Writing stops right after the sixth empty line, so any
    ''' lines after it are dropped from the file.
    ''' </summary>
    Private Function FWriteFile(ByVal FileName As String, ByRef aLineList As List(Of String)) As Boolean

        Dim aFilStream As FileStream
        Dim wrFile As StreamWriter
        Dim iPos As Integer

        aFilStream = New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.Write)
        wrFile = New StreamWriter(aFilStream, System.Text.Encoding.Default)
        wrFile.NewLine = vbCrLf

        iPos = 0
        For Each aLine As String In aLineList
            wrFile.WriteLine(aLine)
            If aLine = "" Then
                iPos += 1
            End If
            If iPos > 5 Then
                Exit For
            End If

        Next

        wrFile.Close()
        aFilStream.Close()

    End Function

    Private Sub chkRunRttr_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRunRttr.CheckedChanged
        RunRTTR_DLL = Me.chkRunRttr.Checked
    End Sub

    ''' <summary>
    ''' Splits on CRLF only, so a trailing CRLF yields a final empty entry; any exception, such as a
    ''' missing file, returns Nothing instead of a list.
    ''' </summary>
    Function FGetListFromFile(ByVal FullName As String) As List(Of String)
        Dim sRow() As String
        Dim aFilStream As FileStream
        Dim rdFile As StreamReader

        Dim aLineList As List(Of String)
        Try
            aFilStream = New FileStream(FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
            rdFile = New StreamReader(aFilStream, System.Text.Encoding.Default)

            aLineList = New List(Of String)
            sRow = Split(rdFile.ReadToEnd, vbCrLf)
            rdFile.Close()
            aFilStream.Close()

            For iLine As Integer = 0 To sRow.Length - 1
                aLineList.Add(sRow(iLine))
            Next

            rdFile.Close()
            aFilStream.Close()
            Return aLineList
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
End Class
