''' <summary>
''' Log-in and rights, record-list filters, access values, the Persian date.
''' </summary>
Public Class SecurityTests
    Private ReadOnly users As New clsUsers
    Private ReadOnly objects As New clsSecurityObjects

    Public Sub New()
        Db.Reset()
    End Sub

    <Fact>
    Public Sub InitUsers_LoadsTheRightsOfEachLevel()
        ' The test expects the four users to get ids 1 to 4 in this order, so id - 1 is each
        ' user's level.
        For Each level As enmSecurityUserLevel In {enmSecurityUserLevel.Guest, enmSecurityUserLevel.Limited, enmSecurityUserLevel.Admin, enmSecurityUserLevel.Custom}
            users.Save(level.ToString, "pw", level)
        Next
        ' Only the Custom user (id 4) gets a FAX object, with value 0. Its record list has no
        ' object, so GetAccess gives -1, which IsAccessed grants (see
        ' IsAccessed_ReadsOneModeADigit), and fax read is denied: expected {True, True, False}.
        objects.Save(clsSecurityManager.FAX, 0, 4, "", 0, "p", 0)
        Dim expected = {({False, False, False}), ({True, False, False}), ({True, True, True}), ({True, True, False})}
        For id As Integer = 1 To 4
            Dim security As New clsSecurityManager
            Assert.True(security.InitUsers(id))
            Dim info As TUserInfo = security.m_UserInfo
            Assert.Equal(CType(id - 1, enmSecurityUserLevel), info.iLevel)
            ' The loaded user name is expected in upper case, although the levels were saved in
            ' mixed case.
            Assert.Equal(CType(id - 1, enmSecurityUserLevel).ToString.ToUpper, security.sUserName)
            Assert.Equal(expected(id - 1), {info.bAccessToSetting, info.bAccessToRRecordsList, info.bAccessToRFax})
        Next
        ' An id with no user makes InitUsers return False.
        Assert.False(New clsSecurityManager().InitUsers(99))
    End Sub

    ' A custom user (1) whose objects allow part of each list; REC1 card 1 channel 2 (101) is denied.
    Private Sub CustomUser()
        Db.Recorder()
        users.Save("amy", "pw", enmSecurityUserLevel.Custom)
        ' Value 1101 read digit by digit: Read (1) set, Write (10) clear, Delete (100) set, Play
        ' (1000) set. GetUserAccesses_ReadsTheObjectsAndSavesTheChannelIds checks this list.
        objects.Save(clsSecurityManager.RECORDSLIST, 1101, 1, "", 0, "p", 0)
        objects.Save(clsSecurityManager.FAX, 1, 1, "", 0, "p", 0)
        ' 11 grants phone-book read and write but not delete, and 10000 below grants CreateUser
        ' only. RLSTATUS 2 has no read digit, so RLStatus is denied.
        objects.Save(clsSecurityManager.PHONEBOOK, 11, 1, "", 0, "p", 0)
        objects.Save(clsSecurityManager.SECURITY, 10000, 1, "", 0, "p", 0)
        objects.Save(clsSecurityManager.RLSTATUS, 2, 1, "", 0, "p", 0)
        objects.Save("CARTABLS", 0, 1, "5~True~False~False~True|7~False~True~False~False", 0, "p", 0)
        ' The CHANNELS text has no channel ids. Reading the user's rights looks them up from the
        ' recorder rows (100, 101) and writes the list back with them appended.
        objects.Save("CHANNELS", 4, 1, "REC1~1~1~True|REC1~1~2~False", 0, "p", 0)
    End Sub

    <Fact>
    Public Sub GetUserAccesses_ReadsTheObjectsAndSavesTheChannelIds()
        CustomUser()
        Dim security As New clsSecurityManager
        Dim info As TUserInfo = security.GetUserAccesses("1", Nothing)
        Assert.Equal({True, False, True, True}, {info.bAccessToRRecordsList, info.bAccessToWRecordsList, info.bAccessToDRecordsList, info.bAccessToPRecordsList})
        Assert.Equal({True, True, False}, {info.bAccessToRPhoneBook, info.bAccessToWPhoneBook, info.bAccessToDPhoneBook})
        Assert.Equal({True, False, False, True}, {info.bAccessToCreateUser, info.bAccessToRemoveUser, info.bAccessToRLStatus, info.bAccessToCartables})
        Assert.Equal({"5", "7"}, info.arCartabls.Select(Function(c) c.m_sId))
        Assert.True(info.arCartabls(0).m_bPlay)
        ' The first read has appended each channel's id from the recorder rows.
        Assert.Equal("REC1~1~1~True~100|REC1~1~2~False~101", objects.GetAdvAccess(1, "CHANNELS"))
        ' Read again from the list saved back, the second channel stays inactive.
        info = security.GetUserAccesses("1", Nothing)
        Assert.Equal({100, 101}, info.arChannels.Select(Function(c) c.m_nChannelId))
        Assert.Equal({True, False}, info.arChannels.Select(Function(c) c.m_bActive))
    End Sub

    <Fact>
    Public Sub InitUsers_TurnsTheChannelListIntoChannelObjects()
        CustomUser()
        Dim security As New clsSecurityManager
        Assert.True(security.InitUsers(1))
        Assert.Equal(enmSecurityUserLevel.Custom, security.m_UserInfo.iLevel)
        ' After InitUsers, the CHANNELS text is expected empty, and its entries are expected as
        ' CHANNELID objects, with level 1 for the active channel and 0 for the inactive one.
        Assert.Equal("", objects.GetAdvAccess(1, "CHANNELS"))
        Dim rows = security.m_UserInfo.tbChannels.Rows.Cast(Of DataRow).Select(Function(r) r("iObjectId") & "=" & r("iAccessLevel"))
        Assert.Equal({"100=1", "101=0"}, rows)
    End Sub

    <Fact>
    Public Sub Filters_FollowTheRightsOfTheLogIn()
        CustomUser()
        ' Save replaces the earlier RECORDSLIST object of user 1, so its record-list value is 0 at
        ' log-in.
        objects.Save(clsSecurityManager.RECORDSLIST, 0, 1, "", 0, "p", 0)
        Dim security As New clsSecurityManager
        security.InitUsers(1)
        Dim denied As String = " And (  ( c.[ChannelId] <> 101)  ) "
        Assert.Equal(denied, security.GetOldChannel())
        Assert.Equal(denied, security.GetChannels())
        Assert.False(security.IsAccessibleChannel(101))
        Assert.True(security.IsAccessibleChannel(100))
        ' Cartable 5 has read and 7 has not. The first filter admits 5, and the next two shut out
        ' 7.
        Assert.Equal(" (  ( CHARINDEX('|5|' ,SecurityCartablId,0) > 0 )  ) ", security.GetCartablAccess())
        Assert.Equal(" ( ( CHARINDEX('|7|' ,'|' + Cast (ID as nvarchar(100)) + '|',0) <= 0 )   ) ", security.GetCartablAccessID())
        Assert.Equal(" ID <>  7", security.GetAccessibleCartbale())
        ' A '|'-separated id list answers the rights of a cartable in it that the user has (7 has
        ' edit), and Nothing when none is listed.
        Assert.True(security.GetCartablAccessiblility("3|7|").m_bEdit)
        Assert.Null(security.GetCartablAccessiblility("3|"))
        Assert.Equal(" (  not (i.FaxId is null)  OR  ( " & security.GetCartablAccess() & " ) AND  ( (  ( c.[ChannelId] <> 101)  )  )  ) ", security.GetSecurity())

        users.Save("admin", "pw", enmSecurityUserLevel.Admin)
        Dim admin As New clsSecurityManager
        admin.InitUsers(2)
        ' An Admin user gets empty filters, so no condition is added to its queries.
        Assert.Equal("", admin.GetSecurity())
        Assert.Equal("", admin.GetChannels())
    End Sub

    <Fact>
    Public Sub IsAccessed_ReadsOneModeADigit()
        ' -1, the value for a missing object, grants every mode.
        Assert.True(clsSecurityManager.IsAccessed(-1, enmSecurityAccessMod.OnlinePlay))
        Dim value As Integer = 1101
        Assert.Equal({True, False, True, True, False},
                     {enmSecurityAccessMod.Read, enmSecurityAccessMod.Write, enmSecurityAccessMod.Delete, enmSecurityAccessMod.Play, enmSecurityAccessMod.CreateUser}.Select(Function(m) clsSecurityManager.IsAccessed(value, m)))
        ' With no mode given, -1, 0 and 1 count as accessed and 2 does not.
        Assert.Equal({True, True, True, False}, {-1, 0, 1, 2}.Select(Function(v) clsSecurityManager.IsAccessed(v)))
    End Sub

    <Fact>
    Public Sub IsAccessedToSearch_IsFalseOnceTheObjectHasAnAdvancedText()
        users.Save("amy", "pw", enmSecurityUserLevel.Custom)
        objects.Save(clsSecurityManager.RECORDSLIST, 1, 1, "", 0, "p", 0)
        Assert.True(clsSecurityManager.IsAccessedToSearch(objects, 1, clsSecurityManager.RECORDSLIST))
        ' Save replaces the object. The same read value with a non-empty advanced text turns
        ' search access off.
        objects.Save(clsSecurityManager.RECORDSLIST, 1, 1, "caller=12", 0, "p", 0)
        Assert.False(clsSecurityManager.IsAccessedToSearch(objects, 1, clsSecurityManager.RECORDSLIST))
    End Sub

    <Fact>
    Public Sub GetFarsiDate_IsTodayInThePersianCalendar()
        Dim d As Integer = clsSecurityManager.GetFarsiDate()
        ' The date is packed as year * 10000 + month * 100 + day, and the test unpacks it the same
        ' way to compare with today.
        Assert.Equal(Today, New Globalization.PersianCalendar().ToDateTime(d \ 10000, d \ 100 Mod 100, d Mod 100, 0, 0, 0, 0))
    End Sub
End Class
