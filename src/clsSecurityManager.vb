Imports System.Data.SqlClient
''' <summary>
''' Loads a user's row and security settings from SQL Server and turns them into access flags on a
''' shared TUserInfo. It also builds SQL filter fragments that other queries append to restrict
''' records by channel and cartable. InitUsers is the entry point: it reads the [User] row and
''' passes it to TryLogIn, which stores the TUserInfo in m_UserInfo and picks guest, limited, admin
''' or per-object (GetUserAccesses) flags from the level code. SecurityFormatChecker then converts
''' any legacy CHANNELS string into CHANNELID rows, and tbChannels is filled from those rows. The
''' filter builders read only m_UserInfo, so they reflect whatever TryLogIn last stored there.
''' Password and user maintenance go through clsUsers and report outcomes with message boxes.
''' </summary>
Public Class clsSecurityManager

    ''' <summary>
    ''' Object names passed to clsSecurityObjects.GetAccess in GetUserAccesses, which fetches one
    ''' access code per name.
    ''' </summary>
    Public Const RECORDSLIST As String = "RecordsList"
    Public Const FAX As String = "Fax"
    Public Const CC As String = "CC"
    Public Const PHONEBOOK As String = "PhoneBook"
    Public Const SECURITY As String = "Security"
    Public Const SETTING As String = "Setting"
    Public Const ONLINEPLAY As String = "Onlineplay"
    Public Const RLSTATUS As String = "RLStatus"
    Public Const RECORDREPORT As String = "RecordReport"
    Public Const USAGEREPORT As String = "UsageReport"
    Public Const HARDWAREMAINTENANCE As String = "HardwareMaintenance"
    Public Const LOGFILE As String = "LogFile"
    Public Const WEBSETTING As String = "WebSetting"
    Public Const SERVICEMONITORING As String = "ServiceMonitoring"
    Public Const PROGRAMFOLDER As String = "ProgramFolder"
    Public Const CHANGEPASSWORD As String = "ChangePassword"
    Public Const ADDCARTABLE As String = "AddCartable"
    Public Const ICONWINDOW As String = "IconWindow"
    Public Const RECORDERSETTING As String = "RecorderSetting"
    ''' <summary>
    ''' Shared by every query method here; each passes it through cs.SimpleConnectToDB before
    ''' running a command, since a reader opened with CloseConnection may have closed it.
    ''' </summary>
    Private m_cn As SqlConnection
    ''' <summary>
    ''' Set by TryLogIn to the same TUserInfo object the caller passed, so flags, tbChannels,
    ''' arChannels and arCartabls written here are visible through the caller's reference too.
    ''' </summary>
    Public m_UserInfo As TUserInfo = Nothing
    ''' <summary>
    ''' Upper-cased nickname stored by TryLogIn; ChangePass updates the password of this user.
    ''' </summary>
    Public sUserName As String = ""
    ''' <summary>
    ''' -1 until InitUsers or TryLogIn sets it; concatenated into the queries of
    ''' SecurityFormatChecker and ImportChannelSetting.
    ''' </summary>
    Private iUserId As Integer = -1
    Dim cs As New clsSQLConnection

    Public Function IsAccessibleChannel(ByVal iChannelId As Integer) As Boolean
        Try
            ' With no channel table loaded, every channel is treated as open. Any exception,
            ' including one from a null m_UserInfo, yields False.
            If m_UserInfo.tbChannels Is Nothing Then Return True
            Dim dr() As DataRow = m_UserInfo.tbChannels.Select(" iObjectId = " & iChannelId.ToString)
            If dr.Length > 0 Then
                ' Only level 1 grants access, and a stored 0 or any other level denies it.
                ' Channels with no row fall to the Else and are open.
                Return dr(0)("IAccessLevel") = 1
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a filter that excludes every cartable the user may not read: unreadable ids 3 and 8
    ''' give " ID &lt;&gt;  3 And  ID &lt;&gt;  8", and the result is empty when all are readable.
    ''' The string has no leading And, so the caller joins it.
    ''' </summary>
    Public Function GetAccessibleCartbale() As String
        If m_UserInfo.arCartabls Is Nothing Then Return ""
        Try
            Dim sReturn As String = ""
            For i As Integer = 0 To m_UserInfo.arCartabls.Count - 1
                If Not m_UserInfo.arCartabls(i).m_bRead Then
                    If sReturn.Length > 0 Then sReturn += " And "
                    sReturn += " ID <>  " + m_UserInfo.arCartabls(i).m_sId.ToString
                End If
            Next
            Return sReturn
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Excludes channels whose iAccessLevel is 0; channels at other levels or without a row stay
    ''' visible. Rows 5 (level 0), 7 (level 1) and 9 (level 0) give " And (  ( c.[ChannelId]
    ''' &lt;&gt; 5)  and  ( c.[ChannelId] &lt;&gt; 9)  ) ". The leading And lets a caller append it
    ''' after an existing condition, and the query must alias the channel table as c.
    ''' </summary>
    Public Function GetChannels() As String
        Try
            If m_UserInfo.tbChannels Is Nothing Then Return ""
            Dim sReturn As String = ""
            Dim dr As DataRow
            For i As Integer = 0 To m_UserInfo.tbChannels.Rows.Count - 1
                dr = m_UserInfo.tbChannels.Rows(i)

                If dr("iAccessLevel") = 0 Then
                    If sReturn.Length > 0 Then sReturn += " and "
                    sReturn += " ( c.[ChannelId] <> " + dr("iObjectId").ToString + ") "
                End If
            Next
            If sReturn.Length > 0 Then
                sReturn = " And ( " + sReturn + " ) "
            End If

            Return sReturn
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same shape as GetChannels, but built from arChannels and excluding channels whose m_bActive
    ''' is False, that is entries whose fourth field in the CHANNELS string read FALSE.
    ''' </summary>
    Public Function GetOldChannel() As String
        Try
            If m_UserInfo.arChannels Is Nothing Then Return ""
            Dim sReturn As String = ""
            Dim ch As TChannel
            For i As Integer = 0 To m_UserInfo.arChannels.Count - 1
                ch = m_UserInfo.arChannels(i)
                If Not ch.m_bActive Then
                    If sReturn.Length > 0 Then sReturn += " and "
                    sReturn += " ( c.[ChannelId] <> " + ch.m_nChannelId.ToString + ") "
                End If
            Next
            If sReturn.Length > 0 Then
                sReturn = " And ( " + sReturn + " ) "
            End If

            Return sReturn
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Another exclusion filter for unreadable cartables. Wrapping both the id and the cast ID in
    ''' pipes makes CHARINDEX match only the whole value, so id 3 does not exclude ID 13; a result
    ''' of 0 means no match, so &lt;= 0 keeps the row. A null arCartabls or a failure mid-loop is
    ''' swallowed, and whatever was built so far is still closed with " ) ".
    ''' </summary>
    Public Function GetCartablAccessID() As String
        Dim sReturn As String = ""
        Try

            For i As Integer = 0 To m_UserInfo.arCartabls.Count - 1
                If Not m_UserInfo.arCartabls(i).m_bRead Then
                    If sReturn.Length > 0 Then
                        sReturn += " And "
                    Else
                        sReturn = " ( "
                    End If
                    sReturn += "( CHARINDEX('|" + m_UserInfo.arCartabls(i).m_sId + "|' ,'|' + Cast (ID as nvarchar(100)) + '|',0) <= 0 )  "
                End If
            Next
        Catch ex As Exception

        End Try
        If sReturn.Length > 0 Then
            sReturn += " ) "
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Combines the record filters into one parenthesised condition, and read access to the records
    ''' list lifts every restriction. Otherwise fax read access admits rows with a FaxId, readable
    ''' cartables are ORed in, and channel exclusions are ANDed on. The parts are joined without
    ''' extra grouping, so SQL's usual precedence applies and AND binds before OR. The query must
    ''' alias the fax table as i and the channel table as c.
    ''' </summary>
    Public Function GetSecurity() As String
        Dim sReturn As String = ""
        If m_UserInfo.bAccessToRRecordsList Then Return ""
        If m_UserInfo.bAccessToSFax Then
            sReturn += " not (i.FaxId is null) "
        End If

        Dim sCartabl As String = GetCartablAccess()
        If sCartabl.Length > 0 Then
            If sReturn.Length > 0 Then
                sReturn += " OR "
            End If
            sReturn += " ( " + sCartabl + " )"
        End If

        Dim sChannels As String = GetChannels()
        If sChannels.Length > 0 Then
            If sReturn.Length > 0 Then
                sReturn += " AND "
            End If
            ' GetChannels starts with " And ( "; cutting at the first parenthesis drops that
            ' connective, so this method supplies its own AND.
            Dim i As Integer = sChannels.IndexOf("(")

            sReturn += " ( " + sChannels.Substring(i, sChannels.Length - i) + " ) "
        End If
        Return " ( " + sReturn + " ) "
    End Function

    ''' <summary>
    ''' ORs one clause per readable cartable, each matching rows whose SecurityCartablId holds the
    ''' id between pipes, so a column holding |3|8| matches cartables 3 and 8 but not 13. Returns
    ''' empty when no cartable is readable or the list is missing, since the exception is swallowed.
    ''' </summary>
    Public Function GetCartablAccess() As String
        Dim sReturn As String = ""
        Dim i As Integer = 0
        Try

            For i = 0 To m_UserInfo.arCartabls.Count - 1
                If m_UserInfo.arCartabls(i).m_bRead Then
                    If sReturn.Length > 0 Then
                        sReturn += " OR "
                    Else
                        sReturn = " ( "
                    End If
                    sReturn += " ( CHARINDEX('|" + m_UserInfo.arCartabls(i).m_sId + "|' ,SecurityCartablId,0) > 0 ) "
                End If
            Next
        Catch ex As Exception

        End Try
        If sReturn.Length > 0 Then
            sReturn += " ) "
        End If
        Return sReturn

    End Function

    ''' <summary>
    ''' sCartablId is a pipe-separated id list, and empty pieces from leading or trailing pipes are
    ''' skipped. The outer loop runs over arCartabls, so for "|8|3|" whichever of 3 and 8 comes
    ''' first in arCartabls is returned, not the first id in the string. Nothing means no match or a
    ''' failure such as a null list.
    ''' </summary>
    Public Function GetCartablAccessiblility(ByVal sCartablId As String) As TCartabl
        Try
            Dim sele() As String = sCartablId.Split("|")

            For i As Integer = 0 To m_UserInfo.arCartabls.Count - 1
                For isel As Integer = 0 To sele.Length - 1
                    If sele(isel).Length > 0 AndAlso m_UserInfo.arCartabls(i).m_sId = sele(isel) Then
                        Return m_UserInfo.arCartabls(i)
                    End If
                Next
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Delegates to clsUsers and converts its answer with CInt.
    ''' </summary>
    Public Function GetAccessLevel(ByVal iId As String) As Integer
        Dim u As New clsUsers
        Return CInt(u.GetAccessLevel(iId))
    End Function

    ''' <summary>
    ''' Checks the old password against the stored value from TryLogIn before updating the row of
    ''' Me.sUserName. Any answer from clsUsers.Update that contains ~, or is exactly "Z", reaches
    ''' the success message. "Z1" means the user was not found, and any other text is shown verbatim
    ''' and fails.
    ''' </summary>
    Public Function ChangePass(ByVal oldpass As String, ByVal newpass As String) As Boolean
        Dim u As New clsUsers
        If u.ComparationPureAndOrig(oldpass, m_UserInfo.sPassword) = False Then
            MsgBox("incorrect password!", MsgBoxStyle.Critical)
            Return False
        End If
        Dim mstr As String = u.Update(sUserName, newpass)
        If mstr.Contains("~") Then
        Else
            Select Case mstr
                ' Empty case: "Z" leaves the Select and falls through to the success path.
                Case "Z"
                Case "Z1"
                    MsgBox("no such username!")
                    Return False
                Case Else
                    MsgBox(mstr)
                    Return False
            End Select
        End If
        MsgBox("Successfully changed password!")
        Return True
    End Function

    ''' <summary>
    ''' Same result handling as ChangePass, but with no old-password check, for setting another
    ''' user's password by name.
    ''' </summary>
    Public Function AdminChangePass(ByVal sClientUserName As String, ByVal newpass As String) As Boolean
        Dim u As New clsUsers
        Dim mstr As String = u.Update(sClientUserName, newpass)
        If mstr.Contains("~") Then
        Else
            Select Case mstr
                Case "Z"
                Case "Z1"
                    MsgBox("no such username!")
                    Return False
                Case Else
                    MsgBox(mstr)
                    Return False
            End Select
        End If
        MsgBox("Successfully changed password!")
        Return True
    End Function

    ''' <summary>
    ''' clsUsers.Save signals success with a string containing ~, which is handed back through
    ''' sUserInfo, while "Z2" means the name is taken. Unlike the password methods, "Z" is not
    ''' treated as success here.
    ''' </summary>
    Public Function CreateUser(ByVal Userinf As TUserInfo, ByRef sUserInfo As String) As Boolean
        Dim u As New clsUsers
        Dim sResult As String = u.Save(Userinf.sUserName, Userinf.sPassword, Userinf.iLevel)
        If sResult.Contains("~") Then
            sUserInfo = sResult
            Return True
        Else
            Select Case sResult
                Case "Z2"
                    MsgBox("This User Already Exist!", MsgBoxStyle.Exclamation)
                    Return False
                Case Else
                    MsgBox(sResult)
                    Return False
            End Select
        End If
    End Function

    ''' <summary>
    ''' Any non-empty advanced-access string for the object denies search; an empty one allows it.
    ''' </summary>
    Public Shared Function IsAccessedToSearch(ByRef sc As clsSecurityObjects, ByVal iUserId As Integer, ByVal ObjName As String) As Boolean
        Dim stracc As String = sc.GetAdvAccess(iUserId, ObjName)
        If stracc.Length > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Single-level check for features without modes: codes 0 and 1, and any negative code, grant
    ''' access, while 2 and above deny.
    ''' </summary>
    Public Shared Function IsAccessed(ByVal iac As Integer) As Boolean
        Return iac <= 1
    End Function
    'new setup.
    Public Shared Function IsAccessed(ByRef ac As Integer, ByVal mode As enmSecurityAccessMod) As Boolean
        ' -1 grants every mode. Otherwise as many trailing digits of ac as the mode value has are
        ' compared as text with the mode value, and for equal-length digit strings text order
        ' matches numeric order. With made-up values ac = 352 and a mode worth 5, the last digit
        ' "2" is below "5", so access is denied; a mode worth 50 compares "52" and grants it.
        If ac = -1 Then Return True
        Dim iAccessMode As Integer = mode
        Dim stac As String = ac.ToString
        Dim sAccessMode As String = iAccessMode.ToString
        ' A code shorter than the mode value cannot hold that mode's digits, so access is denied.
        If stac.Length < sAccessMode.Length Then Return False
        Dim sComp As String = stac.Substring(stac.Length - sAccessMode.Length)
        If sComp >= sAccessMode Then
            Return True
        Else
            Return False
        End If
    End Function

    'end new setup.

    Public Function InitUsers(ByVal iId As Integer) As Boolean
        ' Loads the [User] row by id, logs it in through TryLogIn, converts legacy channel
        ' settings, then loads the per-channel table. Returns True only when the row exists and
        ' every step finished; an exception shows its message and returns False.
        Dim dr As SqlDataReader = Nothing

        Try
            ' Set first because SecurityFormatChecker and ImportChannelSetting filter by this
            ' field.
            iUserId = iId
            m_cn = cs.SimpleConnectToDB(m_cn)
            Dim command As New SqlCommand("Select * From [User] Where Id = " + iId.ToString, m_cn)
            command.Connection = m_cn
            ' CloseConnection ties m_cn to this reader, and the Finally block closes the reader if
            ' an early failure left it open.
            dr = command.ExecuteReader(CommandBehavior.CloseConnection)

            If dr.HasRows Then
                ' getting the info.

                dr.Read()
                Dim inf As New TUserInfo
                'with nickname and chdesignation..
                inf.iId = dr("Id")
                ' The level is kept as a string code; TryLogIn maps "0", "1" and "2" to fixed
                ' profiles and any other code to per-object access.
                inf.chDes = dr("iLevel").ToString
                ' Becomes both m_UserInfo.sUserName and Me.sUserName inside TryLogIn.
                inf.sUserName = LTrim(RTrim(dr("NickName"))).ToUpper
                ' The stored hash, which ChangePass checks the old password against. The reader is
                ' closed first, since the log-in runs its own commands on m_cn.
                Dim sPass As String = dr("Password").ToString
                dr.Close()
                ' TryLogIn makes inf the m_UserInfo object, so the tbChannels assignment below
                ' lands on this same object. For a custom level, GetUserAccesses reads the
                ' CHANNELS string here, before SecurityFormatChecker deletes it.
                TryLogIn(inf.sUserName, sPass, inf)
                ' The CHANNELS list just read becomes CHANNELID objects, which fill tbChannels.
                SecurityFormatChecker()
                ' Closing the reader also closed m_cn because of CloseConnection, so the
                ' connection is obtained again for the adapter.
                m_cn = cs.SimpleConnectToDB(m_cn)
                ' Only CHANNELID rows feed tbChannels, which IsAccessibleChannel and GetChannels
                ' read; level 1 opens a channel and 0 closes it.
                Dim da As New SqlDataAdapter("Select iObjectId, iAccessLevel From tblSecurityObjects Where chObjectName = 'CHANNELID' And iUserId = @iUserId", m_cn)
                da.SelectCommand.Parameters.AddWithValue("@iUserId", iId)
                m_UserInfo.tbChannels = New DataTable
                da.Fill(m_UserInfo.tbChannels)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            If Not (dr Is Nothing) Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Resolves a server name, card number and channel number to a ChannelId in three lookups,
    ''' returning False when any step finds no row, a null or 0. If the user has no
    ''' tblSecurityObjects row for that object id, it inserts a CHANNELID row with access mode 3,
    ''' access level 1 or 0 from bAccess, and the given date. An existing row is left unchanged.
    ''' </summary>
    Private Function ImportChannelSetting(ByVal sRecordServerName As String, ByVal iCardNum As Integer, ByVal iChannelNum As Integer, ByVal iDate As Integer, ByVal bAccess As Boolean) As Boolean

        Dim iServerId As Integer = 0
        Dim iChannelId As Integer = 0
        Dim iCardId As Integer = 0
        Dim o As Object = Nothing
        m_cn = cs.SimpleConnectToDB(m_cn)
        Dim command As New SqlCommand("Select ServerId From OfflineRecordServers Where ServerName=@ServerName", m_cn)
        command.Parameters.AddWithValue("@ServerName", sRecordServerName)
        o = command.ExecuteScalar()
        If IsDBNull(o) OrElse o Is Nothing OrElse o = 0 Then Return False
        iServerId = o
        command.CommandText = "Select CardId From OfflineCard Where RecordServerId = " + iServerId.ToString + " And CardNum =" + iCardNum.ToString
        o = command.ExecuteScalar()
        If IsDBNull(o) OrElse o Is Nothing OrElse o = 0 Then Return False
        iCardId = o
        command.CommandText = "Select ChannelId From OfflineChannel Where RecordServerId = " + iServerId.ToString + " And CardId =" + iCardId.ToString + " And ChannelNum = " + iChannelNum.ToString
        o = command.ExecuteScalar()
        If IsDBNull(o) OrElse o Is Nothing OrElse o = 0 Then Return False
        iChannelId = o

        ' The existence check matches on object id and user only, not on chObjectName.
        command.CommandText = "Select iId From tblSecurityObjects Where iObjectId = " + iChannelId.ToString + " And iUserId = " + iUserId.ToString
        o = command.ExecuteScalar()
        If IsDBNull(o) OrElse o Is Nothing OrElse o = 0 Then
            command.CommandText = "INSERT INTO [tblSecurityObjects] " & _
                                     " ([chProject] " & _
                                     " ,[chObjectName] " & _
                                     " ,[iAccessMode] " & _
                                     " ,[iUserId] " & _
                                     " ,[iAccessLevel] " & _
                                     " ,[iDate] " & _
                                     " ,[iObjectId]) " & _
                                " VALUES " & _
                                      "('NorvivexCotactManagr' " & _
                                      ",'CHANNELID',3," + iUserId.ToString + "," + IIf(bAccess, "1", "0") + "," + _
                                      iDate.ToString + "," + iChannelId.ToString + ")"
            command.ExecuteNonQuery()
        End If

    End Function

    ''' <summary>
    ''' Packs today's Persian-calendar date into one yyyymmdd integer (year times 10000, plus month
    ''' times 100, plus day), so month 7, day 5 ends in 0705 and later dates compare greater.
    ''' </summary>
    Shared Function GetFarsiDate() As Integer
        Dim p As New System.Globalization.PersianCalendar
        Return p.GetYear(Now) * 10000 + p.GetMonth(Now) * 100 + p.GetDayOfMonth(Now)
    End Function

    ''' <summary>
    ''' Converts the legacy CHANNELS entry, a pipe-separated list of server~card~channel~access
    ''' records, into one CHANNELID row per channel. It then deletes the CHANNELS row so the
    ''' conversion runs once. Returns True when there is nothing to convert or all went through, and
    ''' False on any exception.
    ''' </summary>
    Private Function SecurityFormatChecker() As Boolean
        SecurityFormatChecker = True
        Try
            m_cn = cs.SimpleConnectToDB(m_cn)
            Dim command As New SqlCommand("Select chAdv From [tblSecurityObjects] Where iUserId = " + iUserId.ToString + " And chObjectName='CHANNELS'", m_cn)
            Dim o As Object = command.ExecuteScalar
            If IsDBNull(o) OrElse o Is Nothing OrElse o.ToString.Length = 0 Then Return True

            Dim stmp() As String = o.ToString.Split("|")
            Dim s2() As String = Nothing
            Dim iDate As Integer = GetFarsiDate()
            For i As Integer = 0 To stmp.Length - 1
                s2 = stmp(i).Split("~")
                ' Records with fewer than four fields are skipped, and extra fields such as a
                ' cached channel id are ignored.
                If s2.Length < 4 Then Continue For
                ' The text fields convert implicitly to Integer and Boolean. A value like "abc"
                ' throws, the Catch returns False and the CHANNELS row is not deleted, so the
                ' conversion runs again on the next log-in.
                ImportChannelSetting(s2(0), s2(1), s2(2), iDate, s2(3))
            Next
            command.CommandText = "Delete From tblSecurityObjects Where iUserId = " + iUserId.ToString + " And chObjectName='CHANNELS'"
            command.ExecuteNonQuery()
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up the ChannelID for a server name, card number and channel number with a three-table
    ''' join. Returns -1 when no row matches and 0 when the query throws.
    ''' </summary>
    Private Function GetChannelID(ByVal sServerName As String, ByVal nCardNum As String, ByVal nChannelNum As String) As Integer
        Try
            Dim command As SqlCommand
            Dim o As Object
            m_cn = cs.SimpleConnectToDB(m_cn)
            ' The vbTab between the alias ca and on serves as the whitespace separating them.
            command = New SqlCommand("select ch.ChannelID from   offlinechannel ch inner join OfflineCard ca" & vbTab & _
            "on ca.CardID = ch.CardID  inner join  OfflineRecordServers srv on srv.ServerID = ch.RecordServerID  where srv.ServerName = @ServerName and ca.CardNum = @CardNum and ch.ChannelNum = @ChannelNum ", m_cn)
            command.Parameters.AddWithValue("@ServerName", sServerName)
            command.Parameters.AddWithValue("@CardNum", nCardNum)
            command.Parameters.AddWithValue("@ChannelNum", nChannelNum)
            o = command.ExecuteScalar()
            If Not IsDBNull(o) AndAlso Not o Is Nothing Then
                Return o
            Else
                Return -1
            End If
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Builds a custom user's flags from per-object access codes; the String parameter iUserId
    ''' shadows the class field of the same name. Each code is read once per object name. Modal
    ''' features test it against the Read, Write, Delete and Play modes, simple features use the
    ''' single-level IsAccessed, and each S flag copies the matching R flag.
    ''' </summary>
    Public Function GetUserAccesses(ByVal iUserId As String, ByRef uf As TUserInfo) As TUserInfo
        If uf Is Nothing Then uf = New TUserInfo
        uf.iLevel = GetAccessLevel(iUserId)
        ' Flags are cleared first so a reused TUserInfo keeps no rights from an earlier log-in.
        uf.bAccessToCreateUser = False
        uf.bAccessToRemoveUser = False
        uf.bAccessToRRecordsList = False
        uf.bAccessToWRecordsList = False
        uf.bAccessToDRecordsList = False
        uf.bAccessToPRecordsList = False
        uf.bAccessToSetting = False
        uf.bAccessToOnlinePlay = False
        uf.bAccessToRPhoneBook = False
        uf.bAccessToWPhoneBook = False
        uf.bAccessToDPhoneBook = False
        uf.bAccessToRCC = False
        uf.bAccessToWCC = False
        uf.bAccessToDCC = False
        uf.bAccessToPCC = False
        uf.bAccessToSCC = False
        uf.bAccessToRFax = False
        uf.bAccessToWFax = False
        uf.bAccessToDFax = False
        uf.bAccessToPFax = False
        uf.bAccessToSFax = False
        uf.bAccessToLogFile = False
        uf.bAccessToUsageReport = False
        uf.bAccessToRecordReport = False
        uf.bAccessToWebSetting = False
        uf.bAccessToServiceMonitoring = False
        uf.bAccessToProgramFolder = False
        uf.bAccessToAddCartable = False
        Dim i As Integer
        Dim sec As New clsSecurityObjects
        i = sec.GetAccess(iUserId, RECORDSLIST)
        uf.bAccessToRRecordsList = IsAccessed(i, enmSecurityAccessMod.Read)
        uf.bAccessToWRecordsList = IsAccessed(i, enmSecurityAccessMod.Write)
        uf.bAccessToDRecordsList = IsAccessed(i, enmSecurityAccessMod.Delete)
        uf.bAccessToPRecordsList = IsAccessed(i, enmSecurityAccessMod.Play)
        uf.bAccessToSRecordsList = uf.bAccessToRRecordsList
        i = sec.GetAccess(iUserId, FAX)
        uf.bAccessToRFax = IsAccessed(i, enmSecurityAccessMod.Read)
        uf.bAccessToWFax = IsAccessed(i, enmSecurityAccessMod.Write)
        uf.bAccessToDFax = IsAccessed(i, enmSecurityAccessMod.Delete)
        uf.bAccessToPFax = IsAccessed(i, enmSecurityAccessMod.Play)
        uf.bAccessToSFax = uf.bAccessToRFax
        i = sec.GetAccess(iUserId, CC)
        uf.bAccessToRCC = IsAccessed(i, enmSecurityAccessMod.Read)
        uf.bAccessToWCC = IsAccessed(i, enmSecurityAccessMod.Write)
        uf.bAccessToDCC = IsAccessed(i, enmSecurityAccessMod.Delete)
        uf.bAccessToPCC = IsAccessed(i, enmSecurityAccessMod.Play)
        uf.bAccessToSCC = uf.bAccessToRCC

        i = sec.GetAccess(iUserId, PHONEBOOK)
        uf.bAccessToRPhoneBook = IsAccessed(i, enmSecurityAccessMod.Read)
        uf.bAccessToWPhoneBook = IsAccessed(i, enmSecurityAccessMod.Write)
        uf.bAccessToDPhoneBook = IsAccessed(i, enmSecurityAccessMod.Delete)

        i = sec.GetAccess(iUserId, SECURITY)
        uf.bAccessToCreateUser = IsAccessed(i, enmSecurityAccessMod.CreateUser)
        uf.bAccessToRemoveUser = IsAccessed(i, enmSecurityAccessMod.DelUser)

        i = sec.GetAccess(iUserId, SETTING)
        uf.bAccessToSetting = IsAccessed(i, enmSecurityAccessMod.OnlinePlay)

        i = sec.GetAccess(iUserId, ONLINEPLAY)
        uf.bAccessToOnlinePlay = IsAccessed(i, enmSecurityAccessMod.OnlinePlay)

        i = sec.GetAccess(iUserId, RLSTATUS)
        uf.bAccessToRLStatus = IsAccessed(i)

        i = sec.GetAccess(iUserId, RECORDREPORT)
        uf.bAccessToRecordReport = IsAccessed(i)

        i = sec.GetAccess(iUserId, USAGEREPORT)
        uf.bAccessToUsageReport = IsAccessed(i)

        i = sec.GetAccess(iUserId, RECORDERSETTING)
        uf.bAccessToRecorderSetting = IsAccessed(i)

        i = sec.GetAccess(iUserId, HARDWAREMAINTENANCE)
        uf.bAccessToHardwareMaintenance = IsAccessed(i)

        i = sec.GetAccess(iUserId, LOGFILE)
        uf.bAccessToLogFile = IsAccessed(i)

        i = sec.GetAccess(iUserId, WEBSETTING)
        uf.bAccessToWebSetting = IsAccessed(i)

        i = sec.GetAccess(iUserId, SERVICEMONITORING)
        uf.bAccessToServiceMonitoring = IsAccessed(i)

        i = sec.GetAccess(iUserId, PROGRAMFOLDER)
        uf.bAccessToProgramFolder = IsAccessed(i)

        i = sec.GetAccess(iUserId, CHANGEPASSWORD)
        uf.bAccessToChangePassword = IsAccessed(i)

        i = sec.GetAccess(iUserId, ADDCARTABLE)
        uf.bAccessToAddCartable = IsAccessed(i)

        i = sec.GetAccess(iUserId, ICONWINDOW)
        uf.bAccessToIconWindows = IsAccessed(i)

        Dim stmp As String = ""
        ' stmp receives the channel list as server~card~channel~active[~channelId] records
        ' separated by pipes.
        sec.GetChannelAccess(iUserId, stmp)
        uf.arChannels.Clear()
        uf.bAccessToCartables = False
        Dim bChIdChange As Boolean = False
        If stmp.Length > 0 Then
            Dim channels() As String = stmp.Split("|")
            Dim s2() As String
            Dim s As String = ""
            Dim ch As TChannel
            For i = 0 To channels.Length - 1
                If channels(i).Length > 0 Then
                    s2 = channels(i).Split("~")
                    If s2.Length < 4 Then Continue For
                    ch = New TChannel
                    ch.m_bActive = False
                    ch.m_channelnum = s2(2)
                    ch.m_nCardNum = s2(1)
                    ch.m_sServer = s2(0)

                    ' A channel is active unless its fourth field reads FALSE in any letter case.
                    ch.m_bActive = UCase(s2(3)) <> "FALSE"
                    If s2.Length > 4 Then
                        ch.m_nChannelId = s2(4)
                    Else
                        bChIdChange = True
                        ' Four-field records have no stored id, so the id is looked up and the
                        ' list marked for rewriting; with a found id 41, "SRV~2~5~True" becomes
                        ' "SRV~2~5~True~41".
                        ch.m_nChannelId = GetChannelID(ch.m_sServer, ch.m_nCardNum, ch.m_channelnum)
                    End If
                    If s.Length > 0 Then s += "|"
                    s += ch.m_sServer + "~" + ch.m_nCardNum + "~" + ch.m_channelnum + "~" + ch.m_bActive.ToString + "~" + ch.m_nChannelId.ToString
                    uf.arChannels.Add(ch)
                End If
            Next
            If s.Length > 0 AndAlso bChIdChange Then
                ' Writes the rebuilt five-field list back only when at least one id was looked up,
                ' so later log-ins can skip the lookups.
                sec.Save("CHANNELS", 4, iUserId, s, 0, "TelsacontactManager", 0)
            End If
        End If
        stmp = ""
        ' stmp receives cartable records as id~read~edit~delete~play separated by pipes; a list
        ' without any ~ is ignored.
        sec.GetCartablsAccess(iUserId, stmp)
        Dim iBlackList As Integer = sec.GetBlackListCartableId
        Dim cart As TCartabl = Nothing
        If stmp.Contains("~") Then
            Dim cartabl() As String = stmp.Split("|")
            Dim s3() As String
            If cartabl.Length > 0 Then
                For i = 0 To cartabl.Length - 1
                    s3 = cartabl(i).Split("~")
                    ' Only records with at least five fields are used.
                    If s3.Length > 4 Then
                        cart = New TCartabl
                        cart.m_sId = s3(0)
                        ' Boolean.Parse accepts only True or False in any case. Other text throws,
                        ' and TryLogIn's inner Catch swallows it, leaving later cartables
                        ' unloaded.
                        cart.m_bRead = Boolean.Parse(s3(1))
                        cart.m_bEdit = Boolean.Parse(s3(2))
                        cart.m_bDelete = Boolean.Parse(s3(3))
                        cart.m_bPlay = Boolean.Parse(s3(4))
                        ' bAccessToCartables ends True when any cartable is readable.
                        uf.bAccessToCartables = uf.bAccessToCartables Or cart.m_bRead
                        ' Appended to whatever arCartabls already holds; only arChannels is
                        ' cleared above.
                        uf.arCartabls.Add(cart)
                    End If
                Next
            End If
        End If
        Return uf

    End Function

    ''' <summary>
    ''' Guest profile: clears every listed flag and sets the level to Guest; flags not listed keep
    ''' their previous values.
    ''' </summary>
    Private Sub GuestAccess()
        m_UserInfo.bAccessToCreateUser = False
        m_UserInfo.bAccessToRemoveUser = False
        m_UserInfo.bAccessToRRecordsList = False
        m_UserInfo.bAccessToWRecordsList = False
        m_UserInfo.bAccessToDRecordsList = False
        m_UserInfo.bAccessToPRecordsList = False
        m_UserInfo.bAccessToSRecordsList = False
        m_UserInfo.bAccessToRCC = False
        m_UserInfo.bAccessToWCC = False
        m_UserInfo.bAccessToDCC = False
        m_UserInfo.bAccessToPCC = False
        m_UserInfo.bAccessToSCC = False
        m_UserInfo.bAccessToRFax = False
        m_UserInfo.bAccessToWFax = False
        m_UserInfo.bAccessToDFax = False
        m_UserInfo.bAccessToPFax = False
        m_UserInfo.bAccessToSFax = False
        m_UserInfo.bAccessToSetting = False
        m_UserInfo.bAccessToOnlinePlay = False
        m_UserInfo.bAccessToRPhoneBook = False
        m_UserInfo.bAccessToWPhoneBook = False
        m_UserInfo.bAccessToDPhoneBook = False
        m_UserInfo.bAccessToAddCartable = False
        m_UserInfo.bAccessToCartables = False
        m_UserInfo.bAccessToHardwareMaintenance = False
        m_UserInfo.bAccessToLogFile = False
        m_UserInfo.bAccessToWebSetting = False
        m_UserInfo.bAccessToServiceMonitoring = False
        m_UserInfo.bAccessToProgramFolder = False
        m_UserInfo.iLevel = enmSecurityUserLevel.Guest
    End Sub

    ''' <summary>
    ''' Limited profile: only Setting and the three phone book flags are granted, and every other
    ''' listed flag is cleared.
    ''' </summary>
    Private Sub LimitedAccess()
        m_UserInfo.bAccessToCreateUser = False
        m_UserInfo.bAccessToRemoveUser = False
        m_UserInfo.bAccessToRRecordsList = False
        m_UserInfo.bAccessToWRecordsList = False
        m_UserInfo.bAccessToDRecordsList = False
        m_UserInfo.bAccessToPRecordsList = False
        m_UserInfo.bAccessToSetting = True
        m_UserInfo.bAccessToOnlinePlay = False
        m_UserInfo.bAccessToRPhoneBook = True
        m_UserInfo.bAccessToWPhoneBook = True
        m_UserInfo.bAccessToDPhoneBook = True
        m_UserInfo.bAccessToAddCartable = False
        m_UserInfo.bAccessToRCC = False
        m_UserInfo.bAccessToWCC = False
        m_UserInfo.bAccessToDCC = False
        m_UserInfo.bAccessToPCC = False
        m_UserInfo.bAccessToSCC = False
        m_UserInfo.bAccessToRFax = False
        m_UserInfo.bAccessToWFax = False
        m_UserInfo.bAccessToDFax = False
        m_UserInfo.bAccessToPFax = False
        m_UserInfo.bAccessToSFax = False
        m_UserInfo.bAccessToCartables = False
        m_UserInfo.bAccessToLogFile = False
        m_UserInfo.bAccessToWebSetting = False
        m_UserInfo.bAccessToServiceMonitoring = False
        m_UserInfo.bAccessToProgramFolder = False
        m_UserInfo.bAccessToChangePassword = False
        m_UserInfo.bAccessToHardwareMaintenance = False
        m_UserInfo.iLevel = enmSecurityUserLevel.Limited

    End Sub

    ''' <summary>
    ''' Admin rights come from TUserInfo.Admin.
    ''' </summary>
    Public Sub AdminAccess()
        m_UserInfo.Admin()
    End Sub

    ''' <summary>
    ''' No password comparison happens here. info becomes m_UserInfo (the same object) and receives
    ''' the name and password, then chDes picks the profile: "0" guest, "1" limited, "2" admin, and
    ''' any other code marks the user Custom and loads per-object rights. Errors while applying
    ''' rights are swallowed and still return True; only an error before that returns False.
    ''' </summary>
    Public Function TryLogIn(ByVal sUserName As String, ByVal sPass As String, ByRef info As TUserInfo) As Boolean
        Try
            m_UserInfo = info
            m_UserInfo.sUserName = sUserName
            ' The parameter shadows the field, so Me is needed to set the name that ChangePass
            ' later uses.
            Me.sUserName = sUserName
            m_UserInfo.sPassword = sPass

            iUserId = m_UserInfo.iId

            Try
                Select Case m_UserInfo.chDes
                    Case "0"
                        GuestAccess()
                    Case "1"
                        LimitedAccess()
                    Case "2"
                        AdminAccess()
                    Case Else
                        m_UserInfo.iLevel = enmSecurityUserLevel.Custom
                        GetUserAccesses(m_UserInfo.iId.ToString, m_UserInfo)
                End Select
            Catch ex As Exception
            End Try

            Return True
        Catch ex As Exception
        End Try

    End Function

End Class
