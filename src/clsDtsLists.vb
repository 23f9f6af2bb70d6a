' Holds the in-memory model for a client session, a list of database servers and a four-level
' hierarchy: a DTS list, its DTS units, their channels and the channels' intervals. Every level
' keeps its children in an array grown one slot at a time by ReDim Preserve, plus a Count. Lookups
' scan linearly by code or name and return Nothing when nothing matches. A timer-style tick
' (AddTime) runs from the list to every DTS, and each DTS passes it only to its current channel,
' which advances a WinForms progress bar; ReadOut resets the bar and can switch the current
' channel. Setting a channel's UpdatedTime also writes the value to its parent DTS and list, so
' ParentDts and ParantDtsList must be wired first. Intervals keep the last ten timed temperature
' readings to derive PRETMP.
Option Strict Off
Option Explicit On
Public Module clsDtsLists

#Region "客戶端信息"

    ''' <summary>
    ''' Property bag for one client login: user identity and password, the server credentials used
    ''' and login/logout times; nothing is validated or derived.
    ''' </summary>
    Public Class clsInfo
        Private mUserID As String
        Private mUserName As String
        Private mPassWord As String
        Private mUserGubun As String
        Private mServerDNS As String
        Private mServerName As String
        Private mServerID As String
        Private mServerPass As String
        Private mLoginTime As Date
        Private mLogOutTime As Date

        Public Property UserID() As String
            Get
                UserID = mUserID
            End Get
            Set(ByVal Value As String)
                mUserID = Value
            End Set
        End Property



        Public Property UserName() As String
            Get
                UserName = mUserName
            End Get
            Set(ByVal Value As String)
                mUserName = Value
            End Set
        End Property

        Public Property PassWord() As String
            Get
                PassWord = mPassWord
            End Get
            Set(ByVal Value As String)
                mPassWord = Value
            End Set
        End Property

        Public Property UserGubun() As String
            Get
                UserGubun = mUserGubun
            End Get
            Set(ByVal Value As String)
                mUserGubun = Value
            End Set
        End Property

        Public Property ServerDNS() As String
            Get
                ServerDNS = mServerDNS
            End Get
            Set(ByVal Value As String)
                mServerDNS = Value
            End Set
        End Property

        Public Property ServerName() As String
            Get
                ServerName = mServerName
            End Get
            Set(ByVal Value As String)
                mServerName = Value
            End Set
        End Property

        Public Property ServerID() As String
            Get
                ServerID = mServerID
            End Get
            Set(ByVal Value As String)
                mServerID = Value
            End Set
        End Property

        Public Property ServerPass() As String
            Get
                ServerPass = mServerPass
            End Get
            Set(ByVal Value As String)
                mServerPass = Value
            End Set
        End Property

        Public Property LoginTime() As Date
            Get
                LoginTime = mLoginTime
            End Get
            Set(ByVal Value As Date)
                mLoginTime = Value
            End Set
        End Property

        Public Property LogOutTime() As Date
            Get
                LogOutTime = mLogOutTime
            End Get
            Set(ByVal Value As Date)
                mLogOutTime = Value
            End Set
        End Property

    End Class
#End Region

