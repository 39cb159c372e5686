' Connects to a Redis server on localhost, selects the database given by the ini DbIndex key and
' subscribes to the Messages channel, logging each message received. Any error during setup is
' logged, not thrown.
Imports StackExchange.Redis
Imports Effector.Plugin.Lib

Class RedisManager


	Private m_RedisConnection As ConnectionMultiplexer
	Private m_nRedisDbIndex As Int32 = 0
	Private m_RedisDb As IDatabase
	Private m_Subscriber As ISubscriber


	Public ReadOnly Property RedisConnection As ConnectionMultiplexer
		Get
			Return m_RedisConnection
		End Get
	End Property

	Public ReadOnly Property nRedisDbIndex As Int32
		Get
			Return m_nRedisDbIndex
		End Get
	End Property


	Public ReadOnly Property RedisDb As IDatabase
		Get
			Return m_RedisDb
		End Get
	End Property


	Public ReadOnly Property Subscriber As ISubscriber
		Get
			Return m_Subscriber
		End Get
	End Property


	Public Sub New()

		' If a step throws, the fields set before it keep their values and the rest stay Nothing,
		' so RedisDb and Subscriber may be Nothing.
		Try
			m_RedisConnection = ConnectionMultiplexer.Connect("localhost")
			' A missing DbIndex key gives database 0.
			m_nRedisDbIndex = IniFile.GetMainPrivateProfileInt(ConstIni.S_REDIS, ConstIni.K_DBINDEX, 0)
			m_RedisDb = m_RedisConnection.GetDatabase(m_nRedisDbIndex)
			m_Subscriber = m_RedisConnection.GetSubscriber()
			m_Subscriber.Subscribe("Messages", AddressOf SubscribeHandler)


		Catch ex As Exception
			OblanorOutLog("Redis connection error!! " & Environment.NewLine & ex.Message)
		End Try




	End Sub

	''' <summary>
	''' Runs for each message published on the Messages channel and only writes the value and
	''' channel name to the log.
	''' </summary>
	Private Sub SubscribeHandler(RedisChannel As RedisChannel, RedisValue As RedisValue)
		OblanorOutLog("Ricevuto valore " & RedisValue.ToString() & " dal canale " & RedisChannel.ToString())

	End Sub



End Class
