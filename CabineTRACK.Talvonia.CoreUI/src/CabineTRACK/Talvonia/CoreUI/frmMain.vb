Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports System.Text.RegularExpressions

Namespace CabineTRACK.Talvonia.CoreUI
Public Class frmMain

#Region "Private declarations (constants, state variables, instances,...)"

#Region "Private class constants"

    Private Const CTDB_STATUS_ITEM_NAME As String = "CabineTRACK DB"
    Private Const PRITAVIK_DB_STATUS_ITEM_NAME As String = "PRITAVIK ODBC"
    Private Const CORE_SERVICE_STATUS_ITEM_NAME As String = "CabineTRACK Core - Talvonia"

    ''' <summary>
    ''' These indexes must follow the column order given to Columns.AddRange in the designer file.
    ''' </summary>
    Private Const NAME_COL_IDX As Integer = 0
    Private Const DESCRIPTION_COL_IDX As Integer = 1
    Private Const IP_ADDRESS_COL_IDX As Integer = 2
    Private Const IP_STATUS_COL_IDX As Integer = 3
    Private Const STATE_COL_IDX As Integer = 4
    Private Const STATUS_COL_IDX As Integer = 5
    Private Const READER_COL_IDX As Integer = 6

    Private Const IP_ADDRESS_PATTERN As String = "(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)"

#End Region 'Private constants

#Region "Private state variables"

    Private _minimizeToSysTray As Boolean = False

#End Region 'Private state variables

#Region "Private instances"

    Private _minToSysTrayMgr As MinToSysTrayMgr

    Private _sllServices As List(Of StationMaster)

    Private _coreUIClientControl As CoreUIClientControl

#End Region

#End Region 'Private declarations (constants, state variables, instances,...)

#Region "Overloads..."

    ''' <summary>
    ''' The window comes back as it was saved, then the application starts and connects.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)

        MyBase.OnLoad(e)

        dgvStationStatus.Rows.Clear()
        RestoreWindowState()
        InitApplication()

    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)

        MyBase.OnFormClosing(e)

    End Sub

    ''' <summary>
    ''' Window state is saved before the client is released. Both run after the base class has
    ''' raised FormClosed.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)

        MyBase.OnFormClosed(e)

        'save the state of the form before it is completely closed..
        SaveWindowState()

        'release services and disconnect...
        ReleaseAppResources()

    End Sub

#Region "Window State Management..."

#Region "Keep Window On Top..."

    ''' <summary>
    ''' The setter acts only on a change. Setting the checkbox raises CheckedChanged, which calls
    ''' back here with an equal value and stops, so there is no loop.
    ''' </summary>
    Protected Property KeepWindowOnTop As Boolean
        Get
            Return Me.TopMost
        End Get
        Set(value As Boolean)
            If value <> Me.TopMost Then
                Me.TopMost = value
                chkKeepWindowOnTop.Checked = Me.TopMost
            End If
        End Set
    End Property

#End Region 'Keep Window On Top

#Region "Minimize To System Tray..."

    ''' <summary>
    ''' The same change-only guard stops the checkbox round trip. The tray manager is updated only
    ''' once it exists.
    ''' </summary>
    Protected Property MinimizeToSysTray As Boolean
        Get
            Return _minimizeToSysTray
        End Get
        Set(value As Boolean)
            If value <> _minimizeToSysTray Then
                _minimizeToSysTray = value
                If _minToSysTrayMgr IsNot Nothing Then _minToSysTrayMgr.Enabled = _minimizeToSysTray
                chkMinimizeToSysTray.Checked = Me.MinimizeToSysTray
            End If
        End Set
    End Property

#End Region '"Minimize To System Tray"

#End Region 'Window State Management

#End Region 'Overloads

#Region "Event handlers (for subscribed events)..."

#Region "Control/Screen events..."

#Region "mnuFileExit Click..."

    Private Sub mnuFileExit_Click(sender As Object, e As EventArgs) Handles mnuFileExit.Click

        Me.Close()

    End Sub

#End Region 'mnuFileExit Click