#Region "服务器列表"

    ''' <summary>
    ''' Server collection whose array is exactly Count long, so any index from Count upward throws
    ''' IndexOutOfRangeException, and after Clear, or before the first Add, any index throws
    ''' NullReferenceException.
    ''' </summary>
    Public Class clsServerList

        Dim aServer() As clsServer
        Dim Count As Integer = 0
        ''' <summary>
        ''' Drops the whole array rather than blanking entries, so the next Add starts again at slot
        ''' 0.
        ''' </summary>
        Public Sub Clear()
            Count = 0
            aServer = Nothing
        End Sub
        Public Sub Add(ByVal Server As clsServer)
            ' ReDim Preserve copies the array into one whose upper bound is Count; e.g. with Count
            ' 2 the new array has three slots and the server goes into slot 2.
            ReDim Preserve aServer(Count)
            aServer(Count) = Server
            Count = Count + 1
        End Sub
        Default Public ReadOnly Property Servers(ByVal i As Integer) As clsServer
            Get
                Servers = aServer(i)
            End Get
        End Property
    End Class
#End Region

#Region "服务器信息"
    Public Class clsServer
        Private mServerDNS As String
        Private mServerName As String
        Private mServerID As String
        Private mServerPass As String
        ''' <summary>
        ''' Each server starts with its own new, unopened SqlConnection; the Connection setter can
        ''' replace it with a shared one.
        ''' </summary>
        Private mConnection As New Data.SqlClient.SqlConnection()

        Public Property ServerDNS() As String
            Get
                ServerDNS = mServerDNS
            End Get
            Set(ByVal Value As String)
                mServerDNS = Value
            End Set
        End Property

        Public Property ServerName() As String
            Get
                ServerName = mServerName
            End Get
            Set(ByVal Value As String)
                mServerName = Value
            End Set
        End Property

        Public Property ServerID() As String
            Get
                ServerID = mServerID
            End Get
            Set(ByVal Value As String)
                mServerID = Value
            End Set
        End Property

        Public Property ServerPass() As String
            Get
                ServerPass = mServerPass
            End Get
            Set(ByVal Value As String)
                mServerPass = Value
            End Set
        End Property

        Public Property Connection() As Data.SqlClient.SqlConnection
            Get
                Connection = mConnection
            End Get
            Set(ByVal Value As Data.SqlClient.SqlConnection)
                mConnection = Value
            End Set
        End Property


    End Class
#End Region

    ''' <summary>
    ''' Top of the hierarchy; Count and aDtsList are public and grow together through the write-only
    ''' Add property, used as list.Add = dts.
    ''' </summary>
    Public Class clsDtsList

        Public Count As Integer = 0
        Public aDtsList() As clsDts 'Collection
        Public UpdatedTime As String
        ''' <summary>
        ''' Private and never changed in this class, so CurDts always returns the first DTS added.
        ''' </summary>
        Private CurIndex As Integer = 0
        Private i As Integer = 0
        Public WriteOnly Property Add() As clsDts
            Set(ByVal Value As clsDts)
                ' Same one-slot growth as the server list: the array's upper bound equals the old
                ' Count.
                ReDim Preserve aDtsList(Count)
                aDtsList(Count) = Value
                Count = Count + 1



            End Set
        End Property

        Default Public ReadOnly Property Dts(ByVal Index As Integer) As clsDts
            Get
                Return aDtsList(Index)
            End Get
        End Property

        Public ReadOnly Property CurDts() As clsDts
            Get
                Return aDtsList(CurIndex)
            End Get
        End Property

        ''' <summary>
        ''' Returns the first DTS whose Code matches; before any Add, aDtsList is Nothing and the
        ''' For Each throws NullReferenceException.
        ''' </summary>
        Public ReadOnly Property FindDtsCode(ByVal sDtsCode As String) As clsDts
            Get
                Dim aDts As clsDts
                For Each aDts In aDtsList
                    If aDts.Code = sDtsCode Then
                        Return aDts
                    End If
                Next
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Two-step lookup: finds the DTS by name, then the channel inside it by name; Nothing if
        ''' either step misses.
        ''' </summary>
        Public ReadOnly Property FindChannelName(ByVal sDtsName As String, ByVal sChannelName As String) As clsChannel
            Get
                Dim aChannel As clsChannel = Nothing
                Dim aDts As clsDts = FindDtsName(sDtsName)
                If Not aDts Is Nothing Then
                    aChannel = aDts.FindChannelName(sChannelName)
                End If
                Return aChannel
            End Get
        End Property
        ''' <summary>
        ''' Same as FindChannelName, but matches on codes at both levels.
        ''' </summary>
        Public ReadOnly Property FindChannelCode(ByVal sDtsCode As String, ByVal sChannelCode As String) As clsChannel
            Get
                Dim aChannel As clsChannel = Nothing
                Dim aDts As clsDts = FindDtsCode(sDtsCode)
                If Not aDts Is Nothing Then
                    aChannel = aDts.FindChannelCode(sChannelCode)
                End If
                Return aChannel
            End Get
        End Property

        Public ReadOnly Property FindDtsName(ByVal sDtsName As String) As clsDts
            Get
                Dim aDts As clsDts
                For Each aDts In aDtsList
                    If aDts.Name = sDtsName Then
                        Return aDts
                    End If
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' One tick for the whole list: each DTS passes it only to its own current channel, so the
        ''' other channels' bars stay still.
        ''' </summary>
        Public Sub AddTime()
            For i As Integer = 0 To Count - 1
                aDtsList(i).AddTime()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One DTS unit and its channels; CurChanelIndex selects the active channel that receives ticks
    ''' and resets.
    ''' </summary>
    Public Class clsDts

        Public ParantDtsList As clsDtsLists.clsDtsList
        Public Server As clsServer
        Public Code As String
        Public Name As String
        Public UpdatedTime As String
        Public aChannelList() As clsChannel
        Public CurChanelIndex As Integer = 0
        Public Count As Integer = 0

        Public MeasureID As Integer


        Public WriteOnly Property AddChannle() As clsChannel
            Set(ByVal Value As clsChannel)
                ' Stamps the channel with its array position before storing it, which lets ReadOut
                ' jump straight to it; e.g. the third channel added gets Index 2.
                Value.Index = Count

                ReDim Preserve aChannelList(Count)
                aChannelList(Count) = Value
                Count = Count + 1
            End Set
        End Property

        Public WriteOnly Property SetChannle() As String
            Set(ByVal Value As String)
                Dim i As Integer
                ' Scans every channel without stopping, so if codes repeat, the last match wins;
                ' with no match, CurChanelIndex keeps its old value.
                For i = 0 To aChannelList.Length - 1
                    If aChannelList(i).Code = Value Then
                        CurChanelIndex = i
                    End If
                Next

            End Set
        End Property

        Public ReadOnly Property CurChannel() As clsChannel
            Get
                Return aChannelList(CurChanelIndex)
            End Get

        End Property

        ''' <summary>
        ''' Default property, so dts(code) resolves a channel by code; returns the first match or
        ''' Nothing.
        ''' </summary>
        Default Public ReadOnly Property FindChannelCode(ByVal Code As String) As clsChannel
            Get
                Dim aChannel As clsChannel
                For Each aChannel In aChannelList
                    If aChannel.Code = Code Then
                        Return aChannel
                    End If
                Next
                Return Nothing
            End Get

        End Property

        Public ReadOnly Property FindChannelName(ByVal Name As String) As clsChannel
            Get
                Dim aChannel As clsChannel
                For Each aChannel In aChannelList
                    If aChannel.Name = Name Then
                        Return aChannel
                    End If
                Next
                Return Nothing
            End Get

        End Property

        ''' <summary>
        ''' Resets the current channel's bar; if the code names another channel, that channel is
        ''' also reset and becomes current.
        ''' </summary>
        Public Sub ReadOut(ByVal code As String)
            If code = aChannelList(CurChanelIndex).Code Then
                aChannelList(CurChanelIndex).ResetChannel()
            Else
                aChannelList(CurChanelIndex).ResetChannel()
                ' If no channel has this code, FindChannelCode returns Nothing and the next line
                ' throws NullReferenceException, after the old current channel has already been
                ' reset.
                Dim aChannel As clsChannel = FindChannelCode(code)
                aChannel.ResetChannel()
                CurChanelIndex = aChannel.Index
            End If


        End Sub

        ''' <summary>
        ''' Only the current channel ticks; switching channels is done by ReadOut or SetChannle.
        ''' </summary>
        Public Sub AddTime()
            aChannelList(CurChanelIndex).AddTime()
        End Sub
        Public ReadOnly Property GetCurChannel() As clsChannel
            Get
                Return aChannelList(CurChanelIndex)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One measurement channel; Progress must be assigned before MaxValue, AddTime or ResetChannel
    ''' are used, since all of them dereference it.
    ''' </summary>
    Public Class clsChannel
        Public ParentDts As clsDtsLists.clsDts
        Public Code As String
        Public Name As String
        Public Enable As Boolean = True

        Public GridRow As Integer
        Public Index As Integer
        Public CurIntervalNo As Integer = 0  '当前分区号
        Public StartDist As Single  '起始点
        Public Length As Single     '长度
        Public Scale As Single
        Public PointNumber As Integer
        Public DataSng() As Single
        Public Progress As Windows.Forms.ProgressBar
        Private mUpdatedTime As String
        Public IntervalCount As Integer = 0
        Public aIntervalList() As clsInterval

        ''' <summary>
        ''' Indices at or past the array length give Nothing instead of throwing, but a negative
        ''' index or an unfilled array still throws.
        ''' </summary>
        Default Public ReadOnly Property GetInterval(ByVal i As Integer) As clsInterval
            Get
                If i < aIntervalList.Length Then
                    Return aIntervalList(i)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Matches on INTCDE and returns the first hit or Nothing.
        ''' </summary>
        Public ReadOnly Property FindIntervalCode(ByVal Code As String) As clsInterval
            Get
                Dim aInterval As clsInterval
                For Each aInterval In Me.aIntervalList
                    If aInterval.INTCDE = Code Then
                        Return aInterval
                    End If
                Next
                Return Nothing
            End Get
        End Property


        ''' <summary>
        ''' Matches on INTNME and returns the first hit or Nothing.
        ''' </summary>
        Public ReadOnly Property FindIntervalName(ByVal Name As String) As clsInterval
            Get
                Dim aInterval As clsInterval
                For Each aInterval In Me.aIntervalList
                    If aInterval.INTNME = Name Then
                        Return aInterval
                    End If
                Next
                Return Nothing
            End Get
        End Property
        Public Property UpdatedTime() As String

            Get
                Return mUpdatedTime
            End Get
            Set(ByVal value As String)
                ' The value is kept only when ParentDts is set and differs from the parent's time.
                ' If a sibling channel already pushed the same time, this channel keeps its old
                ' mUpdatedTime. ParantDtsList must be set, or this throws NullReferenceException.
                If Not ParentDts Is Nothing Then
                    If Not ParentDts.UpdatedTime = value Then
                        ParentDts.UpdatedTime = value
                        ParentDts.ParantDtsList.UpdatedTime = value
                        mUpdatedTime = value
                    End If
                End If
            End Set
        End Property
    
        ''' <summary>
        ''' Reads and writes the bar's Maximum directly; the channel stores no separate copy.
        ''' </summary>
        Public Property MaxValue() As Integer
            Get
                Return Progress.Maximum
            End Get
            Set(ByVal value As Integer)
                Progress.Maximum = value
            End Set
        End Property
        ''' <summary>
        ''' Does nothing when the channel is disabled.
        ''' </summary>
        Public Sub AddTime()
            If Not Enable = False Then
                ' A ProgressBar throws if Value is set above Maximum, so a full bar is stretched
                ' by one instead; e.g. Max 10 and Value 10 become 11 and 11, while Value 4 just
                ' becomes 5.
                If Progress.Maximum = Progress.Value Then
                    Progress.Maximum += 1
                    Progress.Value = Progress.Maximum
                Else
                    Progress.Value += 1
                End If
            End If
        End Sub
        ''' <summary>
        ''' Shrinks Maximum to the ticks reached so far, then zeroes Value, so the next run is
        ''' scaled to the last one; e.g. Max 20, Value 12 becomes Max 12, Value 0.
        ''' </summary>
        Public Sub ResetChannel()
            If Progress.Maximum > Progress.Value Then
                Progress.Maximum = Progress.Value
            End If

            Progress.Value = 0
        End Sub

        Public WriteOnly Property AddInterval() As clsInterval
            Set(ByVal value As clsInterval)
                ' Same one-slot growth as the other collections; IntervalCount is the next free
                ' slot.
                ReDim Preserve aIntervalList(IntervalCount)
                aIntervalList(IntervalCount) = value
                IntervalCount = IntervalCount + 1
            End Set
        End Property

        ''' <summary>
        ''' Returns the interval at CurIntervalNo without moving; throws if no interval has been
        ''' added.
        ''' </summary>
        Public ReadOnly Property CurInterval() As clsInterval
            Get
                Return aIntervalList(CurIntervalNo)
            End Get
        End Property

        ''' <summary>
        ''' Each read advances the position and wraps to 0 after the last interval; e.g. with three
        ''' intervals and CurIntervalNo 2, it returns interval 0.
        ''' </summary>
        Public ReadOnly Property NextInterval() As clsInterval
            Get
                CurIntervalNo = CurIntervalNo + 1
                If CurIntervalNo >= IntervalCount Then
                    CurIntervalNo = 0
                End If
                Return aIntervalList(CurIntervalNo)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One zone of a channel: configuration, the latest temperatures and per-zone lists; only
    ''' aAMPARE is preallocated (twelve slots, 0 to 11), and the other arrays stay Nothing until
    ''' assigned.
    ''' </summary>
    Public Class clsInterval
        Public ParentChannel As clsDtsLists.clsChannel '父通道
        Public cZone As Object  '分区数据

        Public Visable As Boolean = True
        Public GridRow As Integer
        Public INTCDE As String  '分区编码
        Public INTNME As String '分区名称
        Public OPTSTR As Single '分区开始位置
        Public OPTEND As Single '分区结束位置
        Public CBLSTR As Single
        Public CBLEND As Single
        Public OPRATE As Single '相变率
        Public OFFSET As Single '从第一个点到第二个点之间的距离
        Public ARMGRP As String  '盘管铠装信息
        Public REMARK As String
        Public LENGTH As Single  '光纤长度
        Public LASPOW As Single '激光强度
        Public MINTMP As Single '该分区的最低温度
        Public MINDST As Single '最低温度起始点
        Public MAXTMP As Single '该分区的最高温度
        Public OPTDST As Single '最高温度点
        Public CBLDST As Single '从最高温度点到第一个相变点之间的距离
        Public cWarning As Object  '分区的预警数据
        Public aCONTMP() As Single '瞬时温度列表
        Public aINSTMP() As Single '过电流温度列表
        Public aSHETMP() As Single '护层温度列表
        Public aARMTMP() As Single '铠装盘管温度列表
        Public aOUTTMP() As Single '户外温度列表
        Public aAMPARE() As Single = New Single(11) {} '电流列表

        Public CURLOD As Single '负载
        Public CONTMP As Single '瞬时温度
        Public INSTMP As Single '过电流温度
        Public SHETMP As Single '护层温度
        Public ARMTMP As Single '铠装盘管温度
        Public OUTTMP As Single '户外温度
        Public PRETMP As Single '老化温度

        Dim mPRETMP_Count As Integer = 0
        ''' <summary>
        ''' Reading history with slot 0 newest: aPRETME holds the times and aPRETMP the matching
        ''' temperatures, and a reading in slot 9 drops off when a new one arrives.
        ''' </summary>
        Dim aPRETME(9) As Date
        Dim aPRETMP(9) As Single

        ''' <summary>
        ''' Unused time slots are set to Date.MaxValue so that the five-minute cutoff test in
        ''' PRETMP_Get is never true for them; only real readings can stop the scan.
        ''' </summary>
        Public Sub New()
            For i As Int16 = 0 To 9
                aPRETME(i) = Date.MaxValue
            Next
        End Sub

        Public Sub PRETMP_Add(ByVal strDate As String, ByVal Temp As Single)
            ' CDate parses with the current culture; a string it cannot parse throws before the
            ' history is touched.
            Dim dteNew As Date = CDate(strDate)

            ' Shifts from slot 8 down to 0 so each entry is copied before it is overwritten; going
            ' upward would copy slot 0 into every slot.
            For i As Integer = 8 To 0 Step -1
                aPRETME(i + 1) = aPRETME(i)
                aPRETMP(i + 1) = aPRETMP(i)
            Next i
            aPRETME(0) = dteNew
            aPRETMP(0) = Temp
            ' Sets PRETMP to the highest temperature from the new reading back to the first
            ' earlier reading at or before five minutes before it.
            PRETMP = PRETMP_Get(dteNew.AddMinutes(-5), Temp)
        End Sub

        ''' <summary>
        ''' Starts from the new temperature and walks older slots, taking the larger value. The slot
        ''' that meets the cutoff is still compared before the loop exits. E.g. readings of 30 at
        ''' 10:00 and 35 at 10:03, with 32 at 10:06, give a cutoff of 10:01, so slot 1 gives 35,
        ''' slot 2 (10:00) is compared and stops the scan, and the result is 35.
        ''' </summary>
        Private Function PRETMP_Get(ByVal d As Date, ByVal Temp As Single) As Single
            Dim i As Integer
            PRETMP_Get = Temp
            For i = 1 To 9
                If PRETMP_Get < aPRETMP(i) Then PRETMP_Get = aPRETMP(i)
                If d >= aPRETME(i) Then Exit For
            Next

        End Function

    End Class


End Module
