Namespace CabineTRACK.Talvonia.CoreUI

''' <summary>
''' Tools > Edit Stations: lists the stations the Core keeps and adds, edits and deletes them through
''' DBManager; after a change the Core accepted, StationsChanged is set, so that frmMain has the
''' Core reload its stations and redraws the grid. Move Up/Down set the grid's display order (the
''' list's order, StationDisplayOrder) and StationOrderChanged, so that frmMain reorders the grid.
''' </summary>
Public Class frmEditStations
    Inherits Form

    Public Property StationOrderChanged As Boolean
    Public Property StationsChanged As Boolean

    Private mStations As New List(Of StationMaster)

    Private ReadOnly lvStations As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True,
                                                      .MultiSelect = False, .HideSelection = False}
    Private WithEvents btnAdd As New Button With {.Text = "&Add..."}
    Private WithEvents btnEdit As New Button With {.Text = "&Edit..."}
    Private WithEvents btnDelete As New Button With {.Text = "&Delete"}
    Private WithEvents btnUp As New Button With {.Text = "Move &Up"}
    Private WithEvents btnDown As New Button With {.Text = "Move D&own"}
    Private ReadOnly btnClose As New Button With {.Text = "&Close", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        pnlButtons.Controls.AddRange({btnClose, btnDelete, btnEdit, btnAdd, btnDown, btnUp})
        lvStations.Columns.Add("Name", 120)
        lvStations.Columns.Add("Description", 200)
        lvStations.Columns.Add("IP Address", 110)
        lvStations.Columns.Add("Alias", 100)
        lvStations.Columns.Add("Station ID", 70)
        AddHandler lvStations.DoubleClick, AddressOf btnEdit_Click
        Controls.AddRange({lvStations, pnlButtons})
        CancelButton = btnClose
        ClientSize = New Size(640, 320)
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        ShowInTaskbar = False
        Text = "Edit Stations"
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        LoadStations()
    End Sub

    Private Sub LoadStations()
        lvStations.Items.Clear()
        mStations = DBManager.GetStationList()
        If mStations Is Nothing Then
            mStations = New List(Of StationMaster)
            MessageBox.Show("The station list could not be read from the Core.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Listed in the display order: the stations it names first, then the others.
        Dim Order As New List(Of String)(App.Configuration.StationDisplayOrder.Split(","c))
        For Each Stn As StationMaster In mStations.OrderBy(Function(S) If(Order.Contains(S.Name), Order.IndexOf(S.Name), Order.Count))
            lvStations.Items.Add(New ListViewItem({Stn.Name, Stn.Description, Stn.IPAddress, Stn.StationAlias, CStr(Stn.StationId)}) With {.Tag = Stn})
        Next
    End Sub

    Private Function SelectedStation() As StationMaster
        If lvStations.SelectedItems.Count = 0 Then Return Nothing
        Return CType(lvStations.SelectedItems(0).Tag, StationMaster)
    End Function

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Using Dlg As New frmEditStation(Nothing, mStations)
            If Dlg.ShowDialog(Me) = DialogResult.OK Then
                Saved(DBManager.AddStation(Dlg.StnMaster, mStations.Count + 1))
            End If
        End Using
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Dim Stn As StationMaster = SelectedStation()
        If Stn Is Nothing Then Return
        Using Dlg As New frmEditStation(Stn, mStations)
            If Dlg.ShowDialog(Me) = DialogResult.OK Then
                Saved(DBManager.UpdateStation(Dlg.StnMaster))
            End If
        End Using
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim Stn As StationMaster = SelectedStation()
        If Stn Is Nothing Then Return
        If MessageBox.Show($"Delete the station '{Stn.Name}'?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Saved(DBManager.DeleteStation(Stn.Name))
        End If
    End Sub

    ''' <summary>
    ''' Flags a change the Core accepted, or says it was refused, and reads the list again.
    ''' </summary>
    Private Sub Saved(Accepted As Boolean)
        If Accepted Then
            StationsChanged = True
        Else
            MessageBox.Show("The Core did not save the change.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        LoadStations()
    End Sub

    ''' <summary>
    ''' Moves the selected station one place; the list's order is saved as the display order.
    ''' </summary>
    Private Sub btnUpDown_Click(sender As Object, e As EventArgs) Handles btnUp.Click, btnDown.Click
        If lvStations.SelectedItems.Count = 0 Then Return
        Dim Item As ListViewItem = lvStations.SelectedItems(0)
        Dim Index As Integer = Item.Index + If(sender Is btnUp, -1, 1)
        If Index < 0 OrElse Index >= lvStations.Items.Count Then Return
        lvStations.Items.Remove(Item)
        lvStations.Items.Insert(Index, Item)
        Item.Selected = True
        App.Configuration.StationDisplayOrder = String.Join(",", lvStations.Items.Cast(Of ListViewItem).Select(Function(I) I.Text))
        App.Configuration.Write()
        StationOrderChanged = True
    End Sub

End Class

End Namespace