#Region "mnuToolsEditStations Click..."

    Private Sub mnuToolsEditStations_Click(sender As Object, e As EventArgs) Handles mnuToolsEditStations.Click

        Using dlgEditStations As New frmEditStations

            ' NOTE: This object is now only displayed as a dialog.
            '
            ' Make sure we reorder the displayed stations after we return from the form and
            ' trigger updates...
            Select Case dlgEditStations.ShowDialog()
            End Select

            ' The dialog result is not checked. Only the flags the dialog sets decide what is
            ' redone.
            If dlgEditStations.StationOrderChanged Then

                ApplyStationOrder()

            End If

            If dlgEditStations.StationsChanged Then

                _coreUIClientControl.UpdateStationList()
                ' Refreshing every station adds rows for any new ones and redraws the rest. A
                ' failed call gives Nothing, and then no row is refreshed.
                Dim stations As List(Of StationInfo) = _coreUIClientControl.GetAllStations()
                If stations IsNot Nothing Then
                    For Each sci As StationInfo In stations

                        RefreshDisplayedStationFromSource(sci)

                    Next
                End If

            End If

        End Using

    End Sub

#End Region 'mnuToolsEditStations Click

#Region "mnuToolsDBOptions Click..."

    Private Sub mnuToolsOptions_Click(sender As Object, e As EventArgs) Handles mnuToolsOptions.Click

        Using dlgOptions As New frmOptions

            ' NOTE: This object is now only displayed as a dialog. It can only be
            ' invoked via an options_click event handler..
            Select Case dlgOptions.ShowDialog

            End Select

            ' The whole initialization runs again after the options dialog, whatever its result.
            ' The old client is stopped and its handlers removed first; the logger and the client
            ' control are then rebuilt from the current settings.
            ReleaseAppResources()
            InitApplication()

        End Using

    End Sub

#End Region 'mnuToolsDBOptions Click

#Region "mnuHelpAbout Click..."

    Private Sub mnuHelpAbout_Click(sender As Object, e As EventArgs) Handles mnuHelpAbout.Click

        ShowHelpAbout()

    End Sub

#End Region 'mnuHelpAbout Click

#Region "chkKeepWindowOnTop CheckedChanged..."

    Private Sub chkKeepWindowOnTop_CheckedChanged(sender As Object, e As EventArgs) Handles chkKeepWindowOnTop.CheckedChanged

        'toggle the display...
        Me.KeepWindowOnTop = chkKeepWindowOnTop.Checked

    End Sub

#End Region 'chkKeepWindowOnTop CheckedChanged

#Region "chkMinimizeToSysTray CheckedChanged..."

    Private Sub chkMinimizeToSysTray_CheckedChanged(sender As Object, e As EventArgs) Handles chkMinimizeToSysTray.CheckedChanged

        'toggle the display...
        Me.MinimizeToSysTray = chkMinimizeToSysTray.Checked

    End Sub

#End Region 'chkMinimizeToSysTray CheckedChanged

#Region "mnuFileLogin Click..."

    Private Sub mnuFileLogin_Click(sender As Object, e As EventArgs)

    End Sub

#End Region 'mnuFileLogin Click

#Region "dgvStationStatus cell events..."

    Private Sub dgvStationStatus_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvStationStatus.CellContentClick

    End Sub

    Private Sub dgvStationStatus_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvStationStatus.CellDoubleClick

        ' Only a double-click in the IP Address column is handled.
        If e.ColumnIndex = IP_ADDRESS_COL_IDX Then

            Dim ipAddress As String = dgvStationStatus.CurrentCell.Value.ToString()
            If Regex.IsMatch(ipAddress, "^" & IP_ADDRESS_PATTERN & "$") Then
                Process.Start(App.Configuration.StationPageProgram, "http://" & ipAddress & "/")
            End If

        End If

    End Sub

#End Region 'dgvStationStatus cell events

#End Region 'Control/Screen events

#Region "Dynamic handlers..."

#Region "Comm Server events..."

