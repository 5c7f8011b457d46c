' Stand-in for the NxForms host program's logic (a VB6 ActiveX program that can't be had here):
' the start-up, the user's session, the ClientLogic and its DeltaEngine. Data requests run on the
' database connection of the engine handed in; the host's other work is only written to the console.
Namespace NxForms

    Public Class StartupProcess
        Private mClientLogic As ClientLogic

        Public ReadOnly Property ClientLogic As ClientLogic
            Get
                Return mClientLogic
            End Get
        End Property

        Public Sub StartForNxAndSql2(ByVal svrCode As String, ByVal userSession As UserSession)
            userSession.oServerCode = svrCode
            mClientLogic = New ClientLogic With {.UserSession = userSession}
        End Sub
    End Class

    Public Class UserSession
        Public Property oOrganisationName As String
        Public Property oAccountCode As String
        Public Property oUserID As Integer
        Public Property oFullName As String
        Public Property oPublicName As String
        Public Property oUserCode As String
        Public Property oProfileID As Integer
        Public Property oProfileName As String
        Public Property oUserNumber As Integer
        Public Property oLogonName As String
        Public Property oSecurityLevel As Integer
        Public Property oDatabaseVersion As Integer
        Public Property oLastUsed As Date
        Public Property oServerImplLevel As Integer
        Public Property oClientImplLevel As Integer
        Public Property oTempRootPath As String
        Public Property oLogonMessage As String
        Public Property oServerCode As String
    End Class

    Public Class ClientLogic
        Private mDeltaEngine As DeltaEngine

        ''' <summary>Raised with False before and True after each data request.</summary>
        Public Event SetEnable(ByVal pEnable As Boolean)

        Public Sub New()
            mDeltaEngine = New DeltaEngine(Me)
        End Sub

        Public Property UserSession As UserSession
        Public Property ShowDebugMsgBoxes As Boolean

        Public ReadOnly Property DeltaEngine As DeltaEngine
            Get
                Return mDeltaEngine
            End Get
        End Property

        ''' <summary>The database file named by the Data Source of the engine's connection.</summary>
        Public ReadOnly Property DbFileNamePath As String
            Get
                Dim builder As New DbConnectionStringBuilder With {.ConnectionString = mDeltaEngine.Connection.ConnectionString}
                Return CStr(builder("Data Source"))
            End Get
        End Property

        Public Function GetSystemSetting(ByVal pName As String, ByVal pDefault As String) As String
            Dim settings As DeltaDB8.DataSet = mDeltaEngine.GetDataSet("SELECT SettingValue FROM sysSettings WHERE SettingName = @p0", pName)
            If settings.EOF Then Return pDefault
            Return CStr(settings.Field("SettingValue"))
        End Function

        Friend Sub RaiseSetEnable(ByVal pEnable As Boolean)
            RaiseEvent SetEnable(pEnable)
        End Sub

        Public Sub WaitOnRequestAbort()
            Console.WriteLine("ClientLogic.WaitOnRequestAbort")
        End Sub

        Public Sub SynchroniseData()
            Console.WriteLine("ClientLogic.SynchroniseData")
        End Sub

        Public Sub RequestLogoff()
            Console.WriteLine("ClientLogic.RequestLogoff")
        End Sub

        Public Sub CloseConnection(ByVal pCloseAll As Boolean)
            Console.WriteLine("ClientLogic.CloseConnection")
        End Sub

        Public Sub CloseDeltaEngine()
            Console.WriteLine("ClientLogic.CloseDeltaEngine")
            mDeltaEngine = Nothing
        End Sub

        Public Sub ReleaseResources()
            Console.WriteLine("ClientLogic.ReleaseResources")
        End Sub

        Public Sub LogEvent(ByVal pEvent As String, ByVal pData1 As Object, ByVal pData2 As Object)
            Console.WriteLine("ClientLogic.LogEvent " & pEvent)
        End Sub
    End Class

    Public Class DeltaEngine
        Private Const StoredDateFormat As String = "yyyy-MM-dd HH:mm:ss"
        Private ReadOnly mClientLogic As ClientLogic
        Private mEngine As Object
        Private mNonLegacyConnection As Boolean

        Friend Sub New(ByVal clientLogic As ClientLogic)
            mClientLogic = clientLogic
        End Sub

        Public ReadOnly Property NonLegacyConnection As Boolean
            Get
                Return mNonLegacyConnection
            End Get
        End Property

        Friend ReadOnly Property Connection As DbConnection
            Get
                Return CType(mEngine.Connection, DbConnection)
            End Get
        End Property

        Public Sub SetSqlEngine(ByVal engine As Object)
            mEngine = engine
            mNonLegacyConnection = True
        End Sub

        Public Sub SetNxEngine(ByVal engine As Object)
            mEngine = engine
            mNonLegacyConnection = False
        End Sub

        ''' <summary>Runs the SQL on the engine's connection, values bound as @p0, @p1, ..., and returns all its rows.</summary>
        Public Function GetDataSet(ByVal pSql As String, ByVal ParamArray pValues() As Object) As DeltaDB8.DataSet
            mClientLogic.RaiseSetEnable(False)
            Try
                Dim dbConnection As DbConnection = Connection
                If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()
                Using command As DbCommand = dbConnection.CreateCommand()
                    command.CommandText = ToStoredDates(pSql)
                    For i As Integer = 0 To pValues.Length - 1
                        Dim parameter As DbParameter = command.CreateParameter()
                        parameter.ParameterName = "@p" & i
                        parameter.Value = If(pValues(i), DBNull.Value)
                        If TypeOf pValues(i) Is Date Then parameter.Value = CDate(pValues(i)).ToString(StoredDateFormat, CultureInfo.InvariantCulture)
                        command.Parameters.Add(parameter)
                    Next
                    Using reader As DbDataReader = command.ExecuteReader()
                        Return New DeltaDB8.DataSet(reader)
                    End Using
                End Using
            Finally
                mClientLogic.RaiseSetEnable(True)
            End Try
        End Function

        ''' <summary>
        ''' Turns the Access (#1/1/2010#, #2024/5/1#) and SQL Server (CONVERT(DATETIME,'2024/5/1', 102))
        ''' date literals into the text that dates are stored as here.
        ''' </summary>
        Private Shared Function ToStoredDates(ByVal sql As String) As String
            Dim toText As MatchEvaluator = Function(m) "'" & Date.ParseExact(Regex.Replace(m.Groups(1).Value, "[.-]", "/"), {"M/d/yyyy", "yyyy/M/d"}, CultureInfo.InvariantCulture, DateTimeStyles.None).ToString(StoredDateFormat, CultureInfo.InvariantCulture) & "'"
            sql = Regex.Replace(sql, "#([0-9/.-]+)#", toText)
            Return Regex.Replace(sql, "CONVERT\(DATETIME,\s*'([0-9/.-]+)',\s*102\)", toText, RegexOptions.IgnoreCase)
        End Function
    End Class

End Namespace
