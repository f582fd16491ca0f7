' Keeps user accounts in a [User] table and reads recording server, card and channel tables, all
' through SqlClient commands on one connection field. Each data method first passes m_cn to
' m_sql.SimpleConnectToDB and stores what comes back, so calls on one instance reuse that field.
' Most user methods return a status string: "no Connection", an exception message, or fields
' joined by "~" with records ended by "|". Passwords go through clsHSA.ComputeHash with SHA256
' before they are written or matched. AllAccessibleUsers fills m_Users by loading top-level users
' with AllUsers and walking their children through ChildUsers and RefreshUsers. InitChannels
' depends on iUserId being set beforehand.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text

Public Class clsUsers
#Region "members"
    ''' <summary>
    ''' Connection shared by every method; it is handed to SimpleConnectToDB and replaced by its
    ''' result, and a Nothing result is treated as no connection.
    ''' </summary>
    Private m_cn As SqlConnection
    Private m_sql As New clsSQLConnection
    ''' <summary>
    ''' Set once in New and used only as the key for m_cr.
    ''' </summary>
    Private m_HashedKey() As Byte   'Used as key for Mac Encoding
    ''' <summary>
    ''' Keyed with m_HashedKey in the constructor.
    ''' </summary>
    Private m_cr As HMACSHA1        ' Microsoft cryptography class instance 

#End Region
#Region "Properties"
    ''' <summary>
    ''' When greater than zero, InitChannels limits channels to those linked to this user in
    ''' tblsecurityobjects; at zero or below it reads the whole channel table.
    ''' </summary>
    Public iUserId As Integer
    ''' <summary>
    ''' Filled by AllAccessibleUsers and keyed by nickname with spaces removed; it is never cleared
    ''' here, so names already present from an earlier call are skipped.
    ''' </summary>
    Public m_Users As New clsAllUsers
