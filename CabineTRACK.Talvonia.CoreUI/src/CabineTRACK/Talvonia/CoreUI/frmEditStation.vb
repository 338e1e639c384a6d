' A dialog that creates a new station record or edits an existing one. The caller passes the
' station to edit, or Nothing for a new one, plus the list of existing stations to check for
' duplicates. OnLoad sets the title and builds the validators from the record. The alias validator
' is created and dropped as the alias checkbox is toggled, and each validation event re-enables or
' disables OK from both validators. Pressing OK validates, checks the list for a clashing name or
' IP address, then builds a fresh StnMaster from the boxes for the caller to read once
' DialogResult is OK.
Imports RenleTro.Extensions
Imports RenleTro.Windows.Forms

Namespace CabineTRACK.Talvonia.CoreUI
Public Class frmEditStation
        ''' <summary>
        ''' Names must start with a letter, followed by up to 19 letters, digits, underscores or
        ''' hyphens, so 1 to 20 characters: "St-1" passes, "1St" fails.
        ''' </summary>
        Private Const REGEX_VALIDATOR As String = "^[A-Za-z][A-Za-z0-9_-]{0,19}$"

        ''' <summary>
        ''' Holds the record being edited, or Nothing for a new station; after OK it is replaced by
        ''' a new object built from the boxes.
        ''' </summary>
        Public Property StnMaster As RenleTro.CabineTRACK.PRITAVIK.Comm.UI.StationMaster

        ''' <summary>
        ''' Existing stations, used only for the duplicate checks.
        ''' </summary>
        Private ReadOnly StnList As List(Of RenleTro.CabineTRACK.PRITAVIK.Comm.UI.StationMaster)

        Private mValidator As FormValidator
        ''' <summary>
        ''' Nothing while the alias checkbox is off, which is how the OK and enable checks know the
        ''' alias is not in use.
        ''' </summary>
        Private mValidatorAliasName As FormValidator

        Public Sub New(StnMaster As RenleTro.CabineTRACK.PRITAVIK.Comm.UI.StationMaster, StnList As List(Of RenleTro.CabineTRACK.PRITAVIK.Comm.UI.StationMaster))
            InitializeComponent()

            Me.StnMaster = StnMaster
            Me.StnList = StnList
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)

            ' Whether a record was passed in decides between "Edit Station" and "New Station".
            Dim Title As String =
                    If(StnMaster IsNot Nothing,
                    "Edit",
                    "New"
                )
            Me.Text = Title & " Station"

            ' Runs here rather than in the constructor so that StnMaster is already set when the
            ' validators and the name box are configured.
            InitializeValidation()
        End Sub

        Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
            ' The dialog stays open unless the form (and the alias, while it is on) validates and no
            ' duplicate is found. StnMaster is replaced only after both pass.
            If mValidator.ValidateForm() AndAlso (mValidatorAliasName Is Nothing OrElse mValidatorAliasName.ValidateForm()) Then
                If Not DuplicateStationFound() Then
                    WriteDataFromUI()

                    ' Setting OK tells the caller StnMaster now holds the entered values.
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                End If
            End If
        End Sub

        Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
            ' DialogResult is left unset, so a modal caller sees Cancel and StnMaster keeps
            ' whatever was passed in.
            Me.Close()
        End Sub

        ''' <summary>
        ''' Each validator reports on its own controls, so OK needs the form's and, while the alias
        ''' is on, the alias's.
        ''' </summary>
        Private Sub CtrlValidate_CheckValidParam(Ctrl As Control, IsValid As Boolean)
            btnOK.Enabled = mValidator.IsValid AndAlso (mValidatorAliasName Is Nothing OrElse mValidatorAliasName.IsValid)
        End Sub

        Private Sub InitializeValidation()
            mValidator = FormValidator.Create()
            AddHandler mValidator.ControlValidated, AddressOf CtrlValidate_CheckValidParam
            'Station Name can only be entered for a new station
            Me.txtName.Enabled = StnMaster Is Nothing
            ' For a new station, a default StationMaster supplies the starting values, so the code
            ' below needs no null checks.
            Dim StnMasterObj As RenleTro.CabineTRACK.PRITAVIK.Comm.UI.StationMaster = New RenleTro.CabineTRACK.PRITAVIK.Comm.UI.StationMaster()
            If StnMaster IsNot Nothing Then
                StnMasterObj = StnMaster
            End If
            mValidator.AddControlToErrorProvider(Me.txtName, StnMasterObj.Name, REGEX_VALIDATOR, True)
            mValidator.AddControlToErrorProvider(Me.txtDescription, StnMasterObj.Description, "", False)
            mValidator.AddIPAddressControlToErrorProvider(Me.txtIPAddress, StnMasterObj.IPAddress)

            mValidator.AddControlToErrorProvider(Me.txtStationId, StnMasterObj.StationId, 0, 9999, False, False)

            ' An id below 1, the 0 of a fresh record, is shown as an empty box.
            ' WriteDataFromUI stores 0 when the box is left empty.
            If StnMasterObj.StationId < 1 Then
                Me.txtStationId.Text = ""
            End If

            ' With no alias on the record, the alias panel stays off, no alias validator is
            ' created, and the rest of the setup is skipped.
            If StrEmpty(StnMasterObj.StationAlias) Then
                pnlAliasName.Enabled = False
                cbEnableStationAlias.Checked = False
                Return
            End If

            ' Checking the box makes the alias validator (cbEnableStationAlias_CheckedChanged) from
            ' the box's text, so the alias goes there first.
            Me.txtStationAliasName.Text = StnMasterObj.StationAlias
            cbEnableStationAlias.Checked = True
            pnlAliasName.Enabled = True

            If mValidatorAliasName Is Nothing Then
                mValidatorAliasName = FormValidator.Create()
                mValidatorAliasName.AddControlToErrorProvider(Me.txtStationAliasName, StnMasterObj.StationAlias, REGEX_VALIDATOR, True)
            End If

        End Sub


        Protected Function ValidateActivationKey(Ctrl As Control) As Boolean

            ' An empty box counts as valid, so the key is optional.
            If StrEmpty(Ctrl.Text) Then
                Return True
            End If

            Dim ActivationKey As String = Ctrl.Text.Trim()

            ' The trimmed key is written back so the box shows what was checked.
            Ctrl.Text = ActivationKey

            Dim DecryptedActivationKey As String = DecryptStringAES(ActivationKey)

            ' The key is accepted whenever decoding yields non-empty text; decoding failures come
            ' back as Nothing and are rejected here.
            If StrEmpty(DecryptedActivationKey) Then
                Return False
            End If

            Return True

        End Function

        Private Function DecryptStringAES(cipherText As String) As String
            Dim plaintext As String = Nothing

            Try

                ' Invalid Base64 throws here, and the catch below logs it and returns Nothing.
                Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
                Dim output As String = System.Text.Encoding.UTF8.GetString(cipherBytes)

                Dim delimiter(0 To 0) As Char
                delimiter(0) = Chr(173)
                Dim arOutput() As String = output.Split(delimiter)
                ' With no delimiter the whole text is returned. With one delimiter only the part
                ' before it is returned, so "abc" + delimiter + "x" gives "abc". Two or more
                ' delimiters give Nothing.
                If arOutput.Count() <= 2 Then plaintext = arOutput(0) Else plaintext = Nothing

            Catch ex As Exception
                RenleTro.Logger.Log(RenleTro.Logger.LogLevel.[Error], "DecryptStringAES(string cipherText)", New Object() {cipherText, ex.Message})
            End Try

            Return plaintext
        End Function
        Private Function DuplicateStationFound() As Boolean

            Dim name As String = Me.txtName.Text.Trim()

            ' Validate Name
            If Me.txtName.Enabled Then

                For Each StnMasterObj As RenleTro.CabineTRACK.PRITAVIK.Comm.UI.StationMaster In StnList
                    If name = StnMasterObj.Name Then
                        MessageBox.Show($"A Station with the name '{name}' already exists.", "Station Exists", MessageBoxButtons.YesNo, MessageBoxIcon.Error)

                        Return True
                    End If
                Next StnMasterObj
            End If


            ' Validate IP Address

            Dim IPAddress As String = Me.txtIPAddress.Text.Trim()

            If IPAddress <> "0.0.0.0" Then

                For Each StnMasterObj As RenleTro.CabineTRACK.PRITAVIK.Comm.UI.StationMaster In StnList

                    ' Entries with the same name as the one entered are skipped, so an edited
                    ' station does not clash with its own stored IP address.
                    If name <> StnMasterObj.Name Then
                        If IPAddress = StnMasterObj.IPAddress Then
                            MessageBox.Show($"Service '{IPAddress}' is already attached to Station '{StnMasterObj.Name}'.", "Station Exists", MessageBoxButtons.YesNo, MessageBoxIcon.Error)

                            Return True
                        End If
                    End If
                Next StnMasterObj
            End If


            Return False

        End Function

        Private Sub WriteDataFromUI()
            ' Builds a new object instead of changing the one passed in, so the caller's original
            ' record is unchanged until it takes StnMaster.
            If mValidator.ValidateForm() Then

                StnMaster = New RenleTro.CabineTRACK.PRITAVIK.Comm.UI.StationMaster()

                StnMaster.Name = Me.txtName.Text.Trim()

                StnMaster.Description = Me.txtDescription.Text.Trim()

                StnMaster.IPAddress = Me.txtIPAddress.Text.Trim()

                If Me.cbEnableStationAlias.Checked Then
                    StnMaster.StationAlias = Me.txtStationAliasName.Text.Trim()
                Else
                    ' A cleared checkbox discards any alias text still in the box.
                    StnMaster.StationAlias = Nothing
                End If

                If Not String.IsNullOrEmpty(txtStationId.Text) Then
                    ' This conversion runs only after the form validator above has passed; an
                    ' empty box stores 0, the value shown as empty on load.
                    StnMaster.StationId = CType(Me.txtStationId.Text, Integer)
                Else
                    StnMaster.StationId = 0
                End If
            End If
        End Sub


        Private Sub cbEnableStationAlias_CheckedChanged(sender As Object, e As EventArgs) Handles cbEnableStationAlias.CheckedChanged
            ' The panel follows the checkbox, so the alias box can be edited only while an alias
            ' is in use.
            Me.pnlAliasName.Enabled = Me.cbEnableStationAlias.Checked

            If Me.cbEnableStationAlias.Checked Then
                If mValidatorAliasName Is Nothing Then
                    mValidatorAliasName = FormValidator.Create()

                    ' The validator starts from whatever alias text is already in the box, which
                    ' is why InitializeValidation fills the box before checking.
                    mValidatorAliasName.AddControlToErrorProvider(Me.txtStationAliasName, Me.txtStationAliasName.Text, REGEX_VALIDATOR, True)

                    AddHandler mValidatorAliasName.ControlValidated, AddressOf CtrlValidate_CheckValidParam
                End If
            Else
                If mValidatorAliasName IsNot Nothing Then
                    ' The handler is detached before the validator is dropped, so the discarded
                    ' validator can no longer change the OK button.
                    RemoveHandler mValidatorAliasName.ControlValidated, AddressOf CtrlValidate_CheckValidParam
                    mValidatorAliasName = Nothing
                End If

            End If

            ' The arguments are ignored; the call recomputes OK right away after the alias
            ' validator is added or removed.
            CtrlValidate_CheckValidParam(Me.txtStationAliasName, True)

        End Sub

    End Class

End Namespace
