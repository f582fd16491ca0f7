''' <summary>
''' The logged-in user and the rights that clsSecurityManager loads for it.
''' </summary>
Public Class TUserInfo
    Public sUserName As String = ""
    ' The stored password hash, which ChangePass checks the old password against.
    Public sPassword As String = ""
    Public iId As Integer
    ' The stored level as text: "0" Guest, "1" Limited, "2" Admin, anything else Custom.
    Public chDes As String = ""
    Public iLevel As enmSecurityUserLevel
    Public bAccessToCreateUser As Boolean
    Public bAccessToRemoveUser As Boolean
    Public bAccessToRRecordsList As Boolean
    Public bAccessToWRecordsList As Boolean
    Public bAccessToDRecordsList As Boolean
    Public bAccessToPRecordsList As Boolean
    Public bAccessToSRecordsList As Boolean
    Public bAccessToRFax As Boolean
    Public bAccessToWFax As Boolean
    Public bAccessToDFax As Boolean
    Public bAccessToPFax As Boolean
    Public bAccessToSFax As Boolean
    Public bAccessToRCC As Boolean
    Public bAccessToWCC As Boolean
    Public bAccessToDCC As Boolean
    Public bAccessToPCC As Boolean
    Public bAccessToSCC As Boolean
    Public bAccessToRPhoneBook As Boolean
    Public bAccessToWPhoneBook As Boolean
    Public bAccessToDPhoneBook As Boolean
    Public bAccessToSetting As Boolean
    Public bAccessToOnlinePlay As Boolean
    Public bAccessToRLStatus As Boolean
    Public bAccessToRecordReport As Boolean
    Public bAccessToUsageReport As Boolean
    Public bAccessToRecorderSetting As Boolean
    Public bAccessToHardwareMaintenance As Boolean
    Public bAccessToLogFile As Boolean
    Public bAccessToWebSetting As Boolean
    Public bAccessToServiceMonitoring As Boolean
    Public bAccessToProgramFolder As Boolean
    Public bAccessToChangePassword As Boolean
    Public bAccessToAddCartable As Boolean
    Public bAccessToIconWindows As Boolean
    Public bAccessToCartables As Boolean
    ' The CHANNELS list of the user's security objects.
    Public arChannels As New List(Of TChannel)
    ' The cartables list of the user's security objects.
    Public arCartabls As New List(Of TCartabl)
    ' The user's CHANNELID security objects (iObjectId = channel id, iAccessLevel 1 = accessible).
    Public tbChannels As DataTable

    ''' <summary>
    ''' Every right and the Admin level.
    ''' </summary>
    Public Sub Admin()
        bAccessToCreateUser = True
        bAccessToRemoveUser = True
        bAccessToRRecordsList = True
        bAccessToWRecordsList = True
        bAccessToDRecordsList = True
        bAccessToPRecordsList = True
        bAccessToSRecordsList = True
        bAccessToRFax = True
        bAccessToWFax = True
        bAccessToDFax = True
        bAccessToPFax = True
        bAccessToSFax = True
        bAccessToRCC = True
        bAccessToWCC = True
        bAccessToDCC = True
        bAccessToPCC = True
        bAccessToSCC = True
        bAccessToRPhoneBook = True
        bAccessToWPhoneBook = True
        bAccessToDPhoneBook = True
        bAccessToSetting = True
        bAccessToOnlinePlay = True
        bAccessToRLStatus = True
        bAccessToRecordReport = True
        bAccessToUsageReport = True
        bAccessToRecorderSetting = True
        bAccessToHardwareMaintenance = True
        bAccessToLogFile = True
        bAccessToWebSetting = True
        bAccessToServiceMonitoring = True
        bAccessToProgramFolder = True
        bAccessToChangePassword = True
        bAccessToAddCartable = True
        bAccessToIconWindows = True
        bAccessToCartables = True
        iLevel = enmSecurityUserLevel.Admin
    End Sub
End Class

''' <summary>
''' One channel of a recorder: server name, card number and channel number as text.
''' </summary>
Public Class TChannel
    Public m_sServer As String
    Public m_nCardNum As String
    Public m_channelnum As String
    Public m_bActive As Boolean
    Public m_nChannelId As Integer
End Class

''' <summary>
''' The rights of a user on one cartable.
''' </summary>
Public Class TCartabl
    Public m_sId As String
    Public m_bRead As Boolean
    Public m_bEdit As Boolean
    Public m_bDelete As Boolean
    Public m_bPlay As Boolean
End Class
