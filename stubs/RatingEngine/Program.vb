' A plain stand-in for the external rating engine that SyleTo runs, so that the program's pass can
' run here. It is not a thermal model: it takes the engine's arguments, reads its input files and
' writes result files in the form that SyleTo reads, with CRLF line ends.
'
'   conductor temperature run: RatingEngine CI CR CE CP -hide_pg
'   emergency run:             RatingEngine CI EI ER EE EP -hide_pg
'
' From the -CI file it takes the last data line of the circuit block, "HH.mm MM/dd L M" (the block
' starts at the line "(CODE)NAME"), and A, the last value of the [AMBIENT] block. The -EI file holds
' the emergency durations h1, h2, h3 ... in hours, as numbers on its lines (";" starts a comment).
' Every number it writes comes from one formula:
'
'   conductor temperature  T  = A + 60 * (L / M) ^ 2
'   emergency rating       Rk = M * (1 + 1 / hk)
'
' -CR: the line "(CODE)NAME,T"
' -EP: the line "EMGDAT T"
' -ER: for each duration k, the line "(CODE)NAME,k,hk,T,R1,R2,R3 ..."
' The error files (-CE, -EE) and -CP are not written. Numbers are written with one decimal.
Imports System.Globalization
Imports System.IO

Module Program

    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

    Function Main(ByVal args As String()) As Integer
        Dim circuit As String = "", lastCircuit As String() = Nothing, lastAmbient As String() = Nothing
        Dim section As String = ""
        Dim files As String() = args.Where(Function(arg) Not arg.StartsWith("-")).ToArray()
        For Each line As String In File.ReadAllLines(files(0))
            If line.StartsWith("(") Then
                section = "circuit"
                circuit = line.Trim()
            ElseIf line.StartsWith("[") Then
                section = line.Trim().ToUpperInvariant()
            ElseIf line <> "" AndAlso Char.IsDigit(line(0)) Then
                If section = "circuit" Then lastCircuit = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
                If section = "[AMBIENT]" Then lastAmbient = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            End If
        Next
        Dim L As Double = Double.Parse(lastCircuit(2), Invariant)
        Dim M As Double = Double.Parse(lastCircuit(3), Invariant)
        Dim A As Double = Double.Parse(lastAmbient(2), Invariant)
        Dim T As Double = A + 60 * (L / M) ^ 2

        If files.Length >= 5 Then
            Dim hours As New List(Of Double), h As Double
            For Each line As String In File.ReadAllLines(files(1))
                If line.TrimStart().StartsWith(";") Then Continue For
                For Each word As String In line.Split(New Char() {" "c, ","c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    If Double.TryParse(word, NumberStyles.Float, Invariant, h) Then hours.Add(h)
                Next
            Next
            Dim ratings As String = String.Join(",", hours.Select(Function(x) ToText(M * (1 + 1 / x))))
            Dim lines As New List(Of String)
            For k As Integer = 1 To hours.Count
                lines.Add(String.Format("{0},{1},{2},{3},{4}", circuit, k, ToText(hours(k - 1)), ToText(T), ratings))
            Next
            WriteCrLf(files(2), lines.ToArray())
            WriteCrLf(files(4), "EMGDAT " & ToText(T))
        Else
            WriteCrLf(files(1), circuit & "," & ToText(T))
        End If
        Return 0
    End Function

    Private Function ToText(ByVal value As Double) As String
        Return value.ToString("0.0", Invariant)
    End Function

    Private Sub WriteCrLf(ByVal fileName As String, ByVal ParamArray lines As String())
        File.WriteAllText(fileName, String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

End Module
