Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.ServiceModel
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports CabineTRACK.Talvonia.CoreUI
Imports Core.Tests
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI
Imports Xunit

' The tests share one UI thread, one Core and the Core's ports, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Core.Tests' stand-in and Core, and one STA thread with a message loop on which the tests drive
''' 005's forms (under Xvfb); the UI's settings file goes to the test folder (XDG_DATA_HOME).
''' </summary>
Public Class AdminUIFixture
    Inherits StationFixture
    Implements IDisposable

    ''' <summary>
    ''' Created on the UI thread; every Run, Click and WaitUntil goes through its Invoke or
    ''' BeginInvoke, which run the code on the thread that created its handle.
    ''' </summary>
    Private Ui As Control
    ''' <summary>
    ''' Its directory is given to XDG_DATA_HOME, so the test that exits the main window can load
    ''' this file and check what the UI saved.
    ''' </summary>
    Public ReadOnly SettingsFile As String = Path.Combine(Folder, "ui", "CabineTRACK.Talvonia.CoreUI.json")

    Public Sub New()
        ' Set before the UI thread starts, so code that reads the variable on that thread finds
        ' the test folder.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.GetDirectoryName(SettingsFile))
        Dim ready As New ManualResetEventSlim
        Dim t As New Thread(Sub()
                                Ui = New Control()
                                ' Reading Handle forces the handle to be created on this thread;
                                ' Invoke on a control without a handle throws, so Run could not be
                                ' used before this.
                                Dim h As IntPtr = Ui.Handle
                                ' Set only after the handle exists, so the constructor returns
                                ' only once calls can be marshalled.
                                ready.Set()
                                ' A message loop with no main form; it ends only when Dispose
                                ' calls Application.ExitThread.
                                Application.Run()
                            End Sub) With {.IsBackground = True}
        ' Windows Forms expects an STA thread, and the apartment can be set only before Start.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ready.Wait()
    End Sub

    Public Function Run(Of T)(f As Func(Of T)) As T
        ' Invoke blocks until f has run on the UI thread and passes back its result as Object,
        ' hence the CType; an exception thrown by f comes back to the caller.
        Return CType(Ui.Invoke(f), T)
    End Function

    Public Sub Run(a As Action)
        Ui.Invoke(a)
    End Sub

    ''' <summary>Clicks a button or menu item without waiting: a click that opens a dialog returns when it closes.</summary>
    Public Sub Click(item As Object)
        ' BeginInvoke returns at once, so a click that shows a modal dialog does not block the
        ' test thread. CallByName binds PerformClick late, so the same call works for a Button and
        ' a ToolStripMenuItem.
        Ui.BeginInvoke(New Action(Sub() CallByName(item, "PerformClick", CallType.Method)))
    End Sub

    ''' <summary>Reads f on the UI thread until ok holds; fails after the given seconds.</summary>
    Public Function WaitUntil(Of T)(f As Func(Of T), ok As Func(Of T, Boolean), seconds As Integer, what As String) As T
        ' The deadline is checked only after ok, so a value read just at the deadline still
        ' passes.
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do
            ' f runs on the UI thread, but ok runs here on the test thread, so ok must only look
            ' at the value it is given.
            Dim v As T = Run(f)
            If ok(v) Then Return v
            ' On timeout the message shows the last value. A String() such as Rows gives joins its
            ' items with " / "; anything else, a single string included, shows through
            ' Convert.ToString.
            Assert.True(Date.Now < until, what & ": " & String.Join(" / ", If(TryCast(v, IEnumerable(Of String)), {Convert.ToString(v)})))
            ' Polls every 200 ms, so the UI thread has time to handle pushed changes between
            ' reads.
            Thread.Sleep(200)
        Loop
    End Function

    ''' <summary>The shown form of the given type name (the last opened).</summary>
    Public Function Dialog(typeName As String) As Form
        ' OpenForms lists forms in the order they opened, so LastOrDefault picks the newest
        ' visible form of that type; Nothing keeps the wait going for up to 15 s.
        Return WaitUntil(Function() Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.GetType().Name = typeName AndAlso f.Visible),
                         Function(f) f IsNot Nothing, 15, "no " & typeName)
    End Function

    ''' <summary>Answers the message box shown as its button would; gives its caption.</summary>
    Public Function Answer(result As DialogResult) As String
        ' The form type name is compared as given.
        Dim box As Form = Dialog("MessageBoxForm")
        Return Run(Function()
                       ' Setting DialogResult on a modal form closes it, and that ends the
                       ' ShowDialog call that a pending Click started. The caption is read in the
                       ' same call.
                       box.DialogResult = result
                       Return box.Text
                   End Function)
    End Function

    ''' <summary>A form's control or field by name (the designer's controls are Friend).</summary>
    Public Shared Function Member(Of T)(o As Object, name As String) As T
        Const flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        ' The property is looked up first, because designer controls declared WithEvents are
        ' properties in VB; plain fields fall through to GetField. NonPublic covers Friend
        ' members.
        Dim p As PropertyInfo = o.GetType().GetProperty(name, flags)
        ' If neither a property nor a field has the name, GetField gives Nothing and the call
        ' throws.
        Return CType(If(p IsNot Nothing, p.GetValue(o), o.GetType().GetField(name, flags).GetValue(o)), T)
    End Function

    ''' <summary>Text and colour of a status bar label.</summary>
    Public Function Label(main As frmMain, name As String) As String
        Return Run(Function()
                       Dim l As ToolStripStatusLabel = Member(Of ToolStripStatusLabel)(main, name)
                       ' Colour.Name gives a named colour's name, e.g. "CabineTRACK DB: OFF-LINE
                       ' Red", so callers can match the colour with EndsWith.
                       Return l.Text & " " & l.BackColor.Name
                   End Function)
    End Function

    ''' <summary>Each grid row as "name|description|IP|colours of IP status, state, status, reader".</summary>
    Public Function Rows(main As frmMain) As String()
        Return Run(Function() Member(Of DataGridView)(main, "dgvStationStatus").Rows.Cast(Of DataGridViewRow).Select(
                       Function(r) $"{r.Cells(0).Value}|{r.Cells(1).Value}|{r.Cells(2).Value}|" &
                                   String.Join(" ", Enumerable.Range(3, 4).Select(Function(i) r.Cells(i).Style.BackColor.Name))).ToArray())
    End Function

    ''' <summary>Opens the main window as the program does and waits until it shows the Core on-line.</summary>
    Public Function OpenMain() As frmMain
        ' The form is built on the UI thread so that its controls belong to the thread pumping
        ' their messages. Show, not ShowDialog, so Run returns.
        Dim main As frmMain = Run(Function() New frmMain())
        Run(Sub() main.Show())
        WaitUntil(Function() Label(main, "tsslCoreServiceStatus"), Function(s) s.EndsWith("LimeGreen"), 30, "Core on-line")
        Return main
    End Function

    Public Shadows Sub Dispose() Implements IDisposable.Dispose
        Run(Sub()
                ' ToList copies the list first, because closing a form removes it from OpenForms
                ' while the loop is running.
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    f.Close()
                Next
                ' Forms are closed and the loop ended before the base Dispose, so no form is still
                ' on the UI thread when the base Dispose runs.
                Application.ExitThread()
            End Sub)
        MyBase.Dispose()
    End Sub
