Namespace CabineTRACK.Talvonia.CoreUI

''' <summary>
''' Tools > Edit Stations: lists the stations the Core keeps and adds, edits and deletes them through
''' DBManager. After a change the Core accepted, both flags are set, so that frmMain has the Core
''' reload its stations and redraws the grid.
''' </summary>
Public Class frmEditStations
    Inherits Form

    Public Property StationsUpdated As Boolean
    Public Property StationCOntrolAdded As Boolean

    Private mStations As New List(Of StationMaster)

    Private ReadOnly lvStations As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True,
                                                      .MultiSelect = False, .HideSelection = False}
    Private WithEvents btnAdd As New Button With {.Text = "&Add..."}
    Private WithEvents btnEdit As New Button With {.Text = "&Edit..."}
    Private WithEvents btnDelete As New Button With {.Text = "&Delete"}
    Private ReadOnly btnClose As New Button With {.Text = "&Close", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        pnlButtons.Controls.AddRange({btnClose, btnDelete, btnEdit, btnAdd})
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
        For Each Stn As StationMaster In mStations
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
            StationsUpdated = True
            StationCOntrolAdded = True
        Else
            MessageBox.Show("The Core did not save the change.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        LoadStations()
    End Sub

End Class

End Namespace
