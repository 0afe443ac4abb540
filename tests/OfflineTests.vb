Imports System.Data.SqlClient
Imports Calrevel.Connect.WebClient

''' <summary>The offline state switches the sample cinema for everyone, so these tests run alone.</summary>
<CollectionDefinition("Offline", DisableParallelization:=True)>
Public Class OfflineCollection
End Class

''' <summary>
''' The scheduled offline task (OfflineTask.Execute as the task host runs it). It reads its
''' database from Calrevel.ini, which names the same database as the tests.
''' </summary>
<Collection("Offline")>
Public Class OfflineTests

    Private Shared Function RunTask(command As String) As OfflineTask
        Dim task As New OfflineTask()
        task.Properties("Cmd") = command
        task.Properties("CinemaId") = CinemaId
        Assert.True(task.Execute(), task.LastExecMsg)
        Return task
    End Function

    Friend Shared Function Sql(text As String, ParamArray values As Object()) As Object
        Using connection As New SqlConnection(ConnectionString), command As New SqlCommand(text, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub OfflineCinemaIsSetOnlineOnceItsSalesServerAnswers()
        Try
            ' The cinema may go offline (mode ONOFF) and went offline.
            Sql("UPDATE tblCinemaOffline SET Cinema_strOfflineMode = 'ONOFF', Cinema_strOfflineState = 'X' WHERE Cinema_strID = @p0", CinemaId)
            RunTask("SetOfflineState")
            Assert.Equal("", CStr(Sql("SELECT Cinema_strOfflineState FROM tblCinemaOffline WHERE Cinema_strID = @p0", CinemaId)))
        Finally
            Sql("UPDATE tblCinemaOffline SET Cinema_strOfflineMode = 'ON', Cinema_strOfflineState = '' WHERE Cinema_strID = @p0", CinemaId)
        End Try
    End Sub

    <Fact>
    Public Sub PaidOrderThatTheCinemaDoesNotCompleteIsLeftForTheNextRun()
        Dim userId As String = "unmoved-" & Guid.NewGuid().ToString("N")
        Try
            ' A paid order still to be moved, whose transaction the cinema no longer knows.
            Sql("INSERT INTO tblOrderHistory (OrderH_strUserId, OrderH_dtmInitiated, OrderH_strCinemaId, OrderH_strTransIdTemp, OrderH_strPaid, OrderH_strPaymentAuthorised, OrderH_strOrderMoved) " &
                "VALUES (@p0, @p1, @p2, 'NOSUCHTXN', 'Y', 'Y', 'N')", userId, Now, CinemaId)
            Dim task As New OfflineTask()
            task.Properties("Cmd") = "ProcessOfflineSales"
            task.Properties("CinemaId") = CinemaId
            Assert.False(task.Execute())
            Assert.Equal("N", CStr(Sql("SELECT OrderH_strOfflineProcessed FROM tblOrderHistory WHERE OrderH_strUserId = @p0", userId)))
        Finally
            Sql("DELETE FROM tblOrderHistory WHERE OrderH_strUserId = @p0", userId)
        End Try
    End Sub

    <Fact>
    Public Sub UnknownCommandFails()
        Dim task As New OfflineTask()
        task.Properties("Cmd") = "Reboot"
        Assert.False(task.Execute())
        Assert.Contains("Invalid Cmd requested: 'Reboot'", task.LastExecMsg)
    End Sub

End Class
