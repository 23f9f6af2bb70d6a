''' <summary>
''' The program's connection to its database, through the registry values, as the program joins it.
''' </summary>
Public Class ConnectionTests

    <Fact>
    Public Sub WithNoRatingSettingsTheProgramClosesAndLeavesTheRecordPending()
        Using rig As New ProgramRig
            rig.RunSql("INSERT INTO CS1002 (CIRCDE, DATTME, AMBUPT) VALUES (@p0, @p1, @p2)", "A", "2026-01-05 10:00:00", "Y")

            rig.RunProgram()

            Assert.Equal("A", rig.RunSql("SELECT CIRCDE FROM CS1002").Rows(0)("CIRCDE"))
        End Using
    End Sub

End Class
