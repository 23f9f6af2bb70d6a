''' <summary>
''' The public classes of clsDtsLists, used as a caller would.
''' </summary>
Public Class DtsListsTests

    Private Function NewChannel(ByVal Code As String, ByVal Name As String) As clsChannel
        Dim aChannel As New clsChannel
        aChannel.Code = Code
        aChannel.Name = Name
        aChannel.Progress = New ProgressBar
        aChannel.Progress.Maximum = 10
        Return aChannel
    End Function

    <Fact>
    Public Sub UnitListFindsUnitsAndChannelsAndTicksOnlyCurrentChannels()
        Dim aList As New clsDtsList
        For Each sCode As String In New String() {"D1", "D2"}
            Dim aDts As New clsDts
            aDts.Code = sCode
            aDts.Name = "Unit " & sCode
            aDts.AddChannle = NewChannel("C1", "North")
            aDts.AddChannle = NewChannel("C2", "South")
            aList.Add = aDts
        Next

        Assert.Same(aList(1), aList.FindDtsCode("D2"))
        Assert.Same(aList(0), aList.FindDtsName("Unit D1"))
        Assert.Same(aList(1)("C2"), aList.FindChannelCode("D2", "C2"))
        Assert.Same(aList(0)("C2"), aList.FindChannelName("Unit D1", "South"))
        Assert.Null(aList.FindChannelCode("D9", "C1"))

        aList(1).SetChannle = "C2"
        aList.AddTime()
        Assert.Equal(1, aList(0)("C1").Progress.Value)
        Assert.Equal(0, aList(0)("C2").Progress.Value)
        Assert.Equal(0, aList(1)("C1").Progress.Value)
        Assert.Equal(1, aList(1)("C2").Progress.Value)
    End Sub

    <Fact>
    Public Sub ReadOutOfAnotherChannelResetsBothBarsAndMakesItCurrent()
        Dim aDts As New clsDts
        aDts.AddChannle = NewChannel("C1", "North")
        aDts.AddChannle = NewChannel("C2", "South")
        aDts.AddChannle = NewChannel("C3", "East")
        aDts.SetChannle = "C2"
        aDts.AddTime()
        aDts.AddTime()
        aDts.AddTime()
        aDts("C3").Progress.Value = 4

        aDts.ReadOut("C3")

        Assert.Same(aDts("C3"), aDts.CurChannel)
        Assert.Equal(3, aDts("C2").Progress.Maximum)
        Assert.Equal(0, aDts("C2").Progress.Value)
        Assert.Equal(4, aDts("C3").Progress.Maximum)
        Assert.Equal(0, aDts("C3").Progress.Value)
        Assert.Equal(10, aDts("C1").Progress.Maximum)
    End Sub

    <Fact>
    Public Sub ZonesAreFoundByIndexCodeAndNameAndNextIntervalWraps()
        Dim aChannel As New clsChannel
        For i As Integer = 1 To 3
            Dim aInterval As New clsInterval
            aInterval.INTCDE = "Z" & i
            aInterval.INTNME = "Zone " & i
            aChannel.AddInterval = aInterval
        Next

        Assert.Equal("Z2", aChannel(1).INTCDE)
        Assert.Null(aChannel(3))
        Assert.Same(aChannel(2), aChannel.FindIntervalCode("Z3"))
        Assert.Same(aChannel(0), aChannel.FindIntervalName("Zone 1"))
        Assert.Null(aChannel.FindIntervalCode("Z9"))
        Assert.Same(aChannel(1), aChannel.NextInterval)
        Assert.Same(aChannel(2), aChannel.NextInterval)
        Assert.Same(aChannel(0), aChannel.NextInterval)
    End Sub

    <Fact>
    Public Sub PeakTemperatureCountsTheReadingThatEndsTheFiveMinuteWindow()
        Dim aInterval As New clsInterval
        aInterval.PRETMP_Add("2026-01-05 10:00:00", 90)
        aInterval.PRETMP_Add("2026-01-05 10:02:00", 50)
        aInterval.PRETMP_Add("2026-01-05 10:04:00", 40)
        aInterval.PRETMP_Add("2026-01-05 10:06:00", 30)
        ' The window starts at 10:01, so 10:00 ends it and still counts.
        Assert.Equal(90.0F, aInterval.PRETMP)

        aInterval.PRETMP_Add("2026-01-05 10:08:00", 20)
        ' Now 10:02 ends the window and 10:00 is dropped.
        Assert.Equal(50.0F, aInterval.PRETMP)
    End Sub

    <Fact>
    Public Sub ChannelUpdatedTimeIsCopiedToItsUnitAndTheUnitList()
        Dim aList As New clsDtsList
        Dim aDts As New clsDts
        aDts.ParantDtsList = aList
        aList.Add = aDts
        For Each sCode As String In New String() {"C1", "C2"}
            aDts.AddChannle = NewChannel(sCode, sCode)
            aDts(sCode).ParentDts = aDts
        Next

        aDts("C1").UpdatedTime = "2026-01-05 10:00"
        Assert.Equal("2026-01-05 10:00", aDts("C1").UpdatedTime)
        Assert.Equal("2026-01-05 10:00", aDts.UpdatedTime)
        Assert.Equal("2026-01-05 10:00", aList.UpdatedTime)

        ' The unit already has this time, so the second channel keeps its own.
        aDts("C2").UpdatedTime = "2026-01-05 10:00"
        Assert.Null(aDts("C2").UpdatedTime)
    End Sub

    <Fact>
    Public Sub ServerListAddsIndexesAndClears()
        Dim aList As New clsServerList
        Dim aFirst As New clsServer
        Dim aSecond As New clsServer
        aList.Add(aFirst)
        aList.Add(aSecond)
        Assert.Same(aFirst, aList(0))
        Assert.Same(aSecond, aList(1))

        aList.Clear()
        Assert.Throws(Of NullReferenceException)(Function() aList(0))
        aList.Add(aSecond)
        Assert.Same(aSecond, aList(0))
    End Sub

End Class
