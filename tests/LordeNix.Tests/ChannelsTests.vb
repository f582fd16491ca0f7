''' <summary>
''' The channels, servers and cards of the recorder tables.
''' </summary>
Public Class ChannelsTests
    Private ReadOnly users As New clsUsers

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from emptied tables plus the
    ''' servers, cards and channels that Db.Recorder inserts.
    ''' </summary>
    Public Sub New()
        Db.Reset()
        Db.Recorder()
    End Sub

    Private Shared Function Column(ByVal tb As DataTable, ByVal name As String) As String
        Return String.Join(",", tb.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString))
    End Function

    <Fact>
    Public Sub InitChannels_ForNoUserAndForOneUser()
        Db.Exec("Insert Into tblOfflineChannel (rsname, chname, chid, chCardN, chchannelnum) Values (@p0, @p1, @p2, @p3, @p4)", "REC1", "ch1", 100, 1, 1)
        ' Before any user id is set, InitChannels is expected to return the one row inserted into
        ' tblOfflineChannel.
        Assert.Equal("100", Column(users.InitChannels(), "chid"))

        users.Save("amy", "pw", enmSecurityUserLevel.Custom)
        users.Save("bob", "pw", enmSecurityUserLevel.Custom)
        Dim objects As New clsSecurityObjects
        ' User 1 gets a Channel object for channel 101 with access value 11, and user 2 gets one
        ' for channel 100. So user 1 is expected to see only 101, with its Ac column holding 11
        ' and its server, card and channel numbers (REC1, 1, 2) taken from the recorder rows.
        objects.Save("Channel", 11, 1, "", 101, "TelsacontactManager", 0)
        objects.Save("Channel", 1, 2, "", 100, "TelsacontactManager", 0)
        users.iUserId = 1
        Dim tb As DataTable = users.InitChannels()
        Assert.Equal("101", Column(tb, "chid"))
        Assert.Equal("REC1|ch2|1|2|11", String.Join("|", tb.Rows(0)("rsname"), tb.Rows(0)("chname"), tb.Rows(0)("chCardN"), tb.Rows(0)("chchannelnum"), tb.Rows(0)("Ac")))
    End Sub

    <Fact>
    Public Sub AllRegisteredChannels_AnswersChannelsServersAndCards()
        Dim ds As DataSet = users.AllRegisteredChannels()
        Assert.Equal("100,101,102,103", Column(ds.Tables(0), "chid"))
        Assert.Equal("REC1,REC1,REC1,REC2", Column(ds.Tables(0), "rsname"))
        Assert.Equal("REC1,REC2", Column(ds.Tables(1), "ServerName"))
        Assert.Equal("10,11,12", Column(ds.Tables(2), "cardid"))
    End Sub

    <Fact>
    Public Sub AllChannels_KeepsActiveServersAndInactiveCardsOnlyWhenAsked()
        ' With False, only channels on active server REC1 and active card 10 are expected (100,
        ' 101). True adds 102 on inactive card 11, but 103 stays out because its server REC2 is
        ' inactive.
        Dim ds As DataSet = users.AllChannels(False)
        Assert.Equal("100,101", Column(ds.Tables(0), "chid"))
        Assert.Equal("REC1", Column(ds.Tables(1), "ServerName"))
        Assert.Equal("10", Column(ds.Tables(2), "cardid"))
        ds = users.AllChannels(True)
        Assert.Equal("100,101,102", Column(ds.Tables(0), "chid"))
        Assert.Equal("10,11", Column(ds.Tables(2), "cardid"))
    End Sub
End Class