#Region "TrackingStationChanged..."

    ''' <summary>
    ''' BeginInvoke queues the call on the form thread without blocking the raising thread.
    ''' Exceptions thrown here never reach the raising thread.
    ''' </summary>
    Private Sub cServer_TrackingStationChanged(type As StationEventType, info As StationInfo)

        Try
            'insure we cal the function only on the main thread.
            If Me.InvokeRequired Then

                'must invoke this function on the main thread.
                Dim d As New StationChangedDelegate(AddressOf cServer_TrackingStationChanged)
                ' The array order must match the delegate's parameters: type, then info.
                Dim objArgs() As Object = {type, info}
                'invoke it to prevent any collisions
                Me.BeginInvoke(d, objArgs)

            Else

                ' Each event type maps to one grid operation. Unlisted types are ignored.
                Select Case type

                    Case StationEventType.ADD_STATION
                        ' A station the grid already shows (from a refresh after a change) is
                        ' redrawn rather than added twice.
                        RefreshDisplayedStationFromSource(info)

                    Case StationEventType.UPDATE_CONNECTION_STATUS
                        UpdateStationState(info)

                    Case StationEventType.UPDATE_STATION
                        RefreshDisplayedStationFromSource(info)

                    Case StationEventType.REMOVE_STATION
                        RemoveStationFromGrid(info)

                    Case StationEventType.UPDATE_STATION_STATUS
                        UpdateStationControl(info)

                End Select

            End If

        Catch ex As Exception
            App.SmartLogLog(LogLevel.ERROR, Logging.LogHeaderFormat(), ex)
        End Try

    End Sub

#End Region 'TrackingStationChanged

#Region "ServiceStateChanged..."

    Private Sub sClient_ServiceStateChanged(sst As ServiceStatus)

        Try
            'insure we cal the function only on the main thread.
            If Me.InvokeRequired Then

                'must invoke this function on the main thread.
                Dim d As New ServiceStateChangedDelegate(AddressOf Me.sClient_ServiceStateChanged)
                Dim objArgs() As Object = {sst}
                'invoke it to prevent any collisions
                Me.BeginInvoke(d, objArgs)

            Else

                ' Only services whose names match these strings exactly update a label. Any other
                ' service name is ignored.
                Select Case sst.ServiceName

                    Case CoreUICallbackHandler.SVC_CABINETRACK_DB
                        SetStatusItem(tsslCabineTRACKDBStatus, CTDB_STATUS_ITEM_NAME, sst.State)

                    Case CoreUICallbackHandler.SVC_PRITAVIK_DB
                        SetStatusItem(tsslCWSDBStatus, PRITAVIK_DB_STATUS_ITEM_NAME, sst.State)

                End Select

            End If

        Catch ex As Exception
        End Try

    End Sub

#End Region 'ServiceStateChanged

