Imports System.Data
Imports System.Data.Common
Imports System.ServiceModel
Imports System.ServiceModel.Description

Friend Class MainFrm

    Private selfHost As ServiceHost
    Private WithEvents service As QDInstrumentService
    Private Const DEFAULT_PORT_NUMBER As UInt16 = 11000

    Public PortNumber As UInt16 = DEFAULT_PORT_NUMBER
    Public clients As New DataTable
    Private bs As New BindingSource

    Private Sub MainFrm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' close service
        Call ClosingServerFrm.Show()
        Application.DoEvents()
        selfHost.Close()
    End Sub

    Private Sub MainFrm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.NetworkedQ
        Dim dc As DataColumn
        dc = New DataColumn
        dc.DataType = Type.GetType("System.String")
        dc.ColumnName = ADDRESS_COLUMN
        clients.Columns.Add(dc)
        dc = New DataColumn
        dc.DataType = Type.GetType("System.String")
        dc.ColumnName = TIME_COLUMN
        clients.Columns.Add(dc)
        dc = New DataColumn
        dc.DataType = GetType(IRemoteQDInstrumentCallback)
        dc.ColumnName = ID_COLUMN
        clients.Columns.Add(dc)
        Me.bs.DataSource = Me.clients
        dgvClients.DataSource = bs

        dgvClients.Columns(ID_COLUMN).Visible = False
        dgvClients.Columns(ADDRESS_COLUMN).FillWeight = 40.0
        dgvClients.Columns(TIME_COLUMN).FillWeight = 60.0
        PortNumber = DEFAULT_PORT_NUMBER
        InitializeServer()
    End Sub

    Private Sub InitializeServer()
        tbCmd.Text = ""
        tbMultiVUDesc.Text = NOT_CONNECTED
        If Not IsNothing(selfHost) Then
            selfHost.Close()
        End If
        service = New QDInstrumentService
        Dim baseAddress As [Uri] = New [Uri]("net.tcp://localhost:" & PortNumber & "/QDInstrumentServer/Service")
        selfHost = New ServiceHost(service, baseAddress)
        Try
            selfHost.AddServiceEndpoint(GetType(IRemoteQDInstrument), _
                                        New NetTcpBinding(SecurityMode.None), _
                                         "QDInstrumentService")

            ' Open host.
            selfHost.Open()

        Catch ce As CommunicationException
            selfHost.Abort()
        End Try
    End Sub

    ' Delegate to modify the GUI (clients data grid)
    Delegate Sub ClientChangeDelegate(ByVal ipAddress As String, _
                                ByRef remoteMachine As IRemoteQDInstrumentCallback, _
                               ByVal connectTime As String)
    ' Message that is displayed when client is not connected
    Private Const NOT_CONNECTED As String = "Not connected. Waiting for client."

    ' These are for the dgvClients data grid
    Private Const ADDRESS_COLUMN As String = "Client Address"
    Private Const ID_COLUMN As String = "Session ID"
    Private Const TIME_COLUMN As String = "Connection Start Time"


#Region "Properties"
    Public Property MultiVuDescription() As String
        Get
            Return tbMultiVUDesc.Text
        End Get
        Set(ByVal newText As String)
            tbMultiVUDesc.Text = newText
        End Set
    End Property

    Public Property LastCommand() As String
        Get
            Return tbCmd.Text
        End Get
        Set(ByVal newText As String)
            tbCmd.Text = newText
        End Set
    End Property
#End Region


    '****************  Event Handlers  ******************
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim ab As New AboutBox
        ab.AppDetailsButton = True
        ab.ShowDialog(Me)
        ab = Nothing
    End Sub

    Private Sub SelectPortToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectPortToolStripMenuItem.Click
        ShowFormAtCursor(SelectPortFrm)
        If SelectPortFrm.DialogResult = Windows.Forms.DialogResult.OK Then
            Call InitializeServer()
        End If
    End Sub

    Private Sub ShowFormAtCursor(ByVal TheForm As System.Windows.Forms.Form)
        TheForm.MaximizeBox = False
        TheForm.ShowInTaskbar = False
        TheForm.Location = New System.Drawing.Point(Control.MousePosition.X + 10, Control.MousePosition.Y + 10)
        TheForm.StartPosition = FormStartPosition.Manual
        TheForm.Visible = False
        TheForm.ShowDialog(Me)
    End Sub

    '**************** Service Event Handlers *********
    Public Sub HandleCommandReceived(ByVal e As Object, ByVal args As QDInstrumentService.MessageEventArgs) Handles service.CommandReceived
        tbCmd.Text = args.MessageString
    End Sub
    Public Sub HandleMultiVuConnected(ByVal e As Object, ByVal args As QDInstrumentService.MessageEventArgs) Handles service.MultiVuConnected
        tbMultiVUDesc.Text = args.MessageString
    End Sub
    Public Sub HandleCommandCountReady(ByVal e As Object, ByVal args As QDInstrumentService.MessageEventArgs) Handles service.CommandCountReady
        tbNumCmds.Text = args.MessageString
    End Sub
    Public Sub HandleClientConnected(ByVal e As Object, ByVal args As QDInstrumentService.ClientEventArgs) Handles service.ClientConnected
        Dim ccd As New ClientChangeDelegate(AddressOf Me.AddClient)
        Invoke(ccd, args.ipAddress, args.machine, args.eventTime)
    End Sub
    Public Sub HandleClientDisconnected(ByVal e As Object, ByVal args As QDInstrumentService.ClientEventArgs) Handles service.ClientDisonnected
        Dim ccd As New ClientChangeDelegate(AddressOf Me.RemoveClient)
        Invoke(ccd, args.ipAddress, args.machine, args.eventTime)
    End Sub

    Private Sub AddClient(ByVal ipAddress As String, _
                            ByRef remoteMachine As IRemoteQDInstrumentCallback, _
                            ByVal connectTime As String)
        Dim dr As DataRow = clients.NewRow()
        dr.Item(ADDRESS_COLUMN) = ipAddress
        dr.Item(ID_COLUMN) = remoteMachine
        dr.Item(TIME_COLUMN) = connectTime
        clients.Rows.Add(dr)
    End Sub

    Private Sub RemoveClient(ByVal ipAddress As String, _
                              ByRef remoteMachine As IRemoteQDInstrumentCallback, _
                              ByVal connectTime As String)
        For Each dr As DataRow In clients.Rows
            Try
                If remoteMachine.Equals((dr.Item(ID_COLUMN))) Then
                    dr.Delete()
                    Exit For ' I should only have to delete once
                End If
            Catch rex As RowNotInTableException
                ' ignore
            End Try
        Next
        If (clients.Rows.Count = 0) Then
            tbMultiVUDesc.Text = NOT_CONNECTED
            service.ReleaseMultiVu()
        End If
    End Sub

End Class