#End Region
    Public Sub New()
        'create the name key as a ... is kept hidden in dll
        m_HashedKey = Encoding.GetEncoding(1256).GetBytes("NorvivexCompany")
        'Instantiate an HMACSHA1 object with the Hashedkey (methods are shared)
        m_cr = New HMACSHA1(m_HashedKey)
    End Sub

    ''' <summary>
    ''' Normalizes the name with a trim and uppercase, then looks it up with Find(name). If the user
    ''' exists it returns "Z2"; otherwise it inserts a new row with the next Id and returns
    ''' "Id~NAME~level".
    ''' </summary>
    Public Function Save(ByVal chUserName As String, ByVal chPureUserPas As String, ByVal iLevel As enmSecurityUserLevel)
        chUserName = UCase(LTrim(RTrim(chUserName)))
        'check first if exists
        Dim chTestString As String = Find(chUserName)
        ' Find returns an empty string when no row matches. Any other result is either an existing
        ' record, which contains "~", or a text such as "no Connection" or an exception message,
        ' which is passed back unchanged.
        If chTestString.Length = 0 Then
        Else
            If chTestString.Contains("~") Then
                Return "Z2"
            Else
                Return chTestString
            End If
        End If
        ' The connection is fetched again after Find because Find may have replaced m_cn.
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        Dim chHashedPass As String = clsHSA.ComputeHash(chPureUserPas, "SHA256", Nothing)

        If m_cn Is Nothing Then
            Return "no Connection"
        End If
        Dim cmd As New SqlCommand("", m_cn)
        ' This local hides the class field iUserId, so a save never changes the id that
        ' InitChannels uses.
        Dim iUserId As Object = Nothing
        Try
            cmd.CommandText = " select max(Id) from [User] "
            iUserId = cmd.ExecuteScalar()
            ' MAX over an empty table returns DBNull, so the first user gets Id 1. If the current
            ' maximum is 7, the new Id is 8.
            If IsDBNull(iUserId) Then
                iUserId = 1
            Else
                iUserId += 1
            End If

        Catch ex As Exception

        End Try

        Dim strCMD As String = " INSERT INTO  [dbo].[User](Id,[NickName], [Password], [iLevel])  VALUES(@Id, @NickName, @Password, @iLevel)"
        Try
            cmd.CommandText = strCMD
            cmd.Parameters.AddWithValue("@Id", iUserId)
            ' The name was already trimmed and uppercased above, so applying the same steps again
            ' gives the same value.
            cmd.Parameters.AddWithValue("@NickName", LTrim(RTrim(UCase(chUserName))))
            cmd.Parameters.AddWithValue("@Password", chHashedPass)
            cmd.Parameters.AddWithValue("@iLevel", CInt(iLevel))
            cmd.ExecuteNonQuery()
            ' Example: Id 8, name "user1" and level value 2 give "8~USER1~" followed by the level.
            Return iUserId.ToString & "~" & chUserName & "~" & iLevel
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Updates nickname and level for the row with the given Id. On success it returns "Id|NAME",
    ''' which uses "|" where the other methods use "~".
    ''' </summary>
    Public Function Update(ByVal iId As String, ByVal chUserName As String, ByVal iLevel As enmSecurityUserLevel, ByVal chDes As String, ByVal chCreator As String)
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        chUserName = LTrim(RTrim(UCase(chUserName)))
        If m_cn Is Nothing Then
            Return "no Connection"
        End If
        Dim strCMD As String = " UPDATE [dbo].[User] " & _
                               " SET [NickName]=@NickName" & _
                               ", [iLevel]= @iLevel" & _
                               " WHERE Id  = @Id"
        Dim cmdtodo As New SqlClient.SqlCommand(strCMD, m_cn)
        cmdtodo.Parameters.AddWithValue("@NickName", chUserName)
        cmdtodo.Parameters.AddWithValue("@iLevel", CInt(iLevel))
        cmdtodo.Parameters.AddWithValue("@Id", iId)
        Try
            cmdtodo.ExecuteNonQuery()
            Return iId & "|" & chUserName
        Catch ex As Exception
            Return ex.Message

        End Try


    End Function
    ''' <summary>
    ''' Find user using user name and passwqord
    ''' </summary>
    ''' <param name="chUserName"></param>
    ''' <param name="chPurePassword"></param>
    ''' <returns>
    ''' not found :- empty string
    ''' found :- UserId ~ userName ~ Level | UserId ~ userName ~ Level |....
    ''' </returns>
    ''' <remarks></remarks>
    Public Function Find(ByVal chUserName As String, ByRef chPurePassword As String) As String
        ' Matches on both the normalized nickname and the SHA256 hash of the given password, so a
        ' wrong password gives the same empty result as an unknown name.
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        chUserName = LTrim(RTrim(UCase(chUserName)))

        If m_cn Is Nothing Then
            Return "no Connection"
        End If
        Dim cmd As New SqlClient.SqlCommand((" SELECT [Id], [NickName], [Password], [iLevel] " & _
                                             " FROM [dbo].[User]" & _
                                             " Where  [NickName] = @NickName and [Password] =  @Password"), m_cn)
        cmd.Parameters.AddWithValue("@NickName", chUserName)
        cmd.Parameters.AddWithValue("@Password", clsHSA.ComputeHash(chPurePassword, "SHA256", Nothing))

        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim strFinalString As String = ""
        Try
            dr = cmd.ExecuteReader
            ' Only the first matching row is read, so the result holds at most one record.
            ' Example: "5~ADMIN~2|" with its trailing "|".
            If dr.HasRows Then
                dr.Read()
                strFinalString &= dr.Item("Id") & "~" & dr.Item("NickName") & "~" & dr.Item("iLevel") & "|"
            End If

            Return strFinalString
        Catch ex As Exception
            Return ex.Message
        Finally

            ' The reader is closed in Finally on every path because an open reader keeps m_cn from
            ' running the next command issued through this instance.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Find user in database
    ''' </summary>
    ''' <param name="chUserName"></param>
    ''' <returns>
    ''' not found :- empty string
    ''' found :- UserId ~ userName ~ Level | UserId ~ userName ~ Level |....
    ''' </returns>
    ''' <remarks></remarks>
    Public Function Find(ByVal chUserName As String) As String
        ' Same lookup as the overload above but by nickname only. Save uses it to detect an
        ' existing user.
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        chUserName = LTrim(RTrim(UCase(chUserName)))
        If m_cn Is Nothing Then
            Return "no Connection"
        End If
        Dim cmd As New SqlClient.SqlCommand((" SELECT [Id], [NickName], [Password], [iLevel] " & _
                                             " FROM [dbo].[User]" & _
                                             " Where  [NickName] = @NickName "), m_cn)
        cmd.Parameters.AddWithValue("@NickName", chUserName)

        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim strFinalString As String = ""
        Try
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                ' Builds a single "Id~NickName~iLevel|" record from the first row; the result
                ' stays empty when nothing matches.
                strFinalString &= dr.Item("Id") & "~" & dr.Item("NickName") & "~" & dr.Item("iLevel") & "|"
            End If

            Return strFinalString
        Catch ex As Exception
            Return ex.Message
        Finally

            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Get All accessible users
    ''' </summary>
    ''' <param name="tb"></param>
    ''' <param name="iUser"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AllUsers(ByRef tb As DataTable, ByVal iUser As Integer) As Boolean
        ' Fills tb with users that can be shown at top level for iUser. It returns False when
        ' there is no connection or the fill fails.
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        If m_cn Is Nothing Then
            Return False
        End If

        ' SQL AND binds tighter than OR, so this reads as: the user iUser itself, or users with no
        ' USERPARENT entry whose iAccessLevel is not 1, and, when iUser is not 1, not Id 1. For
        ' iUser 1, row 1 still comes in through the first branch.
        Dim cmd As New SqlClient.SqlCommand(" SELECT [Id], [NickName],[iLevel]  FROM [User] " & _
                                            "Where [id] = " & iUser.ToString & " or [Id] not in " & _
                                            " ( Select Id From [User] u Inner join tblSecurityObjects obj " & _
                                            " On obj.iUserid = u.id Where obj.chObjectName = 'USERPARENT'" & _
                                            " And  iAccessLevel <> 1 ) ", m_cn)
        If (iUser <> 1) Then
            cmd.CommandText &= " And [Id] <>  1 "
        End If
        cmd.CommandText &= " Order by NickName "
        Dim da As New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ' A Nothing table is created so the ByRef caller gets a filled table back. An existing
        ' table is cleared so rows from a previous fill do not remain.
        If tb Is Nothing Then tb = New DataTable
        tb.Clear()
        Try
            da.Fill(tb)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' One node of the user tree built by AllAccessibleUsers: the spaceless nickname and the
    ''' numeric Id.
    ''' </summary>
    Public Class TUserObject
        Public chName As String
        Public iId As Integer
        Public child As New ArrayList
    End Class
    ''' <summary>
    ''' Keyed by chName. Add throws on a duplicate key, and the tree walk guards against this with a
    ''' Contains check and Try blocks.
    ''' </summary>
    Public Class clsAllUsers
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, TUserObject)
        Protected Overrides Function GetKeyForItem(ByVal item As TUserObject) As String
            Return item.chName
        End Function
    End Class

    ''' <summary>
    ''' Get All users
    ''' </summary>
    ''' <param name="iUser"></param>
    ''' <remarks></remarks>
    Public Function AllAccessibleUsers(ByVal iUser As Integer) As Boolean

        Try
            Dim tb As New DataTable
            ' The Boolean from AllUsers is not checked; a failed fill leaves tb empty, the walk
            ' adds nothing, and True is still returned.
            Me.AllUsers(tb, iUser)
            Me.GetAllAccissibleUsers(tb, Nothing)
            Return True
        Catch ex As Exception
            ' Only exceptions from the walk reach this handler. They are shown in a message box as
            ' well as turning the result into False.
            MsgBox(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Walks the top-level rows. For each user it loads that user's children and, if the name is
    ''' new, adds the user to m_Users and recurses with RefreshUsers. Both branches of the parent
    ''' test do the same work.
    ''' </summary>
    Private Sub GetAllAccissibleUsers(ByVal tb As DataTable, ByRef parent As TUserObject)
        ' Child lookups here run on a separate clsUsers instance with its own connection field.
        ' This instance's m_cn is not used for them.
        Dim cluser As New clsUsers
        If Not tb Is Nothing AndAlso tb.Rows.Count > 0 Then

            Dim i As Integer
            Dim ch As TUserObject
            Dim chTable As New DataTable
            If parent Is Nothing Then
                For i = 0 To tb.Rows.Count - 1
                    ch = New TUserObject
                    ' Spaces are removed before the name becomes the collection key, so "JOHN
                    ' SMITH" and "JOHNSMITH" count as the same user.
                    ch.chName = tb.Rows(i).Item("NickName").ToString.Replace(" ", "")
                    ' DataTable column lookup ignores case when there is no exact match, so "ID"
                    ' finds the "Id" column from the query.
                    ch.iId = tb.Rows(i).Item("ID")
                    ' One child table is reused for every row. RefreshUsers finishes with it
                    ' before the next iteration clears and refills it.
                    chTable.Clear()
                    cluser.ChildUsers(chTable, tb.Rows(i).Item("ID"))
                    ' The user is added before its children are walked, so a user reached again
                    ' through another parent, or through a loop of parents, is skipped and the
                    ' recursion ends.
                    If Not m_Users.Contains(ch.chName) Then
                        Try
                            m_Users.Add(ch)
                        Catch ex As Exception

                        End Try
                        Try
                            RefreshUsers(chTable, ch)
                        Catch ex As Exception

                        End Try

                    End If

                Next
            Else
                For i = 0 To tb.Rows.Count - 1
                    ch = New TUserObject
                    ch.chName = tb.Rows(i).Item("NickName").ToString.Replace(" ", "")
                    ch.iId = tb.Rows(i).Item("ID")
                    chTable.Clear()
                    cluser.ChildUsers(chTable, tb.Rows(i).Item("ID"))
                    If Not m_Users.Contains(ch.chName) Then
                        Try
                            Try
                                m_Users.Add(ch)
                            Catch ex As Exception

                            End Try

                            RefreshUsers(chTable, ch)
                        Catch ex As Exception

                        End Try

                    End If

                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Recursive step of the tree walk. It follows the same steps as GetAllAccissibleUsers but
    ''' calls ChildUsers on this instance. Each level creates its own child table, so a deeper call
    ''' never clears a table that a caller is still reading.
    ''' </summary>
    Private Sub RefreshUsers(ByVal tb As DataTable, ByRef parent As TUserObject)

        If Not tb Is Nothing AndAlso tb.Rows.Count > 0 Then

            Dim i As Integer
            Dim ch As TUserObject
            ' A new table for each recursion level; sharing one table would let a nested Clear
            ' wipe rows the outer loop has not reached yet.
            Dim chTable As New DataTable
            If parent Is Nothing Then
                For i = 0 To tb.Rows.Count - 1
                    ch = New TUserObject
                    ch.chName = tb.Rows(i).Item("NickName").ToString.Replace(" ", "")
                    ch.iId = tb.Rows(i).Item("ID")
                    chTable.Clear()
                    ChildUsers(chTable, tb.Rows(i).Item("ID"))
                    If Not m_Users.Contains(ch.chName) Then
                        Try
                            m_Users.Add(ch)
                        Catch ex As Exception

                        End Try

                        Try
                            RefreshUsers(chTable, ch)
                        Catch ex As Exception

                        End Try

                    End If

                Next
            Else
                For i = 0 To tb.Rows.Count - 1
                    ch = New TUserObject
                    ch.chName = tb.Rows(i).Item("NickName").ToString.Replace(" ", "")
                    ch.iId = tb.Rows(i).Item("ID")
                    chTable.Clear()
                    ChildUsers(chTable, tb.Rows(i).Item("ID"))
                    ' This name check is what stops the recursion when users form a cycle through
                    ' their USERPARENT links.
                    If Not m_Users.Contains(ch.chName) Then
                        Try
                            Try
                                m_Users.Add(ch)
                            Catch ex As Exception

                            End Try

                            RefreshUsers(chTable, ch)
                        Catch ex As Exception

                        End Try

                    End If

                Next
            End If

        End If
    End Sub
    ''' <summary>
    ''' Returns all child Users
    ''' </summary>
    ''' <param name="tb"></param>
    ''' <param name="iUser"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChildUsers(ByRef tb As DataTable, ByVal iUser As Integer) As Boolean
        ' Fills tb with the users whose USERPARENT entry in tblSecurityObjects has iObjectId equal
        ' to iUser and iAccessLevel other than 1. Example: iUser 4 returns the users whose entry
        ' points to object 4.
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        If m_cn Is Nothing Then
            Return False
        End If

        Dim cmd As New SqlClient.SqlCommand(" SELECT [Id], [NickName],[iLevel]  FROM [User] " & _
                                            "Where  [id] in " & _
                                            " ( Select Id From [User] u Inner join tblSecurityObjects obj" & _
                                            " On obj.iuserid = u.id Where obj.chObjectName = 'USERPARENT'" & _
                                            " And iObjectId = " & iUser.ToString & " And  iAccessLevel <> 1 ) ", m_cn)

        ' As in AllUsers, user 1 is left out unless the caller is user 1.
        If (iUser <> 1) Then
            cmd.CommandText &= " And [Id] <>  1 "
        End If
        cmd.CommandText &= " Order by NickName "
        Dim da As New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ' Same ByRef handling as AllUsers: a Nothing table is created, and an existing one is
        ' emptied before the fill.
        If tb Is Nothing Then tb = New DataTable
        tb.Clear()
        Try
            da.Fill(tb)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns every user as "Id~NickName~iLevel|" records ordered by nickname. Two users give for
    ''' example "3~ANNA~1|5~BOB~2|", and an empty table gives "".
    ''' </summary>
    Public Function AllUsers() As String
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        'create the new query
        If m_cn Is Nothing Then
            Return "no Connection"
        End If

        Dim cmd As New SqlClient.SqlCommand(" SELECT [Id], [NickName],[iLevel]  FROM [User] Order by [NickName] ", m_cn)

        Dim strFinalString As String = ""
        Dim dr As SqlClient.SqlDataReader = Nothing
        Try
            dr = cmd.ExecuteReader
            ' All rows are appended, unlike the Find overloads, which read only the first row.
            If dr.HasRows Then

                While dr.Read
                    strFinalString &= dr.Item("Id") & "~" & dr.Item("NickName") & "~" & dr.Item("iLevel").ToString & "|"
                End While
            End If

            Return strFinalString
        Catch ex As Exception
            Return ex.Message
        Finally

            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns the channel table for the current context, or Nothing when there is no connection or
    ''' any step throws.
    ''' </summary>
    Public Function InitChannels() As DataTable
        Dim ret As DataTable = Nothing

        Try
            m_cn = m_sql.SimpleConnectToDB(m_cn)
            If m_cn Is Nothing Then
                ret = Nothing
                ' Exit Try jumps to the final Return, which gives Nothing.
                Exit Try
            End If
            Dim cmd As New SqlClient.SqlCommand("SELECT * from tblOfflineChannel", m_cn)
            ' With a user set, the plain table query is replaced by a join that returns server
            ' name, channel, card number, channel number and access mode for channels linked to
            ' iUserId. The join matches o.iAccessLevel to the channel id.
            If (iUserId > 0) Then
                cmd.CommandText = " select rs.servername as rsname ,  ch.[name] as chname, " & _
                                    " ch.channelid as chid,ca.cardnum as chCardN, " & _
                                    " ch.Channelnum as chchannelnum,o.iAccessmode as Ac " & _
                                    " from Offlinerecordservers rs " & _
                                    " inner Join " & _
                                    " offlinechannel ch on  " & _
                                    " rs.serverid = ch.recordserverid " & _
                                    " inner join tblsecurityobjects o on " & _
                                    " o.iAccessLevel = ch.channelid inner join " & _
                                    " OfflineCard ca on ca.cardid = ch.cardid " & _
                                    " where o.chobjectname = 'Channel' and o.chproject = 'TelsacontactManager' and o.iUserId = " & iUserId.ToString
            End If
            ' The adapter opens nothing itself here, because it runs on the connection already
            ' obtained from SimpleConnectToDB.
            Dim da As New SqlDataAdapter
            Dim tb As New DataTable
            da.SelectCommand = cmd
            da.Fill(tb)
            Return tb


        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns a DataSet whose three tables are in a fixed order: channels with their card and
    ''' server ordered by channel id, distinct servers, then distinct cards with their server.
    ''' Callers can rely on Tables(0), (1) and (2) in that order. On failure it returns Nothing.
    ''' </summary>
    Public Function AllRegisteredChannels() As DataSet
        Dim ret As DataSet = Nothing

        Try
            m_cn = m_sql.SimpleConnectToDB(m_cn)
            If m_cn Is Nothing Then
                ret = Nothing
                Exit Try
            End If

            Dim cmd As New SqlClient.SqlCommand("select rs.servername as rsname ," & _
                                                "rs.serverId as rsId, " & _
                                                " ch.[name] as chname, " & _
                                                " ch.channelid as chid,ca.cardnum as chCardNum, " & _
                                                " ch.Channelnum as chchannelnum " & _
                                                " from Offlinerecordservers rs " & _
                                                " inner Join " & _
                                                " offlineCard ca on  " & _
                                                " rs.serverid = ca.recordserverid inner join Offlinechannel ch " & _
                                                " on ca.cardid = ch.cardid  " & _
                                                " order by ch.channelid", m_cn)

            Dim da As New SqlClient.SqlDataAdapter
            Dim tb1 As New DataTable
            Dim tb2 As New DataTable
            Dim tb3 As New DataTable
            Dim ds As New DataSet
            ' da keeps a reference to cmd, so each later change to cmd.CommandText changes what
            ' the next Fill runs. Each Fill goes into its own table.
            da.SelectCommand = cmd
            da.Fill(tb1)
            ' Each table is added to the DataSet right after its fill, which fixes its index.
            ds.Tables.Add(tb1)
            cmd.CommandText = "select distinct [ServerName],serverid as rsid " & _
                                " from Offlinerecordservers  "
            da.SelectCommand = cmd
            da.Fill(tb2)
            ds.Tables.Add(tb2)
            cmd.CommandText = "select distinct [Cardnum],RecordServerid,cardid " & _
                               " from Offlinecard c inner join Offlinerecordservers rs on c.recordserverid = rs.serverid "

            da.SelectCommand = cmd
            da.Fill(tb3)
            ds.Tables.Add(tb3)
            Return ds


        Catch ex As Exception
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Get all channels
    ''' </summary>
    ''' <param name="bWithInActive">With Inactive Cards and channels </param>
    ''' <remarks></remarks>
    Public Function AllChannels(ByVal bWithInActive As Boolean) As DataSet
        Dim ret As DataSet = Nothing

        Try
            m_cn = m_sql.SimpleConnectToDB(m_cn)
            If m_cn Is Nothing Then
                ret = Nothing
                Exit Try
            End If

            Dim cmd As New SqlClient.SqlCommand("select rs.servername as rsname ," & _
                                                "rs.serverId as rsId, " & _
                                                " ch.[name] as chname, " & _
                                                " ch.channelid as chid,ca.cardnum as chCardNum, " & _
                                                " ch.Channelnum as chchannelnum , " & _
                                                " ch.[chComment] as chComment " & _
                                                " from Offlinerecordservers rs " & _
                                                " inner Join " & _
                                                " offlineCard ca on  " & _
                                                " rs.serverid = ca.recordserverid inner join Offlinechannel ch " & _
                                                " on ca.cardid = ch.cardid " & _
                                                " where rs.isActive  = 1 " & _
                                                 IIf(bWithInActive, "", " AND ( ca.iActive = 1 OR ca.iActive IS NULL ) ") & _
                                                " order by ca.cardnum,ch.Channelnum ", m_cn)

            Dim da As New SqlClient.SqlDataAdapter
            Dim tb1 As New DataTable
            Dim tb2 As New DataTable
            Dim tb3 As New DataTable
            Dim ds As New DataSet
            da.SelectCommand = cmd
            ' First table: channels ordered by card number, then channel number.
            da.Fill(tb1)
            ds.Tables.Add(tb1)
            cmd.CommandText = "select distinct [ServerName],serverid as rsid " & _
                                " from Offlinerecordservers  where isactive = 1"
            da.SelectCommand = cmd
            da.Fill(tb2)
            ds.Tables.Add(tb2)
            ' Third table: cards on active servers, filtered the same way as the first query and
            ' ordered by card number.
            cmd.CommandText = "select distinct [Cardnum],RecordServerid,cardid " & _
                               " from Offlinecard c inner join Offlinerecordservers rs" & _
                                " on c.recordserverid = rs.serverid where rs.isactive = 1 " & _
                                  IIf(bWithInActive, "", " AND ( c.iActive = 1 OR c.iActive IS NULL ) ") & _
                               " order by  [Cardnum]"
            da.SelectCommand = cmd
            da.Fill(tb3)
            ds.Tables.Add(tb3)
            Return ds


        Catch ex As Exception
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Sets a new normalized nickname on the row with Id sId. It returns "" after the command runs,
    ''' whether or not a row matched, and returns the error text if it throws.
    ''' </summary>
    Public Function Rename(ByVal chUserName As String, ByVal sId As String) As String

        m_cn = m_sql.SimpleConnectToDB(m_cn)
        chUserName = LTrim(RTrim(UCase(chUserName)))

        If m_cn Is Nothing Then
            Return "no Connection"
        End If
        Dim strCMD As String = " UPDATE [dbo].[User] " & _
                               " SET [NickName]=@NickName" & _
                               "  WHERE Id = @Id"
        Dim cmdtodo As New SqlClient.SqlCommand(strCMD, m_cn)
        cmdtodo.Parameters.AddWithValue("@NickName", chUserName)
        cmdtodo.Parameters.AddWithValue("@Id", sId)
        Try
            cmdtodo.ExecuteNonQuery()
            Return ""

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Updata Password
    ''' </summary>
    ''' <param name="chUserName"></param>
    ''' <param name="chPureNewPass"></param>
    ''' <returns>
    ''' Error :- String.empty in case of success and return error details in case of Exception
    ''' </returns>
    ''' <remarks></remarks>
    Public Function Update(ByVal chUserName As String, ByRef chPureNewPass As String) As String

        ' Changes the password of the user found by nickname. The stored value is the SHA256 hash
        ' of chPureNewPass, the same form that Find checks against.
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        chUserName = LTrim(RTrim(UCase(chUserName)))

        If m_cn Is Nothing Then
            Return "no Connection"
        End If
        Dim strCMD As String = " UPDATE [dbo].[User] " & _
                                " SET [NickName]=@NickName" & _
                                ", [Password] = @Password WHERE [NickName] = @NickName"
        Dim cmdtodo As New SqlClient.SqlCommand(strCMD, m_cn)
        cmdtodo.Parameters.AddWithValue("@NickName", chUserName)
        cmdtodo.Parameters.AddWithValue("@Password", clsHSA.ComputeHash(chPureNewPass, "SHA256", Nothing))
        Try
            ' A name that matches no row updates nothing without error. The following Id lookup
            ' then returns Nothing, which gives "no Saved".
            cmdtodo.ExecuteNonQuery()
            ' The command is reused, so @NickName is still bound from the update.
            cmdtodo.CommandText = " select Id from [User] " & _
                                    " where [NickName]= @NickName"

            Dim iUserId As Object = cmdtodo.ExecuteScalar()

            If iUserId Is Nothing OrElse IsDBNull(iUserId) Then
                Return "no Saved"
            End If
            ' The Id appears twice, then the name. Example: Id 5 and name "BOB" give "5~5~BOB".
            Return iUserId.ToString & "~" & iUserId.ToString & "~" & chUserName

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Update user level
    ''' </summary>
    ''' <param name="chUserName"></param>
    ''' <param name="iLevel"></param>
    ''' <returns>
    ''' error
    ''' success
    ''' </returns>
    ''' <remarks></remarks>
    Public Function Update(ByVal chUserName As String, ByVal iLevel As enmSecurityUserLevel)

        ' Sets the level of the user found by nickname, then reads that user's Id back to build
        ' "Id~NAME~level". It returns "no Saved" when the name matches no row.
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        chUserName = LTrim(RTrim(UCase(chUserName)))

        If m_cn Is Nothing Then
            Return "no Connection"
        End If
        Dim strCMD As String = " UPDATE [dbo].[User] " & _
                                " SET [NickName]=@NickName" & _
                                ", [iLevel]= @iLevel" & _
                               " WHERE [NickName] = @NickName"
        Dim cmdtodo As New SqlClient.SqlCommand(strCMD, m_cn)
        cmdtodo.Parameters.AddWithValue("@NickName", chUserName)
        cmdtodo.Parameters.AddWithValue("@iLevel", CInt(iLevel))
        Try
            cmdtodo.ExecuteNonQuery()
            cmdtodo.CommandText = " select Id from [User] where NickName = @NickName"

            Dim iUserId As Object = cmdtodo.ExecuteScalar()

            If iUserId Is Nothing OrElse IsDBNull(iUserId) Then
                Return "no Saved"
            End If
            Return iUserId.ToString & "~" & chUserName & "~" & iLevel

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Removes the user row and then returns whatever clsSecurityObjects.Delete returns for the
    ''' same Id. If the row delete throws, the security objects are not touched and the error text
    ''' is returned.
    ''' </summary>
    Public Function Delete(ByVal iId As String) As String
        Dim stCMD As String = "Delete from [User] where Id = @Id"
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        If m_cn Is Nothing Then
            Return "no connection"
        End If
        Try
            Dim SQLC As New SqlCommand(stCMD, m_cn)
            SQLC.Parameters.AddWithValue("@Id", iId)
            SQLC.ExecuteNonQuery()
            Dim clsSecurity As New clsSecurityObjects
            Return clsSecurity.Delete(iId)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Checks a plain password against a stored hash with the same SHA256 setting that Save and the
    ''' password Update use.
    ''' </summary>
    Public Function ComparationPureAndOrig(ByRef chPureOldPass As String, ByVal chOriginalHachedPass As String) As Boolean

        Return clsHSA.VerifyHash(chPureOldPass, "SHA256", chOriginalHachedPass)
    End Function
    ''' <summary>
    ''' Get User Accesslevel
    ''' </summary>
    ''' <param name="iId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAccessLevel(ByVal iId As String) As enmSecurityUserLevel

        ' Reads the level of user iId. A DBNull column or any exception gives Custom. A missing
        ' row makes ExecuteScalar return Nothing, which converts to the enum's zero value rather
        ' than Custom.
        Dim ret As enmSecurityUserLevel
        Try
            m_cn = m_sql.SimpleConnectToDB(m_cn)
            Dim cmdtodo As New SqlClient.SqlCommand("Select iLevel From [User] Where Id = @Id", m_cn)
            cmdtodo.Parameters.AddWithValue("@Id", iId)

            Dim iLevel As Object = cmdtodo.ExecuteScalar

            If IsDBNull(iLevel) Then
                ret = enmSecurityUserLevel.Custom
            Else
                ret = iLevel
            End If
        Catch ex As Exception
            ret = enmSecurityUserLevel.Custom
        Finally
            Try
                ' Unlike most methods, this closes m_cn afterwards. The inner Try also covers the
                ' case where m_cn is still Nothing.
                m_cn.Close()

            Catch ex As Exception

            End Try
        End Try

        Return ret
    End Function
    Public Function GetUserName(ByVal iId As String) As String

        ' Reads the nickname of user iId. A DBNull value or an exception gives the string "3", and
        ' a missing row gives Nothing.
        Dim ret As String
        Try
            m_cn = m_sql.SimpleConnectToDB(m_cn)
            Dim cmdtodo As New SqlClient.SqlCommand("Select NickName From [User] Where Id = @Id", m_cn)
            cmdtodo.Parameters.AddWithValue("@Id", iId)

            Dim oName As Object = cmdtodo.ExecuteScalar

            If IsDBNull(oName) Then
                ret = 3
            Else
                ret = oName
            End If
        Catch ex As Exception
            ret = 3
        Finally
            Try
                ' The connection is closed here as in GetAccessLevel; any error from Close is
                ' ignored.
                m_cn.Close()

            Catch ex As Exception

            End Try
        End Try

        Return ret
    End Function
End Class