#Region "ServerConnectionStatusChanged..."

    ''' <summary>
    ''' When connected, this replays the current services and stations so the display matches the
    ''' server at connect time. When disconnected, it clears the grid and forces every status label
    ''' off-line.
    ''' </summary>
    Private Sub cControl_ServerConnectionStatusChanged(sender As Object, connected As Boolean)

        'insure we cal the function only on the main thread.
        If Me.InvokeRequired Then

            'must invoke this function on the main thread.
            Dim d As New CoreUIClientControl.ConnectionStatusChangedDelegate(AddressOf cControl_ServerConnectionStatusChanged)
            Dim objArgs() As Object = {sender, connected}
            'invoke it to prevent any collisions
            Me.BeginInvoke(d, objArgs)
            ' Returning here keeps the UI updates below on the form thread. The queued call
            ' re-enters this method there.
            Return

        End If

        ' The Boolean overload shows only the name, so the core service state is shown by colour
        ' alone.
        SetStatusItem(tsslCoreServiceStatus, CORE_SERVICE_STATUS_ITEM_NAME, connected)

        If connected Then

            mnuToolsEditStations.Enabled = True

            'show the current state of the services...
            Dim services As List(Of ServiceStatus) = _coreUIClientControl.GetServiceStatuses()
            ' The services list may be Nothing, and then no database labels are updated here.
            If services IsNot Nothing Then
                For Each sst As ServiceStatus In services
                    sClient_ServiceStateChanged(sst)
                Next
            End If

            'show the current stations...
            Dim stations As List(Of StationInfo) = _coreUIClientControl.GetAllStations()
            ' Nothing when the call failed, as for the services.
            If stations IsNot Nothing Then
                For Each sci As StationInfo In stations
                    RefreshDisplayedStationFromSource(sci)
                Next
            End If

        Else

            mnuToolsEditStations.Enabled = False
            dgvStationStatus.Rows.Clear()
            SetStatusItem(tsslCoreServiceStatus, CORE_SERVICE_STATUS_ITEM_NAME, False)
            SetStatusItem(tsslCabineTRACKDBStatus, CTDB_STATUS_ITEM_NAME, ServiceStatus.ServiceState.Closed)
            SetStatusItem(tsslCWSDBStatus, PRITAVIK_DB_STATUS_ITEM_NAME, ServiceStatus.ServiceState.Closed)

        End If

    End Sub

#End Region 'ServerConnectionStatusChanged

#End Region 'Comm server events

#End Region 'Dynamic handlers

#End Region 'Event handlers (for subscribed events)

#Region "Private methods..."

#Region "Initialization related..."

#Region "InitApplication..."

    Private Sub InitApplication()

        'initialize the logger...
        Logger.Init()
        Logger.LogDebugMessage("Logger Started!")

        'set the log level...
        Logger.LogLevel = Logger.Parse(My.Settings.LogLevel)
        'setup the session logging
        Logger.LogInfoMessage(String.Format("LogLevel = {0}", Logger.LogLevel.ToString),
                2,
                String.Format("Application {0} Started", Process.GetCurrentProcess.MainModule.FileName),
                 "GUI.frmMain.InitApplication", "NA")

        'show the initial (off-line) status...
        SetStatusItem(tsslCoreServiceStatus, CORE_SERVICE_STATUS_ITEM_NAME, False)
        SetStatusItem(tsslCabineTRACKDBStatus, CTDB_STATUS_ITEM_NAME, ServiceStatus.ServiceState.Closed)
        SetStatusItem(tsslCWSDBStatus, PRITAVIK_DB_STATUS_ITEM_NAME, ServiceStatus.ServiceState.Closed)

        ' Prepare the system tray manager...
        If _minToSysTrayMgr Is Nothing Then _minToSysTrayMgr = New MinToSysTrayMgr(Me)
        ' The manager takes its first state from the checkbox, not from the backing field.
        _minToSysTrayMgr.Enabled = chkMinimizeToSysTray.Checked

        'read services and start connection...
        _coreUIClientControl = New CoreUIClientControl(App.Configuration.CoreUIClientSettings)
        AddHandler _coreUIClientControl.ConnectionStatusChanged, AddressOf cControl_ServerConnectionStatusChanged

        'get any station updates...
        AddHandler CoreUICallbackHandler.StationEvent, AddressOf cServer_TrackingStationChanged

        'get any service state changes...
        AddHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf sClient_ServiceStateChanged

        ' Start is called only after all handlers are attached, so the first connection and
        ' station events reach this form.
        Me._coreUIClientControl.Start()

    End Sub

#End Region 'InitApplication

#Region "ReleaseAppResources..."

    Private Sub ReleaseAppResources()

        'release services and disconnect...
        If _coreUIClientControl IsNot Nothing Then

            RemoveHandler _coreUIClientControl.ConnectionStatusChanged, AddressOf cControl_ServerConnectionStatusChanged
            RemoveHandler CoreUICallbackHandler.StationEvent, AddressOf cServer_TrackingStationChanged
            RemoveHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf sClient_ServiceStateChanged

        End If

        ThreadManager.ShutdownThreads(3000, _coreUIClientControl)

        'write final log and shutdown application...
        Logger.LogInfoMessage(
            String.Format("Application {0} Stopped", Process.GetCurrentProcess.MainModule.FileName), 2,
            String.Format("Application {0} Stopped", Process.GetCurrentProcess.MainModule.FileName),
            "GUI.frmMain.ReleaseAppResources",
            "V.11-0.0 Aug.05.2008")


    End Sub

#End Region 'ReleaseAppResources

#End Region 'Initialization related

#Region "Status line related..."
    ''' <summary>
    ''' NOTE: This function works on the assumption that
    '''       at this point the thread used is the form thread. It is
    '''       best to use this object only on the thread that
    '''       owns it. In other prc the calling procedure must
    '''       make sure of this...
    ''' </summary>
    Private Sub SetStatusItem(statusLabel As ToolStripStatusLabel,
                               Name As String,
                               State As ServiceStatus.ServiceState)

        Me.SuspendLayout()

        ' Only the Open state counts as on-line, and every other state is shown as OFF-LINE.
        ' Disabling the label greys it.
        If State = ServiceStatus.ServiceState.Open Then
            statusLabel.Text = String.Format("{0}: ON-LINE", Name)
            statusLabel.ForeColor = Color.Black
            statusLabel.BackColor = Color.LimeGreen
            statusLabel.ToolTipText = Nothing
            statusLabel.Enabled = True
        Else
            statusLabel.Text = String.Format("{0}: OFF-LINE", Name)
            statusLabel.ForeColor = Color.White
            statusLabel.BackColor = Color.Red
            ' The tooltip is set only in the off-line case and cleared when on-line.
            statusLabel.ToolTipText = "" & Name & ""
            statusLabel.Enabled = False
        End If

        Me.ResumeLayout()
        ' Refresh repaints at once rather than waiting for the next paint message.
        Me.Refresh()

    End Sub

    Private Sub SetStatusItem(statusLabel As ToolStripStatusLabel,
                               Name As String,
                               IsOnline As Boolean)

        Me.SuspendLayout()

        If IsOnline Then
            statusLabel.Text = Name & ""
            statusLabel.ForeColor = Color.Black
            statusLabel.BackColor = Color.LimeGreen
            statusLabel.ToolTipText = Nothing
            statusLabel.Enabled = True
        Else
            statusLabel.Text = Name & ""
            statusLabel.ForeColor = Color.White
            statusLabel.BackColor = Color.Red
            statusLabel.Enabled = False
        End If

        Me.ResumeLayout()
        Me.Refresh()

    End Sub

