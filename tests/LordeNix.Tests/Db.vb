Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests' own rows and checks, straight on the database that the library uses.
''' </summary>
Module Db
    ' Runs sql with the values as @p0, @p1, ... and answers its first value.
    Function Exec(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("LordeNix").ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' Every test starts from empty tables.
    Sub Reset()
        For Each table As String In {"[User]", "tblSecurityObjects", "OfflineRecordServers", "OfflineCard", "OfflineChannel", "tblOfflineChannel"}
            Exec("Delete From " & table)
        Next
    End Sub

    ' Servers REC1 (1, active) and REC2 (2, inactive); cards 10 (REC1 card 1), 11 (REC1 card 2,
    ' inactive) and 12 (REC2 card 1); channels 100 and 101 on card 10, 102 on card 11, 103 on 12.
    Sub Recorder()
        For Each row As Object() In {New Object() {1, "REC1", 1}, New Object() {2, "REC2", 0}}
            Exec("Insert Into OfflineRecordServers (ServerId, ServerName, isActive) Values (@p0, @p1, @p2)", row)
        Next
        For Each row As Object() In {New Object() {10, 1, 1, 1}, New Object() {11, 2, 1, 0}, New Object() {12, 1, 2, 1}}
            Exec("Insert Into OfflineCard (CardId, CardNum, RecordServerId, iActive) Values (@p0, @p1, @p2, @p3)", row)
        Next
        For Each row As Object() In {New Object() {100, "ch1", 1, 10, 1}, New Object() {101, "ch2", 2, 10, 1},
                                     New Object() {102, "ch3", 1, 11, 1}, New Object() {103, "ch4", 1, 12, 2}}
            Exec("Insert Into OfflineChannel (ChannelId, Name, ChannelNum, CardId, RecordServerId) Values (@p0, @p1, @p2, @p3, @p4)", row)
        Next
    End Sub

    ' Runs a call that shows a MsgBox and closes the box; shown = the text of the last box.
    Function Answering(Of T)(ByVal action As Func(Of T), ByRef shown As String) As T
        Dim text As String = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                                       f.Close()
                                   Next
                               End Sub
        timer.Start()
        Try
            Return action()
        Finally
            timer.Dispose()
            shown = text
        End Try
    End Function
End Module
