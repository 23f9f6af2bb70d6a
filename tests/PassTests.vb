Imports System.IO

''' <summary>
''' The program's pass over the pending records, run as users run it, with the rating engine
''' stand-in of stubs/ named in AS0012. That stand-in gives T = A + 60 * (L / M) ^ 2 for the conductor
''' temperature and Rk = M * (1 + 1 / hk) for the emergency ratings.
''' </summary>
Public Class PassTests

    Private Sub AddSetting(ByVal rig As ProgramRig, ByVal GRPCDE As String, ByVal GRPNME As String)
        rig.RunSql("INSERT INTO AS0012 (TBLCDE, FLDCDE, GRPCDE, GRPNME) VALUES (@p0, @p1, @p2, @p3)", "GLOBAL", "RATING", GRPCDE, GRPNME)
    End Sub

    Private Sub AddRecord(ByVal rig As ProgramRig, ByVal CIRCDE As String, ByVal DATTME As String, ByVal AMBUPT As String, ByVal MAXTMP As Double, ByVal AMBTMP As Double, ByVal LODAMP As Double)
        rig.RunSql("INSERT INTO CS1030 (CIRCDE, DATTME, MAXTMP, AMBTMP, LODAMP) VALUES (@p0, @p1, @p2, @p3, @p4)", CIRCDE, DATTME, MAXTMP, AMBTMP, LODAMP)
        rig.RunSql("INSERT INTO CS1002 (CIRCDE, DATTME, AMBUPT) VALUES (@p0, @p1, @p2)", CIRCDE, DATTME, AMBUPT)
    End Sub

    Private Sub AddCircuit(ByVal rig As ProgramRig, ByVal CIRCDE As String)
        rig.RunSql("INSERT INTO CD1002 (CIRCDE, CIRNME) VALUES (@p0, @p1)", CIRCDE, "Line " & CIRCDE)
        ProgramRig.WriteCrLf(rig.DataFolder & CIRCDE & "-CI.txt",
            "; conductor temperature input", "(" & CIRCDE & ")Line " & CIRCDE,
            "08.00 01/05 100.0 400.0", "09.00 01/05 110.0 400.0",
            "[AMBIENT]", "08.00 01/05 20.0", "09.00 01/05 21.0", "")
        ProgramRig.WriteCrLf(rig.DataFolder & CIRCDE & "-EI.txt", "; emergency hours", "1.0", "2.0", "4.0")
    End Sub

    Private Function ReadText(ByVal FileName As String) As String
        Return File.ReadAllText(FileName).TrimEnd(ControlChars.Cr, ControlChars.Lf)
    End Function

    <Fact>
    Public Sub PassRatesEachRecordedCircuitSavesTheResultsAndRollsTheInputFiles()
        Using rig As New ProgramRig
            AddSetting(rig, "DATA", rig.DataFolder)
            AddSetting(rig, "RTTR", ProgramRig.EnginePath)
            AddCircuit(rig, "A")
            AddCircuit(rig, "B")
            AddCircuit(rig, "C")
            AddCircuit(rig, "D")
            ' D's circuit block holds a single line, and its file ends with the [AMBIENT] block.
            ProgramRig.WriteCrLf(rig.DataFolder & "D-CI.txt", "(D)Line D", "09.00 01/05 110.0 400.0",
                "[AMBIENT]", "08.00 01/05 20.0", "09.00 01/05 21.0")
            AddRecord(rig, "A", "2026-01-05 10:00:00", "Y", 400, 22, 200)
            AddRecord(rig, "B", "2026-01-05 10:00:00", "N", 300, 18, 150)
            AddRecord(rig, "D", "2026-01-05 10:00:00", "Y", 400, 22, 200)
            ' C has a pending record but no load record.
            rig.RunSql("INSERT INTO CS1002 (CIRCDE, DATTME, AMBUPT) VALUES (@p0, @p1, @p2)", "C", "2026-01-05 10:00:00", "Y")

            rig.RunProgram()

            Dim results As DataTable = rig.RunSql("SELECT CIRCDE, CURLOD, CONTMP, AMBTMP, EMGDAT FROM CS1210 ORDER BY CIRCDE")
            Assert.Equal(3, results.Rows.Count)
            ' A: T = 22 + 60 * (200 / 400) ^ 2; R = 400 * (1 + 1 / h) for h = 1, 2, 4.
            Assert.Equal(New Object() {"A", 200.0, 37.0, 22.0, "EMGDAT 37.0,800.0,600.0,500.0"}, results.Rows(0).ItemArray)
            ' B leaves [AMBIENT] as it was: T = 21 + 60 * (150 / 300) ^ 2.
            Assert.Equal(New Object() {"B", 150.0, 36.0, 18.0, "EMGDAT 36.0,600.0,450.0,375.0"}, results.Rows(1).ItemArray)
            Assert.Equal("C", rig.RunSql("SELECT CIRCDE FROM CS1002").Rows.Cast(Of DataRow).Single()("CIRCDE"))
            Assert.Equal(String.Join(vbCrLf, "; conductor temperature input", "(A)Line A",
                "09.00 01/05 110.0 400.0", "10.00 01/05 200.0 400.0",
                "[AMBIENT]", "09.00 01/05 21.0", "10.00 01/05 22.0"), ReadText(rig.DataFolder & "A-CI.txt"))
            Assert.Equal(String.Join(vbCrLf, "; conductor temperature input", "(B)Line B",
                "09.00 01/05 110.0 400.0", "10.00 01/05 150.0 300.0",
                "[AMBIENT]", "08.00 01/05 20.0", "09.00 01/05 21.0"), ReadText(rig.DataFolder & "B-CI.txt"))
            Assert.Equal(String.Join(vbCrLf, "(D)Line D", "10.00 01/05 200.0 400.0",
                "[AMBIENT]", "09.00 01/05 21.0", "10.00 01/05 22.0"), ReadText(rig.DataFolder & "D-CI.txt"))

            ' A later pass rolls the file that this pass wrote.
            AddRecord(rig, "A", "2026-01-05 11:00:00", "Y", 400, 23, 100)
            rig.RunProgram()

            Assert.Equal(String.Join(vbCrLf, "; conductor temperature input", "(A)Line A",
                "10.00 01/05 200.0 400.0", "11.00 01/05 100.0 400.0",
                "[AMBIENT]", "10.00 01/05 22.0", "11.00 01/05 23.0"), ReadText(rig.DataFolder & "A-CI.txt"))
            Assert.Equal(4, rig.RunSql("SELECT CIRCDE FROM CS1210").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SyleToIniNamesTheDataFolderWhenTheDatabaseDoesNot()
        Using rig As New ProgramRig
            AddSetting(rig, "RTTR", ProgramRig.EnginePath)
            ProgramRig.WriteCrLf(Path.Combine(rig.ProgramFolder, "SyleTo.ini"), "[Folder]", "RatingData=" & rig.DataFolder)
            AddCircuit(rig, "A")
            AddRecord(rig, "A", "2026-01-05 10:00:00", "Y", 400, 22, 200)

            rig.RunProgram()

            Assert.Equal("EMGDAT 37.0,800.0,600.0,500.0", rig.RunSql("SELECT EMGDAT FROM CS1210").Rows(0)("EMGDAT"))
            Assert.Equal(0, rig.RunSql("SELECT CIRCDE FROM CS1002").Rows.Count)
        End Using
    End Sub

End Class
