Imports System.Configuration
Imports System.Data.SQLite
Imports System.Management
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports System.Xml

''' <summary> The Host class is the main entry point for accessing the Trader API.  It handles communication with the server, automatically reconnecting after network failures and resubscribing to data. </summary>
Public Class Host
    Implements IDisposable
#Region "Public"
#Region "Login Methods"
    ''' <summary>Primary entry point to the Trader API.  Login displays an interactive login screen to allow the easy selection of a username and server.</summary>
    ''' <param name="penServer">Specify the Trader server type to connect to, either the production system or a test environment.</param>
    ''' <param name="psAppName">Identify your application, using a name and version e.g. MyProgram 1.0.</param>
    ''' <param name="psAppLicense">Provide the license key assigned to your application.</param>
    ''' <returns> An instance of the Host class, or Nothing if the login was cancelled.</returns>
    Public Shared Function Login(ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String) As Host
        Return Login(penServer, psAppName, psAppLicense, False)
    End Function

    ''' <summary>Primary entry point to the Trader API.  The Host class handles low level communications via the T4Message and T4Defs libraries, handling reconnections, subscriptions and session status.  Login displays an interactive login screen to allow the easy selection of a username and server, and handle error conditions in a friendly way if required.  For a non-interactive login, see New(server, appname, appid, firm, username, password).</summary>
    ''' <param name="penServer">Specify the Trader server type to connect to, either the production system (APIServerType.Prod) or a test environment (APIServerType.Test).</param>
    ''' <param name="psAppName">Identify your application, using a name and version e.g. MyProgram 1.0.  This name will be recorded in order audit trails.</param>
    ''' <param name="psAppLicense">Provide the license key assigned to your application.</param>
    ''' <param name="pbSubscribeToAccounts">True to download login information on the user's permitted accounts. Normally set to True unless the application does not perform any trading or account functions. </param>
    ''' <returns> An instance of the Host class, or Nothing if the login was cancelled.</returns>
    Public Shared Function Login(ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal pbSubscribeToAccounts As Boolean) As Host
        Try
            'First step: Make sure client fingerprint is present (persisted in Windows Registry)
            FingerPrint.CalcFingerPrint(True, True)
            BestInternetProvider.Init()

            'Login using the form
            Using loLogin As New frmLogin
                Dim loResult As Host = loLogin.Display(penServer, psAppName, psAppLicense, pbSubscribeToAccounts, False)
                ' The form is disposed on every path. Any exception goes to the handler below,
                ' which shows it in a message box and returns Nothing, just like a cancelled
                ' login.

                'Return our successful login
                Return loResult
            End Using
        Catch loEx As Exception
            Trace.WriteLine("Host::Login Error: " & loEx.ToString, "Error")
            MsgBox(ResourceManager.GetResourceString(GetType(Host), "Error occurred while logging in") & ": " & loEx.ToString, MsgBoxStyle.Critical, ResourceManager.GetResourceString(GetType(Host), "Login Error"))
            Return Nothing
        End Try
    End Function

    ''' <summary>Primary entry point to the Trader API.  The Host class handles low level communications via the T4Message and T4Defs libraries, handling reconnections, subscriptions and session status. Login displays an interactive login screen to allow the easy selection of a username and server, and handle error conditions in a friendly way if required. For a non-interactive login, see New(server, appname, appid, firm, username, password).</summary>
    ''' <param name="psAppName">Identify your application, using a name and version e.g. MyProgram 1.0.  This name will be recorded in order audit trails.</param>
    ''' <param name="psAppLicense">Provide the license key assigned to your application.</param>
    ''' <param name="pbSubscribeToAccounts">True to download login information on the user's permitted accounts. Normally set to True unless the application does not perform any trading or account functions. </param>
    ''' <param name="pbIncludeTestEnvironments">True to show test environments in the server list. Normally set to False outside of test scenarios. </param>
    ''' <returns> An instance of the Host class, or Nothing if the login was cancelled.</returns>
    Public Shared Function Login(ByVal psAppName As String, ByVal psAppLicense As String, ByVal pbSubscribeToAccounts As Boolean, ByVal pbIncludeTestEnvironments As Boolean) As Host
        Try
            'First step: Make sure client fingerprint is present (persisted in Windows Registry)
            FingerPrint.CalcFingerPrint(True, True)
            BestInternetProvider.Init()

            'Login using the form
            Using loLogin As New frmLogin
                ' This overload always starts on the production server type. Test environments are
                ' only offered in the form's list when pbIncludeTestEnvironments is True.
                Dim loResult As Host = loLogin.Display(APIServerType.Prod, psAppName, psAppLicense, pbSubscribeToAccounts, pbIncludeTestEnvironments)

                'Return our successful login
                Return loResult
            End Using
        Catch loEx As Exception
            Trace.WriteLine("Host::Login Error: " & loEx.ToString, "Error")
            MsgBox(ResourceManager.GetResourceString(GetType(Host), "Error occurred while logging in") & ": " & loEx.ToString, MsgBoxStyle.Critical, ResourceManager.GetResourceString(GetType(Host), "Login Error"))
            Return Nothing
        End Try
    End Function

    '''<summary>Primary entry point to the Trader API. The Host class handles low level communications via the T4Message and T4Defs libraries, handling reconnections, subscriptions and session status.  Explicit login provides a lower-level alternate method allowing a direct connection to be established to the Trader platform using the supplied credentials.  (The Login method displays an interactive screen for the user.)</summary>
    ''' <param name="penServer">Specify the Trader server type to connect to, either the production system (APIServerType.Prod) or a test environment (APIServerType.Test).</param>
    ''' <param name="psAppName">Identify your application, using a name and version e.g. MyProgram 1.0.  This name will be recorded in order audit trails.</param>
    ''' <param name="psAppLicense">Provide the license key assigned to your application.</param>
    ''' <param name="psFirm">Login for the Trader platform typically includes a firm, username and password.</param>
    ''' <param name="psUsername">Login for the Trader platform typically includes a firm, username and password.</param>
    ''' <param name="psPassword">Login for the Trader platform typically includes a firm, username and password.  Avoid security exposure by logging in this way, instead use an interactive login screen.</param>
    Public Sub New(ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal psFirm As String, ByVal psUsername As String, ByVal psPassword As String)
        Me.New(penServer, psAppName, psAppLicense, psFirm, psUsername, psPassword, "")
    End Sub

    '''<summary>Primary entry point to the Trader API. The Host class handles low level communications via the T4Message and T4Defs libraries, handling reconnections, subscriptions and session status.  Explicit login provides a lower-level alternate method allowing a direct connection to be established to the Trader platform using the supplied credentials.  (The Login method displays an interactive screen for the user.)</summary>
    ''' <param name="penServer">Specify the Trader server type to connect to, either the production system (APIServerType.Prod) or a test environment (APIServerType.Test).</param>
    ''' <param name="psAppName">Identify your application, using a name and version e.g. MyProgram 1.0.  This name will be recorded in order audit trails.</param>
    ''' <param name="psAppLicense">Provide the license key assigned to your application.</param>
    ''' <param name="psFirm">Login for the Trader platform typically includes a firm, username and password.</param>
    ''' <param name="psUsername">Login for the Trader platform typically includes a firm, username and password.</param>
    ''' <param name="psPassword">Login for the Trader platform typically includes a firm, username and password.  Avoid security exposure by logging in this way, instead use an interactive login screen.</param>
    ''' <param name="psNewPassword">A new password can be used to change the password at initial login. Avoid security exposure by logging in this way, instead use an interactive login screen.</param>
    Public Sub New(ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal psFirm As String, ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String)
        'Validate our install before creating the Host class
        Try
            CheckInstall()

            menServer = penServer
            msFirm = Left(psFirm, 30)
            ' The license must parse as a Guid, or New Guid throws a FormatException. It is then
            ' stored in the Guid's canonical string form, whatever format was passed in.
            msAppLicense = New Guid(psAppLicense).ToString

            Dim laSplit() As String = Split(psAppName, "|")
            ' Only the ADMIN firm may choose a server through the app name, written as
            ' "name|server". For every other firm the text is used as the app name, including any
            ' "|", and the ForceServer app setting picks the server instead.
            If UCase(msFirm) = "ADMIN" AndAlso laSplit.GetUpperBound(0) > 0 Then
                msAppName = Left(laSplit(0), 30)
                msSpecificServer = laSplit(1)
            Else
                msAppName = Left(psAppName, 30)
                msSpecificServer = ""

                Dim lsForceServer As String = ConfigurationManager.AppSettings("ForceServer")
                If Not String.IsNullOrWhiteSpace(lsForceServer) Then
                    msSpecificServer = lsForceServer
                End If
            End If

            'Get the server configuration
            Try
                Dim loConfigClient As New ServerConfigurationClient(msFirm, msAppName, menServer)
                ' The server configuration is needed before anything else is built. Connections,
                ' version checks and URLs all read moConfig.
                moConfig = loConfigClient.Request(psUsername)
            Catch ex As Exception
                Tracing.Trace("Host::New(), Error while reading the server list {0}", ex)
                Throw
            End Try

            Dim lsUseReceiveQueue As String = ConfigurationManager.AppSettings("UseReceiveQueue")
            ' Any value other than "0" enables the receive queue, and so does a missing setting,
            ' because Nothing compares equal to "" in Visual Basic. With "0", messages are handled
            ' on the connection's own thread while holding the Host lock.
            If lsUseReceiveQueue <> "0" Then moReceiveQueue = New EventQueueLockFreeThread("APIHostReceive", AddressOf OnReceiveQueue)
            moDelayedSendQueue = New EventQueueLockFreeThread("APIHostDelayedSend", AddressOf OnDelaySendQueue)

            moPerformance = New Performance
            CurrencyData = New CurrencyList
            moMarketData = New MarketData(Me)
            moAccountList = New AccountList(Me, Nothing)
            moUserList = New UserList(Me)

            ' The master user's credentials are held here and are used once SetupConnections
            ' starts the connection.
            moMasterUser = moUserList.CreateMasterUser(psUsername, psPassword, psNewPassword)

            ' The connection is never started when the running version is below MinVersion. The
            ' one-shot timer raises LoginResponse with NewVersionRequired after the constructor
            ' has returned, so the caller has a chance to attach a handler first. Raising it
            ' during construction would reach no handler.
            If NewVersionRequired Then
                moNewVersionRequired = New System.Timers.Timer()
                moNewVersionRequired.Interval = 1000
                moNewVersionRequired.AutoReset = False
                moNewVersionRequired.Start()
            Else
                SetupConnections()
            End If

        Catch ex As Exception
            ' Any failure tears down what was created so far, and the original exception is then
            ' rethrown. Dispose swallows its own errors, so it cannot replace that exception.
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary> Force Trader to log into a specific server. </summary>
    ''' <value> The specific server where Trader should log into. </value>
    Private ReadOnly msSpecificServer As String

    Private WithEvents moNewVersionRequired As Timers.Timer

    Private msConnectionDesc As String = ""

    ''' <summary> Ensures that the install of zlib, SQLite, JSON, etc is working. </summary>
    Private Sub CheckInstall()
        'Are the unmanaged libraries installed correctly?
        Try
            ' Each library is exercised with a tiny call, so a missing or wrong-architecture
            ' native DLL fails at construction with a clear message instead of failing
            ' mid-session.
            ZipUtil.CompressBytes(Encoding.ASCII.GetBytes("Hello World"), 1000)
        Catch ex As Exception
            Throw New Exception("Host::CheckInstall Error: zlib1.dll not found or working. Note: This file has different versions with the same name for x86 and x64 environments.", ex)
        End Try

        'Is SQLLite working?
        Try
            ' An in-memory database checks that SQLite loads without creating any file on disk.
            Dim loConn As New SQLiteConnection With {
                .ConnectionString = "Data Source=:memory:;New=True;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3"
            }
            loConn.Open()
            loConn.Close()
            loConn.Dispose()
        Catch ex As Exception
            Throw New Exception("Host::CheckInstall Error: System.Data.SQLite.40.DLL not found or working. Note: This file has different versions with the same name for x86 and x64 environments.", ex)
        End Try

        'Is the .NET JSON library working?
        Try
            Dim loActivationData As New ActivationData With {.SubmitTime = DateTime.Now}
            ActivationData.ToInvariant(loActivationData)
        Catch ex As Exception
            Throw New Exception("Host::CheckInstall Error: Newtonsoft.JSON.dll not found or working.", ex)
        End Try

        FingerPrint.CalcFingerPrint(False, True)
        BestInternetProvider.Init()
    End Sub

    ''' <summary> Disposes the resources of this instance. </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' The delayed-send queue is shut down before Disconnect, so it stops before the
            ' connection it sends on is stopped. After this, DelaySendMessage drops messages
            ' silently.
            If moDelayedSendQueue IsNot Nothing Then
                moDelayedSendQueue.JoinAndDispose()
                moDelayedSendQueue = Nothing
            End If
            If MarketData IsNot Nothing Then MarketData.Dispose()
            Me.Disconnect()
            ' The receive queue is only joined after the connections are stopped, so nothing new
            ' can be enqueued while it drains.
            If moReceiveQueue IsNot Nothing Then moReceiveQueue.JoinAndDispose()
            If moAccountList IsNot Nothing Then
                moAccountList.Dispose()
                moAccountList = Nothing
            End If
            If moPerformance IsNot Nothing Then
                moPerformance.Dispose()
                moPerformance = Nothing
            End If
        Catch ex As Exception
            'Ignore errors here
        End Try
    End Sub

    '''<summary>Retrieve a copy of the login message being used to authenticate this host session.</summary>
    Friend Function GenerateLoginMessage() As Messages.MsgLogin
        Dim loMsg As New Messages.MsgLogin

        loMsg.Firm = msFirm
        loMsg.AppName = msAppName
        loMsg.AppLicense = msAppLicense
        loMsg.Culture = ResourceManager.CurrentCulture
        loMsg.OSPlatform = My.Computer.Info.OSFullName
        loMsg.OSVersion = My.Computer.Info.OSVersion
        loMsg.Version = GetAssemblyVersion()

        'CompatibilityVersion comes from the T4Message assembly file version number.
        Try
            Dim loInfo As FileVersionInfo =
              FileVersionInfo.GetVersionInfo(GetType(T4.Messages.Message).Assembly.Location)
            loMsg.CompatibilityVersion = loInfo.FileVersion
        Catch ex As Exception
            Tracing.ErrorTrace("Host::GenerateLoginMessage  Error: " & ex.ToString)
        End Try

        If Environment.OSVersion.Platform = PlatformID.Unix Then GetClientIPAndMacAddressLinux(loMsg) Else GetClientIPAndMacAddress(loMsg)

        Return loMsg
    End Function

    Private Function GetAssemblyVersion() As String
        For Each attr As Attribute In Attribute.GetCustomAttributes(Assembly.GetExecutingAssembly)
            If TypeOf attr Is AssemblyFileVersionAttribute Then
                Return DirectCast(attr, AssemblyFileVersionAttribute).Version
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The timer fires once and raises its event on a thread-pool thread.
    ''' </summary>
    Private Sub moNewVersionRequired_Elapsed(sender As Object, e As ElapsedEventArgs) Handles moNewVersionRequired.Elapsed
        Try
            ' A thread's Name can be set only once. A pool thread that was already named throws,
            ' so the failure is ignored.
            Thread.CurrentThread.Name = "Host-NewVersionRequired"
        Catch
        End Try
        ' The timer is removed after its single run, and the property stays Nothing from then on.
        moNewVersionRequired.Stop()
        moNewVersionRequired.Dispose()
        moNewVersionRequired = Nothing
        RaiseLoginResponse(MasterUser, LoginResult.NewVersionRequired)
    End Sub
