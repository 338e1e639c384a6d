' Stand-in for the maker's RenleTro.Windows.Forms library: FormValidator (005's frmEditStation) and
' MinToSysTrayMgr (005's frmMain), called members only, written from their callers.
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace RenleTro.Windows.Forms

    ''' <summary>
    ''' Checks the text of the controls added to it, each by its own rule, as the text changes. A
    ''' control whose text breaks its rule gets an error mark beside it. ControlValidated, raised when
    ''' a control is added and when its text changes, tells whether all the added controls are valid.
    ''' </summary>
    Public Class FormValidator
        Public Event ControlValidated(Ctrl As Control, IsValid As Boolean)

        Private ReadOnly mErrors As New ErrorProvider() With {.BlinkStyle = ErrorBlinkStyle.NeverBlink}
        ''' <summary>Each control's rule: the error text for a text, Nothing when the text is valid.</summary>
        Private ReadOnly mRules As New Dictionary(Of Control, Func(Of String, String))

        Private Const IP_ADDRESS_PATTERN As String = "^((25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.){3}(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)$"

        Public Shared Function Create() As FormValidator
            Return New FormValidator()
        End Function

        ''' <summary>
        ''' Text matching Pattern (an empty Pattern takes any text); an empty text is valid unless
        ''' Required. Value goes into the control.
        ''' </summary>
        Public Sub AddControlToErrorProvider(Ctrl As Control, Value As String, Pattern As String, Required As Boolean)
            Add(Ctrl, Value, Function(Text) If(Text = "",
                                               If(Required, "A value is required.", Nothing),
                                               If(String.IsNullOrEmpty(Pattern) OrElse Regex.IsMatch(Text, Pattern), Nothing, "This value is not valid.")))
        End Sub

        ''' <summary>
        ''' A whole number from Min to Max; an empty text is valid unless Required. The one caller
        ''' passes False for Required and for the last flag, which changes nothing here.
        ''' </summary>
        Public Sub AddControlToErrorProvider(Ctrl As Control, Value As Integer, Min As Integer, Max As Integer, Required As Boolean, Flag As Boolean)
            Add(Ctrl, CStr(Value), Function(Text)
                                       Dim Number As Integer
                                       If Text = "" Then Return If(Required, "A value is required.", Nothing)
                                       If Integer.TryParse(Text, Number) AndAlso Number >= Min AndAlso Number <= Max Then Return Nothing
                                       Return String.Format("A whole number from {0} to {1}.", Min, Max)
                                   End Function)
        End Sub

        ''' <summary>A required IPv4 address in dotted form, e.g. 192.168.1.20.</summary>
        Public Sub AddIPAddressControlToErrorProvider(Ctrl As Control, Value As String)
            Add(Ctrl, Value, Function(Text) If(Regex.IsMatch(Text, IP_ADDRESS_PATTERN), Nothing, "An IP address such as 192.168.1.20."))
        End Sub

        ''' <summary>Marks every invalid control; True when all are valid.</summary>
        Public Function ValidateForm() As Boolean
            For Each Ctrl As Control In mRules.Keys
                Mark(Ctrl)
            Next
            Return IsValid
        End Function

        ''' <summary>True when every added control's text is valid (marks nothing).</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return mRules.All(Function(Rule) Rule.Value(Rule.Key.Text.Trim()) Is Nothing)
            End Get
        End Property

        Private Sub Add(Ctrl As Control, Value As String, Rule As Func(Of String, String))
            mRules(Ctrl) = Rule
            Ctrl.Text = If(Value, "")
            AddHandler Ctrl.TextChanged, AddressOf Ctrl_TextChanged
            RaiseEvent ControlValidated(Ctrl, IsValid)
        End Sub

        Private Sub Ctrl_TextChanged(sender As Object, e As EventArgs)
            Dim Ctrl As Control = CType(sender, Control)
            Mark(Ctrl)
            RaiseEvent ControlValidated(Ctrl, IsValid)
        End Sub

        Private Sub Mark(Ctrl As Control)
            mErrors.SetError(Ctrl, If(mRules(Ctrl)(Ctrl.Text.Trim()), ""))
        End Sub
    End Class

    ''' <summary>
    ''' While Enabled, minimizing the form hides it and shows its icon in the system tray; a
    ''' double-click on the icon brings the form back.
    ''' </summary>
    Public Class MinToSysTrayMgr
        Public Property Enabled As Boolean

        Private ReadOnly mForm As Form
        Private ReadOnly mIcon As New NotifyIcon()

        Public Sub New(Form As Form)
            mForm = Form
            AddHandler mForm.Resize, AddressOf Form_Resize
            AddHandler mForm.FormClosed, Sub(sender, e) mIcon.Dispose()
            AddHandler mIcon.MouseDoubleClick, AddressOf Icon_MouseDoubleClick
        End Sub

        Private Sub Form_Resize(sender As Object, e As EventArgs)
            If Enabled AndAlso mForm.WindowState = FormWindowState.Minimized Then
                mIcon.Icon = If(mForm.Icon, SystemIcons.Application)
                mIcon.Text = Left(mForm.Text, 63)
                mIcon.Visible = True
                mForm.Hide()
            End If
        End Sub

        Private Sub Icon_MouseDoubleClick(sender As Object, e As MouseEventArgs)
            mIcon.Visible = False
            mForm.Show()
            mForm.WindowState = FormWindowState.Normal
            mForm.Activate()
        End Sub
    End Class

End Namespace