#End Region 'Status line related

#Region "App INI Section..."

#Region "Load/Restore UI state..."

#Region "Set Window State..."

    Protected Sub SaveWindowState()

        ' While the window is minimized or maximized, Bounds does not hold the normal size.
        ' RestoreBounds is saved instead so the next start opens at the normal size.
        If Me.WindowState = FormWindowState.Normal Then
            App.Configuration.YourBounds = Me.Bounds
        Else
            App.Configuration.YourBounds = Me.RestoreBounds
        End If

        App.Configuration.YourWindowState = Me.WindowState
        App.Configuration.OptionsKeepWindowOnTop = Me.KeepWindowOnTop
        App.Configuration.MinimizeToSysTray = Me.MinimizeToSysTray

        App.Configuration.Write()

    End Sub

#End Region 'Set Window State

#Region "App Restore window state..."

    Protected Sub RestoreWindowState()

        'check to see if we have a value...
        Dim rbounds As Rectangle = App.Configuration.YourBounds
        ' An empty rectangle means no bounds were saved, so the designer size and centre-screen
        ' start are kept.
        If Not rbounds.IsEmpty Then

            'if we have an empty rectangle, don't set the bounds
            'if not, set the bounds...
            ' Manual, or Mono centres the window after OnLoad and the saved place is lost.
            Me.StartPosition = FormStartPosition.Manual
            Me.Bounds = App.Configuration.YourBounds

        End If

        'update the window options...
        Me.WindowState = App.Configuration.YourWindowState
        Me.KeepWindowOnTop = App.Configuration.OptionsKeepWindowOnTop
        Me.MinimizeToSysTray = App.Configuration.MinimizeToSysTray

    End Sub

#End Region 'Restore window state

#End Region 'Load/Save UI state

#End Region 'App INI Section

#Region "Station State Management..."

