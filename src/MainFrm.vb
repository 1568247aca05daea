Imports System.ServiceModel

''' <summary>
''' Hosts a QDInstrumentService over net.tcp and mirrors its events in the window: the command text,
''' the instrument description, the command count and a grid of connected clients.
''' </summary>
Friend Class MainFrm

    'Service host for WCF service
    Private selfHost As ServiceHost
    ''' <summary>
    ''' WithEvents ties the Handles clauses below to whatever instance this field holds, so
    ''' assigning a new service in InitializeServer moves every handler to it.
    ''' </summary>
    Private WithEvents service As QDInstrumentService

    'Default port number for the TCP server
    Const DEFAULT_PORT_NUMBER As UInt16 = 11000
    ''' <summary>
    ''' Read by InitializeServer when it builds the base address, so a changed value only takes
    ''' effect after the next InitializeServer call.
    ''' </summary>
    Public PortNumber As UInt16 = DEFAULT_PORT_NUMBER

    'Datatable and delegate for handling communication with the form when
    'the service is receiving events asynchronously.
    Delegate Sub ClientChangeDelegate(ByVal ipAddress As String, ByRef remoteMachine As IRemoteQDInstrumentCallback, ByVal connectTime As String)
    ''' <summary>
    ''' Each row holds a client's address, its start time and its callback object. RemoveClient
    ''' finds rows by the callback object.
    ''' </summary>
    Public clients As New Data.DataTable 'Clients recorded for the datagrid
    Private bs As New BindingSource 'Used to bind the clients to the datagrid

    'Columns in the data table
    Const ADDRESS_COLUMN As String = "Client Address"
    Const ID_COLUMN As String = "Session ID"
    Const TIME_COLUMN As String = "Connection Start Time"

    'Fixed strings
    Const NOT_CONNECTED As String = "Not connected. Waiting for client."

    ''' <summary>
    ''' Shows ClosingServerFrm and pumps messages so it can paint before selfHost.Close runs,
    ''' because a graceful host shutdown can take time.
    ''' </summary>
    Private Sub MainFrm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ClosingServerFrm.Show()
        System.Windows.Forms.Application.DoEvents()
        selfHost.Close()
    End Sub

    Private Sub MainFrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Set icons
        Me.Icon = My.Resources.NetworkedQ

        'Create datatable for the clients
        Dim dc As New Data.DataColumn
        dc.DataType = Type.GetType("System.String")
        dc.ColumnName = ADDRESS_COLUMN
        clients.Columns.Add(dc)

        dc = New Data.DataColumn
        dc.DataType = Type.GetType("System.String")
        dc.ColumnName = TIME_COLUMN
        clients.Columns.Add(dc)

        dc = New Data.DataColumn
        ' Stores the callback object itself, not a string, so a client is matched by reference
        ' identity.
        dc.DataType = GetType(IRemoteQDInstrumentCallback)
        dc.ColumnName = ID_COLUMN
        clients.Columns.Add(dc)

        'Bind datatable to datagridview
        bs.DataSource = clients
        dgvClients.DataSource = bs

        'Make ID column invisible
        dgvClients.Columns(ID_COLUMN).Visible = False
        ' FillWeight only applies in fill sizing, where these weights split the width 40:60
        ' between address and time.
        dgvClients.Columns(ADDRESS_COLUMN).FillWeight = 40.0
        dgvClients.Columns(TIME_COLUMN).FillWeight = 60.0

        'Initialize server
        PortNumber = DEFAULT_PORT_NUMBER
        InitializeServer()
    End Sub

    ''' <summary>
    ''' Clears both text boxes and closes any earlier host so its port is released. It then creates
    ''' a fresh service and host on PortNumber. The handlers follow the new service through
    ''' WithEvents.
    ''' </summary>
    Private Sub InitializeServer()
        tbCmd.Text = ""
        tbMultiVUDesc.Text = NOT_CONNECTED
        If Not IsNothing(selfHost) Then selfHost.Close()

        service = New QDInstrumentService()
        Dim baseAddress As New Uri("net.tcp://localhost:" & PortNumber & "/QDInstrumentServer/Service")
        ' Passing an instance instead of a type makes every client share this one service object.
        selfHost = New ServiceHost(service, New Uri() {baseAddress})

        'Open the service for listening
        Try
            ' SecurityMode.None turns off transport security and authentication on this binding.
            selfHost.AddServiceEndpoint(GetType(IRemoteQDInstrument), New NetTcpBinding(SecurityMode.None), "QDInstrumentService")
            selfHost.Open()
        Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is Net.Sockets.SocketException
            selfHost.Abort()
            tbMultiVUDesc.Text = "Server could not listen on port " & PortNumber & ": " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The setter writes the control directly, so it must be called on the UI thread.
    ''' </summary>
    Public Property MultiVuDescription() As String
        Get
            Return tbMultiVUDesc.Text
        End Get
        Set(ByVal value As String)
            tbMultiVUDesc.Text = value
        End Set
    End Property

    Public Property LastCommand() As String
        Get
            Return tbCmd.Text
        End Get
        Set(ByVal value As String)
            tbCmd.Text = value
        End Set
    End Property

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ' Disposed explicitly because a form shown with ShowDialog is not disposed when it closes.
        Dim about As New AboutBox
        about.AppDetailsButton = True
        about.ShowDialog(Me)
        about.Dispose()
    End Sub

    Private Sub SelectPortToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectPortToolStripMenuItem.Click
        ShowFormAtCursor(SelectPortFrm)

        ' OK restarts the server so that a newly chosen PortNumber is used.
        If SelectPortFrm.DialogResult = DialogResult.OK Then InitializeServer()
    End Sub

    Private Sub ShowFormAtCursor(ByVal TheForm As Form)
        TheForm.MaximizeBox = False
        TheForm.ShowInTaskbar = False
        TheForm.Location = New System.Drawing.Point(MousePosition.X + 10, MousePosition.Y + 10)
        ' Manual start position makes ShowDialog honour the Location set above. Visible must be
        ' False because ShowDialog throws on a form that is already visible.
        TheForm.StartPosition = FormStartPosition.Manual
        TheForm.Visible = False
        TheForm.ShowDialog(Me)
    End Sub

    Public Sub HandleCommandReceived(ByVal e As Object, ByVal args As QDInstrumentService.MessageEventArgs) Handles service.CommandReceived
        ' Service events can arrive on WCF worker threads. Invoke runs the update on the UI thread
        ' and blocks until it finishes.
        Invoke(New MethodInvoker(Sub() tbCmd.Text = args.MessageString))
    End Sub

    Public Sub HandleMultiVuConnected(ByVal e As Object, ByVal args As QDInstrumentService.MessageEventArgs) Handles service.MultiVuConnected
        Invoke(New MethodInvoker(Sub() tbMultiVUDesc.Text = args.MessageString))
    End Sub

    Public Sub HandleCommandCountReady(ByVal e As Object, ByVal args As QDInstrumentService.MessageEventArgs) Handles service.CommandCountReady
        tbNumCmds.Text = args.MessageString
    End Sub

    Public Sub HandleClientConnected(ByVal e As Object, ByVal args As QDInstrumentService.ClientEventArgs) Handles service.ClientConnected
        Dim cd As ClientChangeDelegate = AddressOf AddClient

        ' ClientChangeDelegate is used instead of MethodInvoker because AddClient takes
        ' parameters, which Invoke passes along as an argument array.
        Invoke(cd, args.ipAddress, args.machine, args.eventTime)
    End Sub

    Public Sub HandleClientDisconnected(ByVal e As Object, ByVal args As QDInstrumentService.ClientEventArgs) Handles service.ClientDisonnected
        Dim cd As ClientChangeDelegate = AddressOf RemoveClient

        Invoke(cd, args.ipAddress, args.machine, args.eventTime)
    End Sub

    Private Sub AddClient(ByVal ipAddress As String, ByRef remoteMachine As IRemoteQDInstrumentCallback, ByVal connectTime As String)
        Dim row As Data.DataRow
        row = clients.NewRow
        row(ADDRESS_COLUMN) = ipAddress
        row(ID_COLUMN) = remoteMachine
        row(TIME_COLUMN) = connectTime
        clients.Rows.Add(row)
    End Sub

    Private Sub RemoveClient(ByVal ipAddress As String, ByRef remoteMachine As IRemoteQDInstrumentCallback, ByVal connectTime As String)
        ' The loop stops after the first row whose callback is the same object. Deleting a row
        ' that was added and never accepted removes it from Rows, so going on would break the
        ' enumeration.
        For Each dr As Data.DataRow In clients.Rows
            Try
                If remoteMachine Is dr(ID_COLUMN) Then
                    dr.Delete()
                    Exit For
                End If
            Catch ex As Data.RowNotInTableException

            End Try
        Next

        ' The status resets and ReleaseMultiVu is called only when the last client leaves. For
        ' example, with one client its removal brings the count to 0.
        If clients.Rows.Count = 0 Then
            tbMultiVUDesc.Text = NOT_CONNECTED
            service.ReleaseMultiVu()
        End If

    End Sub

End Class
