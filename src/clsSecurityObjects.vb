Imports System.Data.SqlClient

''' <summary>
''' The rows of tblSecurityObjects: one object per user and object name, holding an access value
''' (iAccessMode), an access level, an object id and an advanced-access text (chAdv).
''' </summary>
Public Class clsSecurityObjects
    Private m_cn As SqlConnection
    Private m_sql As New clsSQLConnection

    ''' <summary>
    ''' The given column of the user's object, or Nothing when the user has none.
    ''' </summary>
    Private Function GetValue(ByVal chColumn As String, ByVal iUserId As Integer, ByVal chObjectName As String) As Object
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        Dim cmd As New SqlCommand("Select " & chColumn & " From tblSecurityObjects Where iUserId = @iUserId And chObjectName = @chObjectName", m_cn)
        cmd.Parameters.AddWithValue("@iUserId", iUserId)
        cmd.Parameters.AddWithValue("@chObjectName", chObjectName)
        Dim o As Object = cmd.ExecuteScalar()
        If IsDBNull(o) Then Return Nothing
        Return o
    End Function

    ''' <summary>
    ''' The object's access value, -1 when the user has none.
    ''' </summary>
    Public Function GetAccess(ByVal iUserId As Integer, ByVal chObjectName As String) As Integer
        Dim o As Object = GetValue("iAccessMode", iUserId, chObjectName)
        If o Is Nothing Then Return -1
        Return o
    End Function

    ''' <summary>
    ''' The object's advanced-access text, "" when there is none.
    ''' </summary>
    Public Function GetAdvAccess(ByVal iUserId As Integer, ByVal chObjectName As String) As String
        Dim o As Object = GetValue("chAdv", iUserId, chObjectName)
        If o Is Nothing Then Return ""
        Return o.ToString
    End Function

    ''' <summary>
    ''' s = the user's channel list: "server~card~channel~active[~channelId]|...".
    ''' </summary>
    Public Sub GetChannelAccess(ByVal iUserId As Integer, ByRef s As String)
        s = GetAdvAccess(iUserId, "CHANNELS")
    End Sub

    ''' <summary>
    ''' s = the user's cartables list: "id~read~edit~delete~play|...".
    ''' </summary>
    Public Sub GetCartablsAccess(ByVal iUserId As Integer, ByRef s As String)
        s = GetAdvAccess(iUserId, "CARTABLS")
    End Sub

    ''' <summary>
    ''' The object id of the BLACKLISTCARTABLE object, -1 when there is none.
    ''' </summary>
    Public Function GetBlackListCartableId() As Integer
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        Dim o As Object = New SqlCommand("Select iObjectId From tblSecurityObjects Where chObjectName = 'BLACKLISTCARTABLE'", m_cn).ExecuteScalar()
        If o Is Nothing OrElse IsDBNull(o) Then Return -1
        Return o
    End Function

    ''' <summary>
    ''' Inserts the user's object, or replaces the one of that name, dated today (Persian calendar).
    ''' Returns "" or the exception text.
    ''' </summary>
    Public Function Save(ByVal chObjectName As String, ByVal iAccessMode As Integer, ByVal iUserId As Integer, ByVal chAdv As String, ByVal iAccessLevel As Integer, ByVal chProject As String, ByVal iObjectId As Integer) As String
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        If m_cn Is Nothing Then
            Return "no Connection"
        End If
        Dim cmd As New SqlCommand("Delete From tblSecurityObjects Where iUserId = @iUserId And chObjectName = @chObjectName", m_cn)
        cmd.Parameters.AddWithValue("@iUserId", iUserId)
        cmd.Parameters.AddWithValue("@chObjectName", chObjectName)
        cmd.Parameters.AddWithValue("@chProject", chProject)
        cmd.Parameters.AddWithValue("@iAccessMode", iAccessMode)
        cmd.Parameters.AddWithValue("@iAccessLevel", iAccessLevel)
        cmd.Parameters.AddWithValue("@iDate", clsSecurityManager.GetFarsiDate())
        cmd.Parameters.AddWithValue("@iObjectId", iObjectId)
        cmd.Parameters.AddWithValue("@chAdv", chAdv)
        Try
            cmd.ExecuteNonQuery()
            cmd.CommandText = "Insert Into tblSecurityObjects (chProject, chObjectName, iAccessMode, iUserId, iAccessLevel, iDate, iObjectId, chAdv)" & _
                              " Values (@chProject, @chObjectName, @iAccessMode, @iUserId, @iAccessLevel, @iDate, @iObjectId, @chAdv)"
            cmd.ExecuteNonQuery()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Removes every object of the user. Returns "" or the exception text.
    ''' </summary>
    Public Function Delete(ByVal iUserId As Integer) As String
        m_cn = m_sql.SimpleConnectToDB(m_cn)
        If m_cn Is Nothing Then
            Return "no Connection"
        End If
        Dim cmd As New SqlCommand("Delete From tblSecurityObjects Where iUserId = @iUserId", m_cn)
        cmd.Parameters.AddWithValue("@iUserId", iUserId)
        Try
            cmd.ExecuteNonQuery()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