#Region "Update service Status display from source..."

    Private Sub AddNewStationToGrid(info As StationInfo)

        Dim row As New DataGridViewRow()
        ' CreateCells gives the row one cell per grid column before its cells are filled by column
        ' index.
        row.CreateCells(dgvStationStatus)

        Me.SuspendLayout()

        DisplayStationInfo(row, info)
        dgvStationStatus.Rows.Add(row)

        ' A new row is appended at the end, then the configured order is reapplied so the station
        ' moves to its listed slot.
        ApplyStationOrder()

        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' A refresh for a station that is not shown adds it, so Refreshed also covers stations the
    ''' grid has not seen yet.
    ''' </summary>
    Private Sub RefreshDisplayedStationFromSource(info As StationInfo)

        Dim row As DataGridViewRow = FindStationRow(info.Name)
        If row IsNot Nothing Then
            DisplayStationInfo(row, info)
            Return
        End If

        AddNewStationToGrid(info)

    End Sub

    Private Sub RemoveStationFromGrid(info As StationInfo)

        Dim row As DataGridViewRow = FindStationRow(info.Name)
        If row IsNot Nothing Then
            dgvStationStatus.Rows.Remove(row)
        End If

    End Sub

    ''' <summary>
    ''' A station with no row is ignored. Only the connection and status columns change here.
    ''' </summary>
    Private Sub UpdateStationState(info As StationInfo)

        Dim row As DataGridViewRow = FindStationRow(info.Name)
        If row IsNot Nothing Then

            DisplayTrackingStatus(row, info)
            If info.IsOnLine Then
                DisplayStationStatus(row, info.StnStatus)
                Return
            End If

            ClearStationStatus(row)

        End If

    End Sub

    ''' <summary>
    ''' This redraws definitions and status but not the IP Status column, and it does not check
    ''' IsConnected.
    ''' </summary>
    Private Sub UpdateStationControl(info As StationInfo)

        Dim row As DataGridViewRow = FindStationRow(info.Name)
        If row IsNot Nothing Then
            DisplayStationDefs(row, info.StnMaster)
            DisplayStationStatus(row, info.StnStatus)
        End If

    End Sub

#End Region 'Update service Status display from source

#End Region 'Station State Management

#Region "Internal support functions..."

    Private Shared Sub SetCell(cell As DataGridViewCell,
                               text As String,
                               foreColor As Color,
                               backColor As Color)

        cell.Value = text
        SetCellColors(cell, foreColor, backColor)

    End Sub

    Private Shared Sub SetCellColors(cell As DataGridViewCell,
                                     foreColor As Color,
                                     backColor As Color)

        cell.Style.ForeColor = foreColor
        cell.Style.BackColor = backColor
        ' Mono repaints no cell for a change of its style alone.
        If cell.DataGridView IsNot Nothing Then cell.DataGridView.InvalidateCell(cell)

    End Sub

    Private Function FindStationRowIndex(Name As String) As Integer

        For i As Integer = 0 To dgvStationStatus.Rows.Count - 1
            If Convert.ToString(dgvStationStatus.Rows(i).Cells(NAME_COL_IDX).Value).ToUpper() = Name.ToUpper() Then
                Return i
            End If
        Next

        Return -1

    End Function

    Private Function FindStationRow(stationName As String) As DataGridViewRow

        For Each row As DataGridViewRow In dgvStationStatus.Rows
            ' Rows are matched on the name cell's exact text, which DisplayStationDefs sets from
            ' master.Name; a row whose name cell was never set matches none.
            If Convert.ToString(row.Cells(NAME_COL_IDX).Value) = stationName Then
                Return row
            End If
        Next

        Return Nothing

    End Function

    Private Function GetStationRowByName(Name As String) As DataGridViewRow

        For Each row As DataGridViewRow In dgvStationStatus.Rows
            If Convert.ToString(row.Cells(NAME_COL_IDX).Value) = Name Then
                Return row
            End If
        Next

        Return Nothing

    End Function

#End Region 'Internal support functions

#Region "Station Control Mgt..."

#Region "Other support functions..."

    Private Sub ApplyStationOrder()

        Me.SuspendLayout()

        Dim stationOrder As String = App.Configuration.StationDisplayOrder
        Dim separators() As Char = {","c}
        ' Names are split on commas and empty entries are dropped, so "B,,A" gives B then A. A
        ' name with no matching row is skipped without taking a position. Matching is exact,
        ' including case.
        Dim names As New List(Of String)(stationOrder.Split(separators, StringSplitOptions.RemoveEmptyEntries))

        Dim position As Integer = 0
        ' Listed stations are moved to the top in list order, and unlisted rows keep their
        ' relative order below them. For example, rows A, C, B with order "B,A" become B, A, C.
        For i As Integer = 0 To names.Count - 1
            Dim stationName As String = names(i)
            Dim row As DataGridViewRow = GetStationRowByName(stationName)
            If row IsNot Nothing Then
                ' The row is removed before it is inserted because a row still in the grid cannot
                ' be inserted again.
                dgvStationStatus.Rows.Remove(row)
                dgvStationStatus.Rows.Insert(position, row)
                position += 1
            End If
        Next

        ' Moving rows can leave a selection behind, so it is cleared to show no station as chosen.
        dgvStationStatus.ClearSelection()

        Me.ResumeLayout()

    End Sub

#End Region 'Other support functions

#Region "Station Defs display management..."

    Private Sub DisplayStationInfo(row As DataGridViewRow, info As StationInfo)

        DisplayStationDefs(row, info.StnMaster)
        DisplayTrackingStatus(row, info)
        If info.IsOnLine Then
            DisplayStationStatus(row, info.StnStatus)
            Return
        End If

        ClearStationStatus(row)

    End Sub

    Private Sub DisplayStationDefs(row As DataGridViewRow, master As StationMaster)

        ' With no master, the row keeps its current name, description and address.
        If master IsNot Nothing Then

            Me.SuspendLayout()

            row.Tag = master.Name
            row.Cells(NAME_COL_IDX).Value = master.Name

            ' A station with an alias gets a black name cell with white text and shows the alias
            ' as a tooltip. Otherwise the cell uses the default colours.
            If Not String.IsNullOrEmpty(master.StationAlias) Then
                row.Cells(NAME_COL_IDX).Style.BackColor = Color.Black
                row.Cells(NAME_COL_IDX).Style.ForeColor = Color.White
                row.Cells(NAME_COL_IDX).ToolTipText = "" & master.StationAlias
            Else
                row.Cells(NAME_COL_IDX).Style.BackColor = Color.White
                row.Cells(NAME_COL_IDX).Style.ForeColor = Color.Black
                row.Cells(NAME_COL_IDX).ToolTipText = Nothing
            End If

            row.Cells(DESCRIPTION_COL_IDX).Value = master.Description
            row.Cells(IP_ADDRESS_COL_IDX).Value = master.IPAddress

            Me.ResumeLayout()

        End If

    End Sub

#End Region 'Station Defs display management

#Region "Station Tracking Info management..."

    Private Sub DisplayTrackingStatus(row As DataGridViewRow, info As StationInfo)

        Me.SuspendLayout()

        If info.IsOnLine Then
            ' The cell has no text, so green or red is the only sign of the connection state.
            SetCell(row.Cells(IP_STATUS_COL_IDX), "", Color.Black, Color.LimeGreen)
        Else
            SetCell(row.Cells(IP_STATUS_COL_IDX), "", Color.White, Color.Red)
        End If

        Me.ResumeLayout()

    End Sub

#End Region 'Station Tracking Info management

#Region "Remote Tracking Status display management..."

    Private Sub DisplayStationStatus(row As DataGridViewRow, status As StationStatus)

        Me.SuspendLayout()

        ' A missing status is replaced by a new default StationStatus, so all three cells are
        ' still painted.
        If status Is Nothing Then
            status = New StationStatus()
        End If

        If status.IsEnabled Then
            SetCell(row.Cells(STATE_COL_IDX), "", Color.Black, Color.LimeGreen)
        Else
            SetCell(row.Cells(STATE_COL_IDX), "", Color.White, Color.Red)
        End If

        If status.IsRunning Then
            SetCell(row.Cells(STATUS_COL_IDX), "", Color.Black, Color.LimeGreen)
        Else
            SetCell(row.Cells(STATUS_COL_IDX), "", Color.White, Color.Red)
        End If

        If status.ReaderIsOnLine Then
            SetCell(row.Cells(READER_COL_IDX), "", Color.Black, Color.LimeGreen)
        Else
            SetCell(row.Cells(READER_COL_IDX), "", Color.White, Color.Red)
        End If

        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Grey cells with no text mean the state is unknown because the station is not connected.
    ''' </summary>
    Private Sub ClearStationStatus(row As DataGridViewRow)

        Me.SuspendLayout()

        SetCell(row.Cells(STATE_COL_IDX), Nothing, Color.Black, Color.LightGray)
        SetCell(row.Cells(STATUS_COL_IDX), Nothing, Color.Black, Color.LightGray)
        SetCell(row.Cells(READER_COL_IDX), Nothing, Color.Black, Color.LightGray)

        Me.ResumeLayout()

    End Sub

#End Region 'Remote Tracking Status display management

#End Region 'Station Control Mgt

#End Region 'Private methods

End Class
End Namespace
