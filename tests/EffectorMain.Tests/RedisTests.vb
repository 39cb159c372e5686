Imports StackExchange.Redis
Imports Xunit

Public Class RedisTests

    <Fact>
    Public Sub UsesDbIndexAndLogsMessagesChannel()
        Dim Root As New TestRoot("[Redis]
Enabled=1
DbIndex=3
")
        Dim Manager As New RedisManager()
        ' A separate connection to the local Redis server checks the manager's writes from
        ' outside.
        Using Other As ConnectionMultiplexer = ConnectionMultiplexer.Connect("127.0.0.1")
            Assert.Equal(3, Manager.nRedisDbIndex)
            Assert.Equal(3, Manager.RedisDb.Database)
            Dim sValue As String = Guid.NewGuid().ToString("N")
            Manager.RedisDb.StringSet("EffectorTest", sValue)
            ' A value set through the manager is visible in database 3, so DbIndex is applied.
            Assert.Equal(sValue, CStr(Other.GetDatabase(3).StringGet("EffectorTest")))

            Other.GetSubscriber().Publish(RedisChannel.Literal("Messages"), sValue)
            ' The manager's subscriber logs what arrives on Messages. WaitForLog polls for up to
            ' five seconds.
            Assert.True(Root.WaitForLog("Ricevuto valore " & sValue & " dal canale Messages"), Root.sLog())
        End Using
        Manager.RedisConnection.Dispose()
    End Sub

End Class
