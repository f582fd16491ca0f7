''' <summary>
''' Create, look up, list, edit and delete users, change passwords.
''' </summary>
Public Class UsersTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own clsUsers.
    ''' </summary>
    Private ReadOnly users As New clsUsers

    ''' <summary>
    ''' Db.Reset runs before each test so the tests share no rows, which is why the first saved user
    ''' always gets Id 1.
    ''' </summary>
    Public Sub New()
        Db.Reset()
    End Sub

    <Fact>
    Public Sub Save_NumbersTheUsersAndStoresTheHash()
        ' Save trims and upper-cases the name and answers "Id~NAME~level", where Limited gives 1
        ' and Custom gives 3.
        Assert.Equal("1~USER1~1", users.Save("  user1 ", "pw1", enmSecurityUserLevel.Limited))
        Assert.Equal("2~USER2~3", users.Save("user2", "pw2", enmSecurityUserLevel.Custom))
        ' The stored password is read straight from the row so the test can check that it differs
        ' from the plain text but still passes ComparationPureAndOrig.
        Dim stored As String = Db.Exec("Select Password From [User] Where Id = @p0", 1)
        Assert.NotEqual("pw1", stored)
        Assert.True(users.ComparationPureAndOrig("pw1", stored))
        Assert.False(users.ComparationPureAndOrig("pw2", stored))
        ' A name that differs only in case counts as a duplicate: Save answers "Z2" and the row
        ' count stays at 2.
        Assert.Equal("Z2", users.Save("User1", "other", enmSecurityUserLevel.Guest))
        Assert.Equal(2, Db.Exec("Select count(*) From [User]"))
    End Sub

    <Fact>
    Public Sub CreateUser_AnswersTheRecordOrWarnsOfADuplicate()
        Dim security As New clsSecurityManager
        Dim info As New TUserInfo With {.sUserName = "boss", .sPassword = "pw", .iLevel = enmSecurityUserLevel.Admin}
        Dim record As String = ""
        ' CreateUser fills record ByRef with the same "Id~NAME~level" form that Save answers, and
        ' Admin gives level 2.
        Assert.True(security.CreateUser(info, record))
        Assert.Equal("1~BOSS~2", record)
        Dim shown As String = Nothing
        ' Db.Answering runs the call and hands back the message it showed, here for a second
        ' CreateUser with the same name.
        Assert.False(Db.Answering(Function() security.CreateUser(info, record), shown))
        Assert.Equal("This User Already Exist!", shown)
        Assert.Equal(1, Db.Exec("Select count(*) From [User]"))
    End Sub

    <Fact>
    Public Sub Find_LooksUpByNameAndPassword()
        users.Save("alice", "pw", enmSecurityUserLevel.Admin)
        users.Save("bob", "secret", enmSecurityUserLevel.Limited)
        ' Find trims the name and ignores case; each matching record ends with "|", and a name
        ' that isn't found gives "".
        Assert.Equal("2~BOB~1|", users.Find(" Bob"))
        Assert.Equal("", users.Find("carol"))
        ' With a password, Find also needs the password to match, so bob with alice's password
        ' gives "".
        Assert.Equal("2~BOB~1|", users.Find("bob", "secret"))
        Assert.Equal("", users.Find("bob", "pw"))
        Assert.Equal("BOB", users.GetUserName("2"))
        Assert.Equal(enmSecurityUserLevel.Limited, users.GetAccessLevel("2"))
        ' alice was saved as Admin, so the security manager reports level 2 for Id "1".
        Assert.Equal(2, New clsSecurityManager().GetAccessLevel("1"))
    End Sub

    <Fact>
    Public Sub AllUsers_ListsEveryUserByName()
        users.Save("zed", "pw", enmSecurityUserLevel.Guest)
        users.Save("amy", "pw", enmSecurityUserLevel.Limited)
        ' AllUsers sorts by name rather than by Id, so AMY (Id 2) comes before ZED (Id 1).
        Assert.Equal("2~AMY~1|1~ZED~0|", users.AllUsers())
    End Sub

    ' ADMIN(1) and BOSS(2) have no parent; CLERK(3) is BOSS's child and DEPUTY(4) CLERK's; LOOP(5)
    ' and ROUND(6) are each other's parent; ENVOY(7) points at BOSS with access level 1, which
    ' doesn't count.
    Private Sub Hierarchy()
        ' The users are saved in this order, so they get Ids 1 to 7.
        For Each name As String In {"admin", "boss", "clerk", "deputy", "loop", "round", "envoy"}
            users.Save(name, "pw", enmSecurityUserLevel.Custom)
        Next
        Dim objects As New clsSecurityObjects
        ' Each link holds the user, its parent and the access level, and these go to Save as the
        ' third, seventh and fifth arguments.
        For Each link As Integer() In {({3, 2, 0}), ({4, 3, 0}), ({5, 6, 0}), ({6, 5, 0}), ({7, 2, 1})}
            objects.Save("USERPARENT", 0, link(0), "", link(2), "p", link(1))
        Next
    End Sub

    Private Shared Function Names(ByVal tb As DataTable) As String
        Return String.Join(",", tb.Rows.Cast(Of DataRow).Select(Function(r) r("NickName").ToString))
    End Function

    <Fact>
    Public Sub AllUsersAndChildUsers_FollowTheUserParentObjects()
        Hierarchy()
        Dim tb As DataTable = Nothing
        ' For BOSS the list is BOSS and ENVOY, and for ADMIN it is ADMIN, BOSS and ENVOY; neither
        ' list holds LOOP or ROUND.
        Assert.True(users.AllUsers(tb, 2))
        Assert.Equal("BOSS,ENVOY", Names(tb))
        Assert.True(users.AllUsers(tb, 1))
        Assert.Equal("ADMIN,BOSS,ENVOY", Names(tb))
        ' Only CLERK counts as BOSS's child, because ENVOY's link with access level 1 is ignored.
        Assert.True(users.ChildUsers(tb, 2))
        Assert.Equal("CLERK", Names(tb))
        ' A program whose .config names no database gets False from both.
        Dim offline As AppDomain = AppDomain.CreateDomain("offline", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = "none.config"})
        ' DoCallBack runs the Shared method in a domain whose config file names no database, and
        ' the answers come back through SetData and GetData.
        offline.DoCallBack(AddressOf ListWithoutDatabase)
        Assert.Equal({False, False}, offline.GetData("answers"))
        AppDomain.Unload(offline)
    End Sub

    ''' <summary>
    ''' The method is Shared so that the delegate carries no test instance into the other domain.
    ''' </summary>
    Private Shared Sub ListWithoutDatabase()
        Dim users As New clsUsers
        AppDomain.CurrentDomain.SetData("answers", {users.AllUsers(Nothing, 2), users.ChildUsers(Nothing, 2)})
    End Sub

    <Fact>
    Public Sub AllAccessibleUsers_HoldsEachDescendantOnce()
        Hierarchy()
        ' Starting from LOOP, the list holds LOOP and ROUND, which are each other's parent, only
        ' once each, together with the BOSS branch, all sorted by name.
        Assert.True(users.AllAccessibleUsers(5))
        Assert.Equal({"BOSS", "CLERK", "DEPUTY", "ENVOY", "LOOP", "ROUND"}, users.m_Users.Select(Function(u) u.chName))
        ' m_Users can be indexed by name, and ROUND keeps its Id of 6.
        Assert.Equal(6, users.m_Users("ROUND").iId)
        ' A fresh clsUsers is used, so ADMIN's list doesn't build on the m_Users already filled
        ' for LOOP.
        Dim admin As New clsUsers
        Assert.True(admin.AllAccessibleUsers(1))
        Assert.Equal({"ADMIN", "BOSS", "CLERK", "DEPUTY", "ENVOY"}, admin.m_Users.Select(Function(u) u.chName))
    End Sub

    <Fact>
    Public Sub UpdateAndRename_ChangeTheRow()
        users.Save("amy", "pw", enmSecurityUserLevel.Guest)
        ' Update by Id answers "Id|NAME", with the name trimmed and upper-cased.
        Assert.Equal("1|AMELIA", users.Update("1", " amelia", enmSecurityUserLevel.Limited, "des", "creator"))
        Assert.Equal("1~AMELIA~1|", users.Find("amelia"))
        ' Rename takes the new name first and then the Id, and answers "" when it succeeds.
        Assert.Equal("", users.Rename("amy2", "1"))
        Assert.Equal("1~AMY2~1|", users.Find("amy2"))
        Assert.Equal("1~AMY2~3", users.Update("amy2", enmSecurityUserLevel.Custom))
        Assert.Equal("1~AMY2~3|", users.Find("amy2", "pw"))
    End Sub

    <Fact>
    Public Sub UpdatePassword_OnlyTheNewOneFindsTheUser()
        users.Save("amy", "old", enmSecurityUserLevel.Limited)
        ' This overload answers in a different order, "Id~level~NAME".
        Assert.Equal("1~1~AMY", users.Update("amy", "new"))
        Assert.Equal("", users.Find("amy", "old"))
        Assert.Equal("1~AMY~1|", users.Find("amy", "new"))
    End Sub

    <Fact>
    Public Sub ChangePass_AfterLogIn_ChecksTheOldPassword()
        users.Save("amy", "old", enmSecurityUserLevel.Limited)
        Dim security As New clsSecurityManager
        ' ChangePass works on the user logged in through InitUsers, so Id 1 must be set up first.
        Assert.True(security.InitUsers(1))
        Dim shown As String = Nothing
        ' A wrong old password answers False and leaves the stored password unchanged.
        Assert.False(Db.Answering(Function() security.ChangePass("wrong", "new"), shown))
        Assert.Equal("incorrect password!", shown)
        Assert.Equal("1~AMY~1|", users.Find("amy", "old"))
        Assert.True(Db.Answering(Function() security.ChangePass("old", "new"), shown))
        Assert.Equal("Successfully changed password!", shown)
        Assert.Equal("1~AMY~1|", users.Find("amy", "new"))
        ' AdminChangePass picks the user by name and needs no old password.
        Assert.True(Db.Answering(Function() security.AdminChangePass("amy", "third"), shown))
        Assert.Equal("Successfully changed password!", shown)
        Assert.Equal("1~AMY~1|", users.Find("amy", "third"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheUserAndItsObjects()
        users.Save("amy", "pw", enmSecurityUserLevel.Custom)
        users.Save("bob", "pw", enmSecurityUserLevel.Custom)
        Dim objects As New clsSecurityObjects
        objects.Save(clsSecurityManager.FAX, 1, 1, "", 0, "p", 0)
        objects.Save(clsSecurityManager.CC, 1, 1, "", 0, "p", 0)
        objects.Save(clsSecurityManager.FAX, 1, 2, "", 0, "p", 0)
        ' Delete answers "" on success and also removes every security object of that user, while
        ' bob's FAX object still gives access 1.
        Assert.Equal("", users.Delete("1"))
        Assert.Equal("", users.Find("amy"))
        Assert.Equal(0, Db.Exec("Select count(*) From tblSecurityObjects Where iUserId = @p0", 1))
        Assert.Equal("2~BOB~3|", users.Find("bob"))
        Assert.Equal(1, objects.GetAccess(2, clsSecurityManager.FAX))
    End Sub
End Class