#End Region

    '<summary>Each Host instance is connected to a single server.  Returns the description of the main connection.</summary>
    Public ReadOnly Property ServerName() As String
        Get
            If moConMain Is Nothing Then
                Return ""
            Else
                Return moConMain.Description
            End If
        End Get
    End Property

    Private ReadOnly moUserList As UserList
    Public ReadOnly Property Users() As UserList
        Get
            Return moUserList
        End Get
    End Property

    Public ReadOnly CurrencyData As CurrencyList

#End Region

#Region "Connection and Session State"
    ''' <summary> Fills in the client IP address, fingerprint and internet providers of the login message. </summary>
    Private Sub GetClientIPAndMacAddress(ByVal poMessage As Messages.MsgLogin)
        ' Both fields start empty, so a failure in a lookup leaves "<unknown>" rather than a stale
        ' value.
        poMessage.MACAddress = ""
        poMessage.ClientIP = ""

        Try
            'Lookup our first valid network adapter
            Dim loMgmtClass As New ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim loMgmtObjects As ManagementObjectCollection = loMgmtClass.GetInstances() 'Retrieve all objects
            For Each loMgmtObject As ManagementObject In loMgmtObjects
                ' Only IP-enabled adapters that have a default gateway count. The first such
                ' adapter ends the search, even if it lists no addresses.
                If CBool(loMgmtObject("ipEnabled")) Then
                    Dim laGatewayList() As String = loMgmtObject("DefaultIPGateway")
                    If laGatewayList IsNot Nothing AndAlso laGatewayList.Length > 0 Then
                        Dim laIPList() As String = loMgmtObject("IPAddress")
                        If laIPList.Length > 0 Then
                            ' This takes the adapter's first listed address, which may be IPv4 or
                            ' IPv6 depending on the order WMI reports.
                            poMessage.ClientIP = laIPList(0)
                        End If
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine("Host::GetClientIPAndMacAddress ManagementClass Error: " & ex.ToString, "T4API")
        End Try

        Try
            'Lookup our MACAddress
            poMessage.MACAddress = FingerPrint.FingerPrint
        Catch ex As Exception
            Trace.WriteLine("Host::GetClientIPAndMacAddress FingerPrint Error: " & ex.ToString, "T4API")
        End Try

        'Detect if we're running as a virtual machine
        poMessage.VirtualMachine = FingerPrint.IsVirtualMachine()

        If String.IsNullOrEmpty(poMessage.ClientIP) Then poMessage.ClientIP = "<unknown>"
        If String.IsNullOrEmpty(poMessage.MACAddress) Then poMessage.MACAddress = "<unknown>"

        'Add our internet provider list
        poMessage.InternetProviders.Internap = BestInternetProvider.GetPing("Internap")
        poMessage.InternetProviders.Level3 = BestInternetProvider.GetPing("Level3")
        poMessage.InternetProviders.Yipes = BestInternetProvider.GetPing("Yipes")
        poMessage.InternetProviders.ATT = BestInternetProvider.GetPing("ATT")
    End Sub

    Private Sub GetClientIPAndMacAddressLinux(ByVal poMessage As Messages.MsgLogin)
        poMessage.MACAddress = ""
        poMessage.ClientIP = ""

        Try
            Dim loHostEntry = Dns.GetHostEntry("")
            poMessage.ClientIP = loHostEntry.AddressList.FirstOrDefault(Function(x) (x.AddressFamily = AddressFamily.InterNetwork) And Not x.ToString.StartsWith("127")).ToString
        Catch ex As Exception
            Trace.WriteLine("Host::GetClientIPAndMacAddress Error: " & ex.ToString, "T4API")
        End Try

        Try
            Dim lsMAC As String
            lsMAC = NetworkInterface.GetAllNetworkInterfaces.
              Where(Function(nic) nic.OperationalStatus = OperationalStatus.Up And
              Not (nic.NetworkInterfaceType = NetworkInterfaceType.Loopback)).
              Select(Function(nic) nic.GetPhysicalAddress()).FirstOrDefault.ToString
            poMessage.MACAddress = HashStringToGuid(lsMAC).ToString
        Catch ex As Exception
            Trace.WriteLine("Host::GetClientIPAndMacAddress Error: " & ex.ToString, "T4API")
        End Try

        poMessage.VirtualMachine = False

        If String.IsNullOrEmpty(poMessage.ClientIP) Then poMessage.ClientIP = "<unknown>"
        If String.IsNullOrEmpty(poMessage.MACAddress) Then poMessage.MACAddress = "<unknown>"

        poMessage.InternetProviders.Internap = BestInternetProvider.GetPing("Internap")
        poMessage.InternetProviders.Level3 = BestInternetProvider.GetPing("Level3")
        poMessage.InternetProviders.Yipes = BestInternetProvider.GetPing("Yipes")
        poMessage.InternetProviders.ATT = BestInternetProvider.GetPing("ATT")
    End Sub

    'A Host is connected to a server using a connection that provides both Market Data and Order Feed functions
    Private Sub SetupConnections()
        ' Any existing connection is stopped first, so that a reconnect never leaves two live main
        ' connections raising events.
        Disconnect()

        If msSpecificServer <> "" Then
            moConMain = New HostConnection(Me, DriverMode.RepertoireTT,
            moConfig.Connections, msSpecificServer)
            moConMain.Start()
        Else
            moConMain = New HostConnection(Me, DriverMode.RepertoireTT,
            moConfig.Connections, "")
            moConMain.Start()
        End If
    End Sub

    Private mbFirstConnect As Boolean = True

    Private Sub OnConnected(ByVal poCon As HostConnection) Handles moConMain.Connected, moConQuote.Connected
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("Host::OnConnected Connected", "T4API")
    End Sub

    ''' <summary>
    ''' A disconnect becomes a queued MsgDisconnecting message. That way it is processed in order
    ''' with the data messages received before it, on the same thread.
    ''' </summary>
    Private Sub OnDisconnected(ByVal poCon As HostConnection, ByVal psReason As String) Handles moConMain.Disconnected, moConQuote.Disconnected
        Trace.WriteLine("Host::OnDisconnected Disconnected: " & psReason, "Error")

        Dim loMsg As New Messages.MsgDisconnecting

        loMsg.TagData.Tag("HostConnection") = poCon
        loMsg.TagData.Tag("Reason") = psReason
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue({loMsg})
        Else
            moReceiveQueue.Enqueue(loMsg)
        End If

    End Sub

    Private Sub ProcessDisconnected(ByVal poMessage As Messages.Message)
        Try
            EnterLock("Host::ProcessDisconnected")

            ' Listeners are told before the account, market data and monitor state is torn down.
            RaiseLoginResponse(MasterUser, LoginResult.ServerDisconnected, CStr(poMessage.TagData.Tag("Reason")))

            Dim loCon As HostConnection = DirectCast(poMessage.TagData.Tag("HostConnection"), HostConnection)
            ' Each connection mode clears only the data it supplied. RepertoireTT carries
            ' accounts, market data and monitor data together.
            Select Case loCon.Mode
                Case DriverMode.RepertoireTT
                    If moAccountList IsNot Nothing Then moAccountList.DeInitialiseConnectionData()
                    If moMarketData IsNot Nothing Then moMarketData.DeInitialiseConnectionData()
                    If moPerformanceMonitor IsNot Nothing Then moPerformanceMonitor.DeInitialiseConnectionData()
                Case DriverMode.OrderRoute
                    If moAccountList IsNot Nothing Then moAccountList.DeInitialiseConnectionData()
                Case DriverMode.MarketData
                    If moMarketData IsNot Nothing Then moMarketData.DeInitialiseConnectionData()
            End Select
        Finally
            ExitLock("Host::ProcessDisconnected")
        End Try
    End Sub

    Private Sub OnLoginResponse(ByVal poCon As HostConnection, ByVal poMessage As Messages.MsgLoginResponse2) Handles moConMain.LoginResponse, moConQuote.LoginResponse
        poMessage.TagData.Tag("HostConnection") = poCon

        If moReceiveQueue Is Nothing Then
            OnReceiveQueue({poMessage})
        Else
            moReceiveQueue.Enqueue(poMessage)
        End If
    End Sub

    Private Sub ProcessMasterLoginResponse(ByVal poMessage As Messages.Message)
        Dim loCon As HostConnection = DirectCast(poMessage.TagData.Tag("HostConnection"), HostConnection)

        ' The connection settings are sent on the connection that logged in, before any of the
        ' bundled messages are processed.
        Dim loSettings As New Messages.MsgConnectionSettings
        loSettings.Application = Application.General
        loCon.SendMessage(loSettings)

        Dim loLoginResponse As Messages.MsgLoginResponse2 = poMessage
        Me.mlServerVersion = GetVersion(loLoginResponse.ServerVersion)

        ' Market data is initialised for this mode before the bundled messages run, because some
        ' of them are routed to moMarketData.
        moMarketData.InitialiseConnectionData(loCon.Mode)

        'Process the messages bundled with the login response first
        OnReceiveQueue(loLoginResponse.Messages)

        ' MarketData mode has no user or account data, so only the market data step above applies
        ' to it.
        Select Case loCon.Mode
            Case DriverMode.RepertoireTT
                moUserList.ProcessLoginResponse(loLoginResponse)
                If moAccountList IsNot Nothing Then moAccountList.InitialiseConnectionData()
                moUserList.InitialiseConnectionData()
                If moPerformanceMonitor IsNot Nothing Then moPerformanceMonitor.InitialiseConnectionData()
            Case DriverMode.OrderRoute
                moUserList.ProcessLoginResponse(loLoginResponse)
                If moAccountList IsNot Nothing Then moAccountList.InitialiseConnectionData()
                moUserList.InitialiseConnectionData()
            Case DriverMode.MarketData
        End Select

    End Sub

    Private Sub ProcessMaster2FAResponse(ByVal po2FA As Messages.Msg2FactorAuthentication)
        moMasterUser.Process2FAResponse(po2FA)
    End Sub

    Private mblnIncludeTestEnvironments As Boolean = False 'Show test environments in the server window.  False by default

    ''' <summary> If set, display test servers as choices in the server list, this can be used for testing or simulating orders. </summary>
    ''' <value> True if this firm will like to use test servers, false otherwise. </value>
    Public Property IncludeTestEnvironments() As Boolean
        Get
            Return mblnIncludeTestEnvironments
        End Get
        Set(ByVal pblnValue As Boolean)
            mblnIncludeTestEnvironments = pblnValue
        End Set
    End Property

    Private Sub OnMessage(ByVal poCon As HostConnection, ByVal poMessage As Messages.Message) Handles moConMain.Message, moConQuote.Message
        poMessage.TagData.Tag("HostConnection") = poCon

        If moReceiveQueue Is Nothing Then
            OnReceiveQueue({poMessage})
        Else
            moReceiveQueue.Enqueue(poMessage)
        End If
    End Sub

    Private moReceiveQueue As EventQueue
    Private mbPwdComplexity As Boolean
    Private mlAPIMessageBacklogFailedCount As Long = 0
    Private mlServerVersion As Long = 0
    Private moDelayedSendQueue As EventQueue

    Private Sub OnReceiveQueue(ByVal poMsgs As ICollection)
        Dim loTimer As New PerformanceTimer(True)
        Dim lnBatchIndex As Integer = 0

        Try
            Dim ldcTime As Decimal = 0

            ' Without a receive queue this runs on the connection's thread, so the lock is taken
            ' once for the whole batch rather than once per message. With a queue, no lock is
            ' taken here, and handlers such as ProcessDisconnected take their own.
            If moReceiveQueue Is Nothing Then
                'Not using an event queue, we need to lock ahead of time so we don't excessively lock and unlock for every message in a batch
                Dim loPerf As New PerformanceTimer(True)
                EnterLock("Host::OnMessage")
                ldcTime = loPerf.ElapsedMilliseconds
                Tracing.Trace("Host::OnReceiveQueue(), Lock acquisition time: {0} ms", ldcTime)
            End If

            'Traverse the received collection of messages
            For Each loMessage As Messages.Message In poMsgs
                lnBatchIndex += 1 'NOTE: Increment at beginning of loop

                Dim ldcAge As Double = loMessage.TagAge
                ' Messages older than 30000 ms mean the client has fallen badly behind. The rest
                ' of this batch is dropped by the Exit For below, and the connections are
                ' restarted. The tiers below only trace: over 1000 ms as a warning, over 10 ms at
                ' info level, over 1 ms at verbose level.
                If ldcAge > 30000 Then
                    Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}, disconnecting.",
                      loMessage.MessageType, ldcAge, lnBatchIndex), "Error")
                    mlAPIMessageBacklogFailedCount += 1

                    ' This count covers the whole life of the Host and is never reset here. The
                    ' first five stale messages each force a retry. From the sixth one on, a
                    ' synthetic Disconnected login response is processed in place of a retry.
                    If mlAPIMessageBacklogFailedCount > 5 Then
                        Dim loLoginResponse As New Messages.MsgLoginResponse2
                        loLoginResponse.Result = LoginResult.Disconnected
                        loLoginResponse.UserID = moMasterUser.UserID
                        loLoginResponse.UserName = moMasterUser.Username
                        ' Copying the tag data carries the "HostConnection" tag across, which
                        ' ProcessMasterLoginResponse needs in order to resolve the connection.
                        loLoginResponse.TagDataCopyFrom(loMessage)
                        Call ProcessMasterLoginResponse(loLoginResponse)
                    Else
                        If moConMain IsNot Nothing Then moConMain.FailAndRetry()
                        If moConQuote IsNot Nothing Then moConQuote.FailAndRetry()
                    End If
                    Exit For
                ElseIf ldcAge > 1000 Then
                    Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}",
                      loMessage.MessageType, ldcAge, lnBatchIndex, poMsgs.Count), "Warning")
                ElseIf ldcAge > 10 Then
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}",
                      loMessage.MessageType, ldcAge, lnBatchIndex, poMsgs.Count), "T4API")
                ElseIf ldcAge > 1 Then
                    If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}",
                      loMessage.MessageType, ldcAge, lnBatchIndex, poMsgs.Count), "T4API")
                End If

                'Process this message
                Select Case loMessage.MessageType
                    Case Messages.MessageType.Disconnecting
                        ProcessDisconnected(loMessage)
                    Case Messages.MessageType.TradeTT2FAResponse
                        Dim lo2FA = CType(loMessage, Messages.Msg2FactorAuthentication)
                        ' A 2FA response belongs to the master user when it names no user, when it
                        ' names the master, or when the master's UserID is still unknown before
                        ' login completes.
                        Dim lbForMaster = String.IsNullOrWhiteSpace(lo2FA.UserID) OrElse lo2FA.UserID = moMasterUser.UserID OrElse String.IsNullOrWhiteSpace(moMasterUser.UserID)

                        If lbForMaster Then
                            ProcessMaster2FAResponse(lo2FA)
                        Else
                            moUserList.Process2FAResponse(lo2FA)
                        End If
                    Case Messages.MessageType.TradeTTLoginResponse2
                        ' Login responses arriving before the master's UserID is known are always
                        ' treated as the master's.
                        If CType(loMessage, Messages.MsgLoginResponse2).UserID = moMasterUser.UserID OrElse String.IsNullOrWhiteSpace(moMasterUser.UserID) Then
                            ProcessMasterLoginResponse(loMessage)
                        Else
                            moUserList.ProcessLoginResponse(loMessage)
                        End If
                    Case Messages.MessageType.ChangePasswordResponse
                        moUserList.ProcessChangePasswordResponse(loMessage)
                    Case Messages.MessageType.Notification
                        ProcessNotification(loMessage)
                    Case Messages.MessageType.AccountDetails,
                      Messages.MessageType.AccountUpdate,
                      Messages.MessageType.AccountPosition,
                      Messages.MessageType.AccountSummary,
                      Messages.MessageType.OrderFill,
                      Messages.MessageType.AccountSync,
                      Messages.MessageType.AccountMargin
                        moAccountList.Message(loMessage)
                        moPerformance.IncrementAccountUpdates()
                    Case Messages.MessageType.OrderAccept,
                      Messages.MessageType.OrderComplete,
                      Messages.MessageType.OrderFailed
                        moAccountList.Message(loMessage)
                        moPerformance.IncrementOrderUpdates()
                    Case Messages.MessageType.AccountMarginResponse
                        moAccountList.Message(loMessage)
                        moPerformance.IncrementAccountMarginResponseUpdates()
                    Case Messages.MessageType.Quote,
                      Messages.MessageType.MboOrder,
                      Messages.MessageType.DepthOrder,
                      Messages.MessageType.Trade,
                      Messages.MessageType.Greeks,
                      Messages.MessageType.QuoteEnhanced,
                      Messages.MessageType.TradeEnhanced,
                      Messages.MessageType.MarketSettlement,
                      Messages.MessageType.MarketHighLow
                        moMarketData.Message(loMessage)
                        moPerformance.IncrementMarketUpdates()
                    Case Messages.MessageType.Bar,
                      Messages.MessageType.MboOrderSnapshot
                        moMarketData.Message(loMessage)
                        moPerformance.IncrementMarketUpdates()
                    Case Messages.MessageType.UserAccount
                        moUserList.ProcessUserAccounts(loMessage)
                    Case Messages.MessageType.UserSetting
                        moUserList.ProcessUserSettings(loMessage)
                    Case Messages.MessageType.DumpDataResponse, Messages.MessageType.SubscribeResponse, Messages.MessageType.SubscribeDataCompressed
                        If moPerformanceMonitor IsNot Nothing Then moPerformanceMonitor.ProcessTrace(loMessage)
                    Case Messages.MessageType.AccountCurrency
                        CurrencyData.ProcessAccountCurrency(DirectCast(loMessage, Messages.MsgAccountCurrency))
                    Case Messages.MessageType.QuoteEnhanced2
                        moMarketData.Message(loMessage)

                    Case Messages.MessageType.TradeSummary2, Messages.MessageType.TradeSummaryResponse
                        'do nothing

                    Case Messages.MessageType.AccountListRequestResponse, Messages.MessageType.AccountListRequest, Messages.MessageType.AccountMarginRequest
                        'do nothing

                    Case Messages.MessageType.ConnectionSettingRequestResponse
                        'do nothing

                    Case Messages.MessageType.SendAuthenticationApplicationDetailsResponse
                        'do nothing

                    Case Else
                        ' Any message type not listed above is passed to market data.
                        moMarketData.Message(loMessage)

                End Select
            Next
        Catch loEx As Exception
            Trace.WriteLine(String.Format("Host::OnReceiveQueue Error: {0}", loEx.ToString), "Error")
        Finally
            'We locked above ahead of the loop
            If moReceiveQueue Is Nothing Then ExitLock("Host::OnMessage")
        End Try

        If loTimer.StopMilliseconds() > 1000 Then
            Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", loTimer.ElapsedMilliseconds, lnBatchIndex), "Warning")
        ElseIf loTimer.ElapsedMilliseconds > 1 Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", loTimer.ElapsedMilliseconds, lnBatchIndex), "Timing")
        Else
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", loTimer.ElapsedMilliseconds, lnBatchIndex), "Timing")
        End If
    End Sub

    '''<summary>Internal method to send a message to the server without requiring a HostConnection reference.</summary>
    '''<returns>True if the message is queued successfully, false if disconnected, errors or no server connection is available.</returns>
    Friend Function SendMessage(ByVal poMessage As Messages.Message, Optional ByVal pbCompressed As Boolean = False) As Boolean
        Dim loCon As HostConnection

        Select Case poMessage.MessageType
            Case Messages.MessageType.DumpDataRequest
                ' Dump-data requests go to the main connection only in RepertoireTT or SDTrader
                ' mode. In every other mode they use the quote connection, which can be Nothing.
                If moConMain Is Nothing OrElse (moConMain.Mode <> DriverMode.RepertoireTT AndAlso moConMain.Mode <> DriverMode.SDTrader) Then
                    loCon = moConQuote
                Else
                    loCon = moConMain
                End If
            Case Else
                ' All other messages always use the main connection. If it is missing, the method
                ' returns False and traces an error.
                loCon = moConMain
        End Select

        If loCon Is Nothing Then
            Trace.WriteLine(String.Format("Host::SendMessage No Connection to send message: {0}", poMessage.MessageType.ToString), "Error")
            Return False
        End If

        Return loCon.SendMessage(poMessage)
    End Function

    Friend Sub DelaySendMessage(ByVal poMessage As Messages.Message)
        If moDelayedSendQueue IsNot Nothing Then moDelayedSendQueue.Enqueue(poMessage)
    End Sub

    Private Sub OnDelaySendQueue(ByVal poMsgs As ICollection)
        For Each loMessage As Messages.Message In poMsgs
            SendMessage(loMessage)
        Next
    End Sub

    Friend Sub Disconnect()
        If moConMain IsNot Nothing Then
            ' Stop and Dispose each have their own Try, so Dispose still runs and the field is
            ' still cleared when Stop throws.
            Try : moConMain.Stop()
            Catch ex As Exception : End Try
            Try : moConMain.Dispose()
            Catch ex As Exception : End Try

            moConMain = Nothing
        End If

        If moConQuote IsNot Nothing Then
            Try : moConQuote.Stop()
            Catch ex As Exception : End Try
            Try : moConQuote.Dispose()
            Catch ex As Exception : End Try

            moConQuote = Nothing

        End If
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property Accounts() As AccountList
        Get
            Return moAccountList
        End Get
    End Property

  Public ReadOnly Property MarketData() As MarketData
    Get
      Return moMarketData
    End Get
  End Property

  Public ReadOnly Property Firm() As String
    Get
      Return msFirm
    End Get
  End Property

  Public ReadOnly Property AppName() As String
    Get
      Return msAppName
    End Get
  End Property

  Friend ReadOnly Property Performance() As Performance
    Get
      Return moPerformance
    End Get
  End Property

  Friend ReadOnly Property Config() As APIConfiguration
    Get
      Return moConfig
    End Get
  End Property

  Public ReadOnly Property IsConnected() As Boolean
    Get
      ' This is True when there are no connections at all. It is False only when an existing
      ' connection reports that it is not connected.
      Dim lbIsConnected As Boolean = True ' Account list is optional

      If Not moConMain Is Nothing Then lbIsConnected = lbIsConnected And moConMain.IsConnected
      If Not moConQuote Is Nothing Then lbIsConnected = lbIsConnected And moConQuote.IsConnected

      Return lbIsConnected
    End Get
  End Property

  Public ReadOnly Property PerformanceMonitor() As PerformanceMonitor
    Get
      ' The monitor is created on first access, and only for users in the "Monitor" role. For
      ' everyone else this stays Nothing, and the processing steps that use it are skipped.
      If moPerformanceMonitor Is Nothing AndAlso moMasterUser.IsInRole("Monitor") Then
        moPerformanceMonitor = New PerformanceMonitor(Me)
      End If
      Return moPerformanceMonitor
    End Get
  End Property

    Public ReadOnly Property Brand() As Brand
        Get
            Return moBrand
        End Get
    End Property

    Public ReadOnly Property Server As APIServerType
        Get
            Return menServer
        End Get
    End Property

    Public ReadOnly Property Version As String
        Get
            Dim loAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
            Dim lsVersion As String = "0.0.0.0"
            For Each attr As Attribute In Attribute.GetCustomAttributes(loAssembly)
                If TypeOf attr Is AssemblyFileVersionAttribute Then
                    lsVersion = DirectCast(attr, AssemblyFileVersionAttribute).Version
                    Exit For
                End If
            Next

            Return lsVersion
        End Get
    End Property

    Public ReadOnly Property NewVersion As String
        Get
            Return CStr(Config.NewVerion("Version"))
        End Get
    End Property

    Public ReadOnly Property NewVersionURL As String
        Get
            Try
                Dim lsURL As String = CStr(Config.NewVerion("URL"))
                ' A URL starting with "/" is relative to the firm's configuration URL. If the
                ' entry is missing, the resulting exception returns "".
                If lsURL.StartsWith("/") Then
                    lsURL = Config.URL & lsURL
                End If
                Return lsURL
            Catch
                Return ""
            End Try
        End Get
    End Property

    Friend ReadOnly Property NewVersionUpgradeURL As String
        Get
            Try
                Dim lsURL As String = CStr(Config.NewVerion("UpgradeURL"))
                If lsURL.StartsWith("/") Then
                    lsURL = Config.URL & lsURL
                End If
                Return lsURL
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary> Checks if a new version of the API is available for this application. </summary>
    ''' <value> True if new version available, false if not. </value>
    Public ReadOnly Property NewVersionAvailable As Boolean
        Get
            Try
                ' Only the first three dot-separated parts are compared, and each one is compared
                ' as a number. For example, a server version of 4.7.2 against a local 4.7.10 is
                ' not newer, because 2 is less than 10.
                Dim laParts() As String = Split(CStr(Config.NewVerion("Version")), ".")
                ' A server version with fewer than three parts, a missing version, or a part that
                ' is not a number all give False.
                If laParts.Length < 3 Then Return False

                Dim laLocalParts() As String = Split(Version, ".")
                Dim lnLocalVersion1 As Integer = Convert.ToInt32(laLocalParts(0))
                Dim lnLocalVersion2 As Integer = Convert.ToInt32(laLocalParts(1))
                Dim lnLocalVersion3 As Integer = Convert.ToInt32(laLocalParts(2))

                If Convert.ToInt32(laParts(0)) > lnLocalVersion1 Then Return True
                If Convert.ToInt32(laParts(0)) = lnLocalVersion1 AndAlso Convert.ToInt32(laParts(1)) > lnLocalVersion2 Then Return True
                If Convert.ToInt32(laParts(0)) = lnLocalVersion1 AndAlso Convert.ToInt32(laParts(1)) = lnLocalVersion2 AndAlso Convert.ToInt32(laParts(2)) > lnLocalVersion3 Then Return True

                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary> Checks if a new version of the API is required for this application. </summary>
    ''' <value> True if the running version is below the minimum version, false if not. </value>
    Public ReadOnly Property NewVersionRequired As Boolean
        Get
            Try
                ' This is the same comparison as NewVersionAvailable, made against MinVersion. A
                ' missing or malformed MinVersion never blocks login.
                Dim laParts() As String = Split(CStr(Config.NewVerion("MinVersion")), ".")
                If laParts.Length < 3 Then Return False

                Dim laLocalParts() As String = Split(Version, ".")
                Dim lnLocalVersion1 As Integer = Convert.ToInt32(laLocalParts(0))
                Dim lnLocalVersion2 As Integer = Convert.ToInt32(laLocalParts(1))
                Dim lnLocalVersion3 As Integer = Convert.ToInt32(laLocalParts(2))

                If Convert.ToInt32(laParts(0)) > lnLocalVersion1 Then Return True
                If Convert.ToInt32(laParts(0)) = lnLocalVersion1 AndAlso Convert.ToInt32(laParts(1)) > lnLocalVersion2 Then Return True
                If Convert.ToInt32(laParts(0)) = lnLocalVersion1 AndAlso Convert.ToInt32(laParts(1)) = lnLocalVersion2 AndAlso Convert.ToInt32(laParts(2)) > lnLocalVersion3 Then Return True

                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property FirmURL As String
        Get
            Return Config.URL
        End Get
    End Property

    Public Function RemoteTime() As Date
        ' With no main connection this falls back to local high-resolution time, so the result may
        ' not match server time.
        If moConMain Is Nothing Then Return HighResolutionDateTime.Now
        Return moConMain.RemoteTime
    End Function

    Public Function RemoteTime(ByVal pdTime As Date) As Date
        If moConMain Is Nothing Then Return HighResolutionDateTime.Now
        Return moConMain.RemoteTime(pdTime)
    End Function

#End Region

#Region "Exchanges and Links"
    ''' <summary> The main user is used to initially login and manage all connections. </summary>
    ''' <value> The connecting user. </value>
    Public ReadOnly Property MasterUser() As User
        Get
            Return moMasterUser
        End Get
    End Property

    Private Sub ProcessNotification(ByVal poMessage As Messages.Message)
        Dim loNotification As Messages.MsgNotification = CType(poMessage, Messages.MsgNotification)

        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::ProcessNotification Text: {0}, Important: {1}, ExchangeID: {2}, MarketID: {3}",
          loNotification.Text, loNotification.Important, loNotification.ExchangeID, loNotification.MarketID), "T4API")

        Dim loExchange As Exchange = Nothing
        ' An ExchangeID that ends in "_" is treated as having no exchange. A notification naming
        ' an exchange or market that is not loaded is dropped without raising an event.
        If Not String.IsNullOrWhiteSpace(loNotification.ExchangeID) AndAlso Not loNotification.ExchangeID.EndsWith("_") Then
            loExchange = Me.MarketData.Exchanges(loNotification.ExchangeID)
            If loExchange Is Nothing Then
                Exit Sub
            End If
        End If

        Dim loMarket As Market = Nothing
        If Not String.IsNullOrWhiteSpace(loNotification.MarketID) Then
            loMarket = Me.MarketData.GetMarket(loNotification.MarketID)
            If loMarket Is Nothing Then
                Exit Sub
            End If
        End If

        RaiseNotification(loNotification.Text, loNotification.Important, loExchange, loMarket)
    End Sub

    Private Function GetServerFile(ByVal psFilename As String) As XmlDocument
        Dim loXDoc As XmlDocument = Nothing
        Dim lsResult As String = ""

        'Try the possible server locations
        For Each loInternetProvider As BestInternetProvider.InternetProvider In BestInternetProvider.GetInternetProviderList(True)
            Dim lsServerURL As String = loInternetProvider.GetServerURL(menServer)
            Dim lsURL As String = String.Format("{0}/Servers/{1}", lsServerURL, psFilename)
            lsResult = GetServerConfigFile(lsURL, True)
            ' An empty result means the download failed. The next provider is then tried, and the
            ' first response that parses as XML wins.
            If lsResult <> "" Then
                'Success
                Try
                    'Ignore anything after the </T4API> tag in the config file for 3.12 compatibility
                    Dim lnPos As Integer = lsResult.IndexOf("</T4API>")
                    ' Anything after the closing </T4API> tag is cut off before parsing, because
                    ' LoadXml rejects content after the root element. With lnPos > 0, a tag found
                    ' at position 0 is left alone.
                    If lnPos > 0 AndAlso lnPos + "</T4API>".Length < lsResult.Length Then
                        Dim lsText As String = lsResult.Substring(0, lnPos + "</T4API>".Length)
                        Trace.WriteLine("Host::GetServerFile Removing content after closing </T4API> tag: " & lsResult.Substring(lnPos + "</T4API>".Length), "Warning")
                        lsResult = lsText
                    End If

                    loXDoc = New XmlDocument
                    ' With no resolver, external DTDs and entities referenced by the file are not
                    ' fetched.
                    loXDoc.XmlResolver = Nothing
                    loXDoc.LoadXml(lsResult)
                    Exit For
                Catch loXMLEx As Exception
                    Trace.WriteLine(String.Format("Host::GetServerFile [{0}], XML: [{1}], Error: {2}", lsURL, lsResult, loXMLEx.ToString), "Error")
                End Try
            End If
        Next

        Return loXDoc
    End Function

    ''' <summary> Retrieves a configuration file from the server. </summary>
    ''' <param name="psURL">        URL of the file. </param>
    ''' <param name="pbImportant">  True to trace failures as errors. </param>
    ''' <returns> The server configuration file. </returns>
    Friend Shared Function GetServerConfigFile(ByVal psURL As String, ByVal pbImportant As Boolean) As String
        Dim lsText As String = ""
        Dim loResponse As WebResponse = Nothing
        Dim loStream As IO.Stream = Nothing

        Try
            If psURL.Contains("?") Then
                psURL &= "&"
            Else
                psURL &= "?"
            End If
            ' A ticks-based dt parameter makes each request URL unique, so that caches do not
            ' return an old file.
            psURL &= String.Format("dt={0}", HighResolutionDateTime.Now.Ticks)

            Trace.WriteLine(String.Format("Host::GetServerConfigFile [{0}]", psURL), "T4API")

            Dim loRequest As WebRequest = WebRequest.Create(psURL)
            ' The 10000 ms timeout applies to each request. With several providers, the total wait
            ' can be a multiple of this.
            loRequest.Timeout = 10000
            loResponse = loRequest.GetResponse()
            loStream = loResponse.GetResponseStream
            lsText = New IO.StreamReader(loStream).ReadToEnd.Trim

        Catch ex As Exception
            If pbImportant Then
                Trace.WriteLine("Host::GetServerConfigFile [" & psURL & "] Error: " & ex.ToString, "Error")
            Else
                Trace.WriteLine("Host::GetServerConfigFile [" & psURL & "] Error: " & ex.ToString, "T4API")
            End If
        Finally
            If loStream IsNot Nothing Then
                Try
                    loStream.Close()
                Catch : End Try
            End If
            If loResponse IsNot Nothing Then
                Try
                    loResponse.Close()
                Catch : End Try
            End If
        End Try

        ' Every failure returns "". pbImportant only decides whether the failure is traced as an
        ' error or at API level.
        Return lsText
    End Function

    Public ReadOnly SyncRoot As Object = New Object

    ''' <summary> Enter lock. </summary>
    Public Sub EnterLock()
        Me.EnterLock("")
    End Sub

    '''<summary>Attempt to lock exclusively on this host. </summary>
    Public Sub EnterLock(ByVal psTag As String)
        'NOTE: This locks across Host and Accounts
        Dim loTimer As PerformanceTimer = Nothing
        Do
            ' Monitor is reentrant for the owning thread. That is why ProcessDisconnected can call
            ' EnterLock again while OnReceiveQueue already holds the lock.
            If Monitor.TryEnter(SyncRoot, 1000) Then Exit Do
            ' The timer only starts after the first failed one-second wait, so the traced wait
            ' adds 1000 ms. For example, a timer reading of 2500 is reported as 3500ms.
            If loTimer Is Nothing Then loTimer = New PerformanceTimer(True)

            Dim loThread As Thread = moLockOwner
            Dim lsOwner As String
            ' moLockOwner is Nothing when the owner has not recorded itself yet, or has just
            ' cleared it. The resulting exception is turned into "<error>" and does not fail the
            ' wait.
            Try : lsOwner = String.Format("[{0}, {1}]", loThread.GetHashCode.ToString, loThread.Name)
            Catch loEx As Exception : lsOwner = "<error>" : End Try

            ' Once more than 5000 ms have passed since the first failed attempt, the trace is
            ' raised to an error and includes the owner's tag. Either way the loop keeps waiting
            ' and never gives up.
            If CInt(loTimer.StopMilliseconds) > 5000 Then
                'Something is going wrong here
                Trace.WriteLine(String.Format("Host::EnterLock Thread [{0}, {1}] Tag [{2}] unable to obtain lock after {3}ms.{6}Lock owner: {4} {7}{6}My stack: {5}",
                                              Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, (CInt(loTimer.StopMilliseconds) + 1000), lsOwner, Environment.StackTrace, Environment.NewLine, Me.msLockOwnerTag), "Error")
            Else
                Trace.WriteLine(String.Format("Host::EnterLock Thread [{0}, {1}] Tag [{2}] unable to obtain lock after {3}ms.{5}Lock owner: {4}",
                                              Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, (CInt(loTimer.StopMilliseconds) + 1000), lsOwner, Environment.NewLine), "Warning")
            End If
        Loop
        ' The owner and tag are only recorded after the lock is held, so the diagnostics in other
        ' waiting threads show the current holder.
        moLockOwner = Thread.CurrentThread
        msLockOwnerTag = psTag
    End Sub

    Private moLockOwner As Thread
    Private msLockOwnerTag As String

    Public Shared TradeSummary As Boolean = True

    '''<summary>Release the lock you've previously entered on this host.</summary>
    Public Sub ExitLock()
        Me.ExitLock("")
    End Sub

    ''' <summary> Exit lock. </summary>
    ''' <param name="psTag"> Tag of the caller. </param>
    Public Sub ExitLock(ByVal psTag As String)
        'NOTE: This locks across Host and Accounts
        moLockOwner = Nothing
        msLockOwnerTag = ""
        Monitor.Exit(SyncRoot)
    End Sub

    '''<summary>Provide a "user-friendly" password reset form by calling this method.  (The master user's password is separately set from other users on the same platform.)</summary>
    Public Function ChangePassword() As Boolean
        Try
            Dim loMasterUser = Me.MasterUser
            If loMasterUser Is Nothing Then Return False

            Dim lbResult As Boolean
            Dim loChgPwd As New frmChangePassword
            lbResult = loChgPwd.Display(Me, loMasterUser)
            loChgPwd.Dispose()
            Return lbResult
        Catch loEx As Exception
            MsgBox(ResourceManager.GetResourceString(Me.GetType, "Error occurred while changing password") & ": " & loEx.ToString, MsgBoxStyle.Critical, ResourceManager.GetResourceString(Me.GetType, "Password Change Error"))
        End Try

    End Function

    ''' <summary>
    ''' Each of the first three parts is padded to five digits and the parts are joined, so versions
    ''' can be compared as plain numbers. For example, "4.7.12" becomes 000040000700012, which is
    ''' 40000700012. A part above 99999 breaks this ordering, and fewer than three parts (or no
    ''' version, as in the Disconnected response built for a message backlog) gives 0.
    ''' </summary>
    Private Function GetVersion(ByVal psVersion As String) As Long
        Dim laSplit = If(psVersion, "").Split("."c)
        If laSplit.Length < 3 Then Return 0

        Return Convert.ToInt64(Format(Convert.ToInt32(laSplit(0)), "00000") & Format(Convert.ToInt32(laSplit(1)), "00000") & Format(Convert.ToInt32(laSplit(2)), "00000"))
    End Function
#End Region

#Region "Order Helpers"
  Public Function GetOrderSubmission() As OrderSubmissionBatch
    Return GetOrderSubmission(OrderLink.None)
  End Function

    Public Function GetOrderSubmission(ByVal penOrderLink As OrderLink) As OrderSubmissionBatch
        Return New OrderSubmissionBatch(Me, penOrderLink, False)
    End Function

    Public Function GetMarginInquiryRequest() As OrderSubmissionBatch
        ' This is the same batch type as an order submission, with the third argument set to True.
        Return New OrderSubmissionBatch(Me, OrderLink.None, True)
    End Function

    Public Function GetOrderRevision() As OrderRevisionBatch
        Return New OrderRevisionBatch(Me)
    End Function

    Public Function GetOrderPull() As OrderPullBatch
        Return New OrderPullBatch(Me)
    End Function

  Public Function SubmitOrder(ByVal poAccount As Account, _
  ByVal poMarket As Market, _
  ByVal penBuySell As BuySell, _
  ByVal penPriceType As PriceType, _
  ByVal piVolume As Integer, _
  ByVal poLimitPrice As Decimal?) As Order
    Dim loOrders As OrderSubmissionBatch = GetOrderSubmission()
    loOrders.Add(poAccount, poMarket, penBuySell, penPriceType, piVolume, poLimitPrice)
    ' Each SubmitOrder overload sends a batch holding one order. First throws an
    ' InvalidOperationException if Send returns no orders.
    Return loOrders.Send().First
  End Function

    Public Function SubmitOrder(ByVal poAccount As Account,
                                ByVal poMarket As Market,
                                ByVal penBuySell As BuySell,
                                ByVal penPriceType As PriceType,
                                ByVal piVolume As Integer,
                                ByVal poLimitPrice As Decimal?,
                                ByVal poStopPrice As Decimal?,
                                ByVal psTag As String) As Order
        Dim loOrders As OrderSubmissionBatch = GetOrderSubmission()
        loOrders.Add(poAccount, poMarket, penBuySell, penPriceType, piVolume, poLimitPrice, poStopPrice, psTag)
        Return loOrders.Send().First
    End Function

    Public Function SubmitOrder(ByVal poAccount As Account,
                                ByVal poMarket As Market,
                                ByVal penBuySell As BuySell,
                                ByVal penPriceType As PriceType,
                                ByVal penTimeType As TimeType,
                                ByVal piVolume As Integer,
                                ByVal poLimitPrice As Decimal?,
                                ByVal poStopPrice As Decimal?,
                                ByVal psTag As String,
                                ByVal poTrailPrice As Decimal?,
                                ByVal penActivationType As ActivationType,
                                ByVal poActivationData As ActivationData) As Order
        Dim loOrders As OrderSubmissionBatch = GetOrderSubmission()
        loOrders.Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag,
          poTrailPrice, penActivationType, poActivationData)
        Return loOrders.Send().First
    End Function

    Public Function SubmitOrder(ByVal poAccount As Account,
                                ByVal poMarket As Market,
                                ByVal penBuySell As BuySell,
                                ByVal penPriceType As PriceType,
                                ByVal penTimeType As TimeType,
                                ByVal piVolume As Integer,
                                ByVal poLimitPrice As Decimal?,
                                ByVal poStopPrice As Decimal?,
                                ByVal psTag As String,
                                ByVal poTrailPrice As Decimal?,
                                ByVal penActivationType As ActivationType,
                                ByVal poActivationData As ActivationData,
                                ByVal piMaxShow As Integer,
                                ByVal piMaxVolume As Integer) As Order
        Dim loOrders As OrderSubmissionBatch = GetOrderSubmission()
        loOrders.Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag,
          poTrailPrice, penActivationType, poActivationData, piMaxShow, piMaxVolume)
        Return loOrders.Send().First
    End Function

    Public Function SubmitOrder(ByVal poAccount As Account,
                                ByVal poMarket As Market,
                                ByVal penBuySell As BuySell,
                                ByVal penPriceType As PriceType,
                                ByVal penTimeType As TimeType,
                                ByVal piVolume As Integer,
                                ByVal poLimitPrice As Decimal?,
                                ByVal poStopPrice As Decimal?,
                                ByVal psTag As String,
                                ByVal poTrailPrice As Decimal?,
                                ByVal penActivationType As ActivationType,
                                ByVal poActivationData As ActivationData,
                                ByVal piMaxShow As Integer,
                                ByVal piMaxVolume As Integer,
                                ByVal poUser As User,
                                ByVal pbManualOrderIndicator As Boolean) As Order
        Dim loOrders As OrderSubmissionBatch = GetOrderSubmission()
        ' This overload always submits as the primary user. The overload below lets the caller
        ' choose.
        loOrders.Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag,
          poTrailPrice, penActivationType, poActivationData, piMaxShow, piMaxVolume, poUser, pbManualOrderIndicator, True)
        Return loOrders.Send().First
    End Function

    Public Function SubmitOrder(ByVal poAccount As Account,
                                ByVal poMarket As Market,
                                ByVal penBuySell As BuySell,
                                ByVal penPriceType As PriceType,
                                ByVal penTimeType As TimeType,
                                ByVal piVolume As Integer,
                                ByVal poLimitPrice As Decimal?,
                                ByVal poStopPrice As Decimal?,
                                ByVal psTag As String,
                                ByVal poTrailPrice As Decimal?,
                                ByVal penActivationType As ActivationType,
                                ByVal poActivationData As ActivationData,
                                ByVal piMaxShow As Integer,
                                ByVal piMaxVolume As Integer,
                                ByVal poUser As User,
                                ByVal pbManualOrderIndicator As Boolean,
                                ByVal pbPrimaryUser As Boolean) As Order
        Dim loOrders As OrderSubmissionBatch = GetOrderSubmission()
        loOrders.Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag,
          poTrailPrice, penActivationType, poActivationData, piMaxShow, piMaxVolume, poUser, pbManualOrderIndicator, pbPrimaryUser)
        Return loOrders.Send().First
    End Function


    Public Sub ReviseOrder(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?)
        Dim loOrders As OrderRevisionBatch = GetOrderRevision()
        loOrders.Add(poOrder, piVolume, poLimitPrice)
        loOrders.Send()
    End Sub

    Public Sub ReviseOrder(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?)
        Dim loOrders As OrderRevisionBatch = GetOrderRevision()
        loOrders.Add(poOrder, piVolume, poLimitPrice, poStopPrice)
        loOrders.Send()
    End Sub

    Public Sub ReviseOrder(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?,
                           ByVal poTrailPrice As Decimal?, ByVal poActivationData As ActivationData, ByVal piMaxShow As Integer,
                           ByVal poUser As User, ByVal pbManualOrderIndicator As Boolean)
        Dim loOrders As OrderRevisionBatch = GetOrderRevision()
        loOrders.Add(poOrder, piVolume, poLimitPrice, poStopPrice, poTrailPrice, poActivationData, piMaxShow, poUser, pbManualOrderIndicator)
        loOrders.Send()
    End Sub

  Public Sub PullOrder(ByVal poOrder As Order)
    Dim loOrders As OrderPullBatch = GetOrderPull()
    loOrders.Add(poOrder)
    loOrders.Send()
  End Sub

    Public Sub PullOrder(ByVal poOrder As Order, ByVal poUser As User, ByVal pbManualOrderIndicator As Boolean)
        Dim loOrders As OrderPullBatch = GetOrderPull()
        loOrders.Add(poOrder, poUser, pbManualOrderIndicator)
        loOrders.Send()
    End Sub

#End Region

#Region "Notifications"
    Public Event LoginResponse(ByVal e As LoginResponseEventArgs)
    Friend Sub RaiseLoginResponse(ByVal poUser As User, ByVal penReason As LoginResult, Optional ByVal psText As String = "", Optional ByVal po2FA As Messages.Msg2FactorAuthentication = Nothing)
        Try
            ' An exception from a handler stops the handlers after it. It is traced and not
            ' rethrown, so the receive loop and the constructor's timer continue.
            RaiseEvent LoginResponse(New LoginResponseEventArgs(poUser, penReason, psText, po2FA))
        Catch ex As Exception
            Trace.WriteLine("UserList::RaiseLoginResult Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Triggered by notification messages from the server.
    ''' </summary>
    ''' <param name="psText">Text of the notification.</param>
    ''' <param name="pbImportant">True if notification should be highlighted and shown without delay on launch.</param>
    ''' <param name="poExchange">Reference to the Exchange, if applicable, that the notification is related to.</param>
    ''' <param name="poMarket">Reference to the Market, if applicable, that the notification is related to.</param>
    Public Event Notification(ByVal e As NotificationEventArgs)
    Private Sub RaiseNotification(ByVal psText As String, ByVal pbImportant As Boolean, ByVal poExchange As Exchange, ByVal poMarket As Market)
        Try
            ' Notification handler failures are traced and swallowed for the same reason.
            RaiseEvent Notification(New NotificationEventArgs(psText, pbImportant, poExchange, poMarket))
        Catch ex As Exception
            Trace.WriteLine("Host::RaiseNotification Error: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

#Region "Private"
    Private ReadOnly msFirm As String
    Private ReadOnly msAppName As String
    Private ReadOnly msAppLicense As String

    Private ReadOnly moMasterUser As User

    Private WithEvents moConMain As HostConnection
    Private WithEvents moConQuote As HostConnection

    Private moAccountList As AccountList

#Region "Constructor Data"
  Private ReadOnly moMarketData As MarketData
#End Region

#Region "Mod Data Performance"
  Private moPerformance As Performance
#End Region

#Region "API Configuration"
  Private moConfig As APIConfiguration
#End Region

  Private ReadOnly moBrand As New Brand

#Region "Performance Monitor"
  Private moPerformanceMonitor As PerformanceMonitor
#End Region

#Region "Server Version Support"
  Private ReadOnly menServer As APIServerType
#End Region

    Public Shared Function HashStringToGuid(ByVal input As String) As Guid
        Dim hash As Byte()

        Using md5 As MD5 = MD5.Create()
            hash = md5.ComputeHash(Encoding.UTF8.GetBytes(input))
        End Using

        ' An MD5 hash is 16 bytes, which is exactly the size of a Guid. Guid(Byte()) reads its
        ' first three fields little-endian, so the Guid string is not the hash's hex digits in
        ' order.
        Return New Guid(hash)
    End Function
#End Region
End Class