End Class

''' <summary>The admin UI's jobs through its own forms, against the Core and the stand-in.</summary>
Public Class AdminUITests
    Implements IClassFixture(Of AdminUIFixture)

    Private ReadOnly fx As AdminUIFixture

    Public Sub New(fixture As AdminUIFixture)
        ' xUnit gives each test in the class the same fixture instance, and with it the same UI
        ' thread and Core.
        fx = fixture
    End Sub

    ''' <summary>Sets a form's text boxes ("box=text") on the UI thread.</summary>
    Private Sub Fill(form As Form, ParamArray boxes() As String)
        fx.Run(Sub()
                   For Each b As String In boxes
                       ' Each "name=text" is split at '='. "txtStationId=" gives empty text. Boxes
                       ' are set in the order given, all in one UI call.
                       AdminUIFixture.Member(Of TextBox)(form, b.Split("="c)(0)).Text = b.Split("="c)(1)
                   Next
               End Sub)
    End Sub

    Private Shared Function Station() As ICoreService
        ' A new channel on each call plays the station side of the service, at the address
        ' ServiceTests gives for ICoreService.
        Return New ChannelFactory(Of ICoreService)(New BasicHttpBinding(), New EndpointAddress(ServiceTests.Address("ICoreService"))).CreateChannel()
    End Function

    <Fact>
    Public Sub CoreOnLineOffLineAndReconnected()
        Dim main As frmMain = fx.OpenMain()
        Try
            ' Stopping the Core should turn both the service label and the database label red.
            ServiceTests.StopService(fx.Service)
            fx.WaitUntil(Function() {fx.Label(main, "tsslCoreServiceStatus"), fx.Label(main, "tsslCabineTRACKDBStatus")},
                         Function(s) s(0) = "CabineTRACK Core - Talvonia Red" AndAlso s(1) = "CabineTRACK DB: OFF-LINE Red", 60, "off-line")
            ' The restarted service replaces fx.Service, so later tests and the fixture's Dispose
            ' use the running one.
            fx.Service = ServiceTests.StartService(fx.Folder)
            fx.WaitUntil(Function() fx.Label(main, "tsslCoreServiceStatus"), Function(s) s.EndsWith("LimeGreen"), 60, "reconnected")
            ' Reconnecting alone is not enough: the grid must be filled again from the new
            ' service.
            fx.WaitUntil(Function() fx.Rows(main), Function(r) r.Any(Function(s) s.StartsWith("Line_7|")), 10, "stations again")
        Finally
            fx.Run(Sub() main.Close())
        End Try
    End Sub

    <Fact>
    Public Sub GridShowsTheStationsWithTheirColoursAndPushedChangesInTheDisplayOrder()
        App.Configuration.StationDisplayOrder = "Line 6"
        Dim main As frmMain = fx.OpenMain()
        Dim client As CoreUIClient = CoreUIFixture.Client()
        Try
            Assert.Equal(ErrorCode.Success, Station().StationLogOn().ErrCode)
            Assert.Equal(ErrorCode.Success, Station().SetStationStatus(New StationStatus(TimeSpan.FromMinutes(5), True, False, True)).ErrCode)
            ' The log-on and the status reported above should give Line_7 these four colours.
            fx.WaitUntil(Function() fx.Rows(main), Function(r) r.Contains("Line_7|Test station|127.0.0.1|LimeGreen LimeGreen Red LimeGreen"), 20, "Line_7")
            ' The row goes straight into the database; UpdateStationList then has the Core push
            ' the new list. A station that has reported nothing shows Red then LightGray.
            fx.Sql("INSERT INTO Stations (IPAddress, StationId, Name, Description) VALUES ('127.0.0.6', 6, 'Line 6', 'Sanding')")
            client.UpdateStationList()
            fx.WaitUntil(Function() fx.Rows(main), Function(r) r(0) = "Line 6|Sanding|127.0.0.6|Red LightGray LightGray LightGray", 20, "Line 6 added first")
            fx.Sql("UPDATE Stations SET Description = 'Sanding 2' WHERE Name = 'Line 6'")
            client.UpdateStationList()
            fx.WaitUntil(Function() fx.Rows(main), Function(r) r(0).StartsWith("Line 6|Sanding 2|"), 20, "Line 6 updated")
            fx.Sql("DELETE FROM Stations WHERE Name = 'Line 6'")
            client.UpdateStationList()
            fx.WaitUntil(Function() fx.Rows(main), Function(r) Not r.Any(Function(s) s.StartsWith("Line 6|")), 20, "Line 6 removed")
        Finally
            ' Abort drops the channel without waiting for the service.
            client.Abort()
            fx.Run(Sub() main.Close())
        End Try
    End Sub

    <Fact>
    Public Sub DatabaseLabelsFollowTheStatusesAndTheirChanges()
        Dim main As frmMain = fx.OpenMain()
        Dim labels As Func(Of String()) = Function() {fx.Label(main, "tsslCabineTRACKDBStatus"), fx.Label(main, "tsslCWSDBStatus")}
        Try
            ' Both labels must be green before the database goes away, so the red state seen later
            ' comes from stopping it.
            fx.WaitUntil(labels, Function(s) s.SequenceEqual({"CabineTRACK DB: ON-LINE LimeGreen", "PRITAVIK ODBC: ON-LINE LimeGreen"}), 10, "statuses")
            fx.StopStandIn()
            Try
                ' Each connection the Core's pool holds fails at its query; once none is left, the next
                ' fails to open, and the Core pushes the closed database.
                ServiceTests.Poll(Function()
                                      ' While the database is unreachable, each poll expects
                                      ' GetStationList to give Nothing.
                                      Assert.Null(DBManager.GetStationList())
                                      Return labels()
                                  End Function, Function(s) s(0) = "CabineTRACK DB: OFF-LINE Red", "database off-line", 20)
            Finally
                fx.StartStandIn()
            End Try
            ' SqlClient opens no connection for some seconds after one failed to open.
            Dim until As Date = Date.Now.AddSeconds(60)
            ' Polled on the test thread straight through DBManager until a station list comes
            ' back, within 60 s.
            Do While DBManager.GetStationList() Is Nothing
                Assert.True(Date.Now < until, "the database did not come back")
                Thread.Sleep(1000)
            Loop
            fx.WaitUntil(labels, Function(s) s(0) = "CabineTRACK DB: ON-LINE LimeGreen", 10, "database on-line")
        Finally
            fx.Run(Sub() main.Close())
        End Try
    End Sub

    <Fact>
    Public Sub EditStationsAddsEditsOrdersAndDeletesAStation()
        Dim main As frmMain = fx.OpenMain()
        Dim desc As Func(Of String()) = Function() fx.Sql("SELECT Description FROM Stations WHERE Name = 'Line_9'").Select(Function(r) CStr(r("Description"))).ToArray()
        Try
            ' Click, not Run: the menu item opens frmEditStations as a modal dialog.
            fx.Click(AdminUIFixture.Member(Of Object)(main, "mnuToolsEditStations"))
            Dim list As Form = fx.Dialog("frmEditStations")
            Dim items As Func(Of String()) = Function() AdminUIFixture.Member(Of ListView)(list, "lvStations").Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
            ' Selects Line_9 in the list, so that Edit, Up and Delete act on it.
            Dim pick As Action = Sub() fx.Run(Sub() AdminUIFixture.Member(Of ListView)(list, "lvStations").Items.Cast(Of ListViewItem).Single(Function(i) i.Text = "Line_9").Selected = True)
            fx.Click(AdminUIFixture.Member(Of Button)(list, "btnAdd"))
            Dim dlg As Form = fx.Dialog("frmEditStation")
            Fill(dlg, "txtName=Line_9", "txtDescription=Wrapping", "txtIPAddress=127.0.0.9", "txtStationId=1009")
            ' The list dialog stays open, so the new station must appear in it and in the
            ' database.
            fx.Click(AdminUIFixture.Member(Of Button)(dlg, "btnOK"))
            fx.WaitUntil(items, Function(i) i.SequenceEqual({"Line_7", "Line_9"}), 15, "added")
            Assert.Equal({"Wrapping"}, desc())
            pick()
            fx.Click(AdminUIFixture.Member(Of Button)(list, "btnEdit"))
            dlg = fx.Dialog("frmEditStation")
            Fill(dlg, "txtDescription=Wrapping 2")
            fx.Click(AdminUIFixture.Member(Of Button)(dlg, "btnOK"))
            fx.WaitUntil(Function() desc(), Function(d) d.SequenceEqual({"Wrapping 2"}), 15, "edited")
            ' After an edit the list is read again; waiting for two items makes sure pick finds
            ' Line_9.
            fx.WaitUntil(items, Function(i) i.Length = 2, 5, "list read again")
            pick()
            ' Run, not Click: Up opens no dialog, so the list read on the next line already shows
            ' the move.
            fx.Run(Sub() AdminUIFixture.Member(Of Button)(list, "btnUp").PerformClick())
            Assert.Equal({"Line_9", "Line_7"}, fx.Run(items))
            fx.Click(AdminUIFixture.Member(Of Button)(list, "btnClose"))
            ' The colour part after the last '|' is cut off, because the new station's colours are
            ' not checked here.
            fx.WaitUntil(Function() fx.Rows(main).Select(Function(r) r.Substring(0, r.LastIndexOf("|"))).ToArray(),
                         Function(r) r.SequenceEqual({"Line_9|Wrapping 2|127.0.0.9", "Line_7|Test station|127.0.0.1"}), 20, "grid")

            fx.Click(AdminUIFixture.Member(Of Object)(main, "mnuToolsEditStations"))
            list = fx.Dialog("frmEditStations")
            ' The order set with Up is still there when the dialog opens again.
            Assert.Equal({"Line_9", "Line_7"}, fx.Run(items))
            pick()
            fx.Click(AdminUIFixture.Member(Of Button)(list, "btnDelete"))
            ' Delete asks for confirmation in a message box, which is answered Yes.
            fx.Answer(DialogResult.Yes)
            fx.WaitUntil(items, Function(i) i.SequenceEqual({"Line_7"}), 15, "deleted")
            Assert.Empty(desc())
            fx.Click(AdminUIFixture.Member(Of Button)(list, "btnClose"))
            fx.WaitUntil(Function() fx.Rows(main), Function(r) r.Length = 1 AndAlso r(0).StartsWith("Line_7|"), 20, "grid")
        Finally
            fx.Run(Sub() main.Close())
        End Try
    End Sub

    <Fact>
    Public Sub StationDialogKeepsOKDisabledWhileAFieldIsInvalidAndRefusesADuplicate()
        ' Any station in this list makes a new station with the same name or IP a duplicate.
        Dim others As New List(Of StationMaster) From {New StationMaster("Line_1", "", "10.0.0.1")}
        ' Nothing means a new station is being entered.
        Dim dlg As frmEditStation = fx.Run(Function() New frmEditStation(Nothing, others))
        Dim ok As Button = AdminUIFixture.Member(Of Button)(dlg, "btnOK")
        ' Sets the given boxes, then says whether OK is enabled.
        Dim okWith As Func(Of String(), Boolean) = Function(boxes)
                                                        Fill(dlg, boxes)
                                                        Return fx.Run(Function() ok.Enabled)
                                                    End Function
        fx.Run(Sub() dlg.Show())
        Try
            ' The boxes keep their text between calls, because Fill changes only the boxes it is
            ' given. Empty fields leave OK disabled; a name and an IP enable it. A name with a
            ' leading digit or a space, the octet 256, and the station id 10000 each disable it,
            ' while an empty id is allowed.
            Assert.False(okWith({}))
            Assert.True(okWith({"txtName=Saw_01", "txtIPAddress=10.0.0.2"}))
            Assert.False(okWith({"txtName=1Saw"}))
            Assert.False(okWith({"txtName=Saw 01"}))
            Assert.False(okWith({"txtName=Saw_01", "txtIPAddress=10.0.0.256"}))
            Assert.False(okWith({"txtIPAddress=10.0.0.2", "txtStationId=10000"}))
            Assert.True(okWith({"txtStationId="}))
            ' Once the alias box is checked, the alias is required and may not start with a digit.
            fx.Run(Sub() AdminUIFixture.Member(Of CheckBox)(dlg, "cbEnableStationAlias").Checked = True)
            Assert.False(okWith({}))
            Assert.False(okWith({"txtStationAliasName=1A"}))
            Assert.True(okWith({"txtStationAliasName=A-1"}))

            Fill(dlg, "txtName=Line_1")
            ' Click, because the refusal shows a modal message box.
            fx.Click(ok)
            Assert.Equal("Station Exists", fx.Answer(DialogResult.Yes))
            ' The name is valid again, but the IP now equals Line_1's, so the dialog should refuse
            ' it too.
            Fill(dlg, "txtName=Saw_01", "txtIPAddress=10.0.0.1")
            fx.Click(ok)
            Assert.Equal("Station Exists", fx.Answer(DialogResult.Yes))
            ' After a refusal the dialog stays open.
            Assert.True(fx.Run(Function() dlg.Visible))
            Fill(dlg, "txtIPAddress=10.0.0.2")
            ' With no message box expected, the click can run synchronously.
            fx.Run(Sub() ok.PerformClick())
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
            ' The station id box was left empty, which gives id 0.
            Assert.Equal("Saw_01 10.0.0.2 A-1 0", $"{dlg.StnMaster.Name} {dlg.StnMaster.IPAddress} {dlg.StnMaster.StationAlias} {dlg.StnMaster.StationId}")
        Finally
            fx.Run(Sub() dlg.Dispose())
        End Try
        ' Editing a station keeps its id and takes the changed alias.
        Dim edit As frmEditStation = fx.Run(Function() New frmEditStation(New StationMaster("Line_1", "", "10.0.0.1") With {.StationId = 7, .StationAlias = "Old-1"}, others))
        fx.Run(Sub() edit.Show())
        Try
            Fill(edit, "txtStationAliasName=New-1")
            fx.Run(Sub() AdminUIFixture.Member(Of Button)(edit, "btnOK").PerformClick())
            Assert.Equal("7 New-1", $"{edit.StnMaster.StationId} {edit.StnMaster.StationAlias}")
        Finally
            fx.Run(Sub() edit.Dispose())
        End Try
    End Sub

    <Fact>
    Public Sub OptionsSetTheLogLevelAndTheUIReconnectsOnceAndAboutShowsTheProgram()
        Dim main As frmMain = fx.OpenMain()
        Try
            ' Kept so the client control after reconnecting can be told apart from this one.
            Dim before As CoreUIClientControl = AdminUIFixture.Member(Of CoreUIClientControl)(main, "_coreUIClientControl")
            fx.Click(AdminUIFixture.Member(Of Object)(main, "mnuToolsOptions"))
            Dim opts As Form = fx.Dialog("frmOptions")
            Assert.Equal("CoreUIClientEndpoint", fx.Run(Function() AdminUIFixture.Member(Of ComboBox)(opts, "cboEndpoint").Text))
            fx.Run(Sub() AdminUIFixture.Member(Of ComboBox)(opts, "cboLogLevel").Text = "Warn")
            fx.Click(AdminUIFixture.Member(Of Button)(opts, "btnOK"))
            ' Changing the options should replace the client control with a new one that is
            ' connected.
            fx.WaitUntil(Function() AdminUIFixture.Member(Of CoreUIClientControl)(main, "_coreUIClientControl"), Function(c) c IsNot before AndAlso c.IsConnected, 30, "reconnected")
            Assert.Equal(RenleTro.Logger.LogLevel.Warn, Logger.LogLevel)
            For Each e In {"StationEventEvent", "ServiceStateStateChangedEvent"}
                ' Each VB event's hidden shared field is "<name>Event". Exactly one handler
                ' targeting main shows that the reconnect did not subscribe the window twice.
                Assert.Single(CType(GetType(CoreUICallbackHandler).GetField(e, BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), [Delegate]).GetInvocationList(), Function(d) d.Target Is main)
            Next
            fx.WaitUntil(Function() fx.Rows(main), Function(r) r.Length = 1 AndAlso r(0).StartsWith("Line_7|"), 10, "grid")

            fx.Click(AdminUIFixture.Member(Of Object)(main, "mnuHelpAbout"))
            Assert.Equal("About CabineTRACK Core - Talvonia", fx.Answer(DialogResult.OK))
        Finally
            fx.Run(Sub() main.Close())
        End Try
    End Sub

    <Fact>
    Public Sub WindowStaysOnTopMinimizesToTheTrayOpensAStationsPageAndExitSavesItsState()
        Dim page As String = Path.Combine(fx.Folder, "page.txt"), browser As String = Path.Combine(fx.Folder, "browser.sh")
        File.WriteAllText(browser, $"#!/bin/sh{vbLf}echo ""$1"" > {page}{vbLf}")
        Process.Start("chmod", "+x " & browser).WaitForExit()
        App.Configuration.StationPageProgram = browser
        Dim main As frmMain = fx.OpenMain()
        Dim grid As DataGridView = AdminUIFixture.Member(Of DataGridView)(main, "dgvStationStatus")
        Try
            fx.WaitUntil(Function() fx.Rows(main), Function(r) r.Any(Function(s) s.StartsWith("Line_7|")), 10, "Line_7")
            ' Minimizing itself needs a window manager, which Xvfb alone does not have.
            fx.Run(Sub()
                       AdminUIFixture.Member(Of CheckBox)(main, "chkKeepWindowOnTop").Checked = True
                       AdminUIFixture.Member(Of CheckBox)(main, "chkMinimizeToSysTray").Checked = True
                       ' These bounds must come back in the settings file and in a new window.
                       main.Bounds = New Rectangle(40, 30, 760, 320)
                   End Sub)
            Assert.Equal("True True", fx.Run(Function() $"{main.TopMost} {AdminUIFixture.Member(Of RenleTro.Windows.Forms.MinToSysTrayMgr)(main, "_minToSysTrayMgr").Enabled}"))
            fx.Run(Sub()
                       Dim row As DataGridViewRow = grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(0).Value) = "Line_7")
                       grid.CurrentCell = row.Cells(2)
                       ' The protected OnCellDoubleClick is called through reflection to act as a
                       ' double-click on the IP cell.
                       GetType(DataGridView).GetMethod("OnCellDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(grid, {New DataGridViewCellEventArgs(2, row.Index)})
                   End Sub)
            Dim until As Date = Date.Now.AddSeconds(10)
            ' echo adds a line feed after the URL.
            Do Until File.Exists(page) AndAlso File.ReadAllText(page) = "http://127.0.0.1/" & vbLf
                Assert.True(Date.Now < until, "station page not opened")
                Thread.Sleep(200)
            Loop

            Dim control As CoreUIClientControl = AdminUIFixture.Member(Of CoreUIClientControl)(main, "_coreUIClientControl")
            ' Exit runs synchronously, so the window should already be disposed and the client
            ' disconnected when it returns.
            fx.Run(Sub() AdminUIFixture.Member(Of ToolStripMenuItem)(main, "mnuFileExit").PerformClick())
            Assert.True(main.IsDisposed)
            Assert.False(control.IsConnected)
        Finally
            ' Exit has normally closed the window already.
            fx.Run(Sub() If Not main.IsDisposed Then main.Close())
        End Try
        ' Each setting is an add element with key and value attributes.
        Dim saved = XDocument.Load(fx.SettingsFile).Descendants("add").ToDictionary(Function(e) e.@key, Function(e) e.@value)
        Assert.Equal({"True", "True", "40, 30, 760, 320"}, {saved("OptionsKeepWindowOnTop"), saved("MinimizeToSysTray"), saved("WindowBounds")})
        ' A new window should take the saved state when it is shown.
        Dim again As frmMain = fx.Run(Function() New frmMain())
        Try
            fx.Run(Sub() again.Show())
            Assert.Equal("True True {X=40,Y=30,Width=760,Height=320}", fx.Run(Function() $"{again.TopMost} {AdminUIFixture.Member(Of CheckBox)(again, "chkMinimizeToSysTray").Checked} {again.Bounds}"))
        Finally
            fx.Run(Sub() again.Close())
        End Try
    End Sub

End Class
