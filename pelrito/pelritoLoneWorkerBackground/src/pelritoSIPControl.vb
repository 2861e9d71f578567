''' <summary>
''' The on-screen keypad the forms show for a PIN, a typed value or a pick from a list. Its keys
''' are mButton tiles. Cancel answers eSIPcomplete with bAccepted False, Next accepts the value and
''' advances; a numeric or typed entry is also accepted as soon as it reaches its maximum length,
''' and a list entry as soon as an item is picked. sField echoes the prompt.
''' </summary>
Public Class pelritoSIPControl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' bAdvance is True only when Next is pressed; the automatic completions, on reaching the
    ''' maximum length or picking an item, pass False.
    ''' </summary>
    Public Event eSIPcomplete(ByVal bAccepted As Boolean, ByVal sField As String, ByVal sNewValue As String, ByVal bAdvance As Boolean)

    Public WithEvents mButtonCancel As New mButton
    Public WithEvents mButtonNext As New mButton
    Private ReadOnly lblPrompt As New Label
    Private ReadOnly lblValue As New Label
    ''' <summary>
    ''' Holds the generated key tiles. StartEntry disposes and replaces them on each call, so only
    ''' the current entry's keys stay on the control.
    ''' </summary>
    Private ReadOnly _keys As New List(Of mButton)
    Private _sField As String = ""
    Private _iMaxLen As Integer
    Private _iColumns As Integer = 3

    Public Sub New()
        BackColor = Color.White
        lblPrompt.Font = New Font("Tahoma", 10, FontStyle.Bold)
        lblValue.Font = New Font("Tahoma", 14, FontStyle.Regular)
        lblValue.BorderStyle = BorderStyle.FixedSingle
        mButtonCancel.ConfigureOptionButton("Cancel", True, "CANCEL")
        mButtonNext.ConfigureOptionButton("Next", True, "NEXT")
        Controls.AddRange(New Control() {lblPrompt, lblValue, mButtonCancel, mButtonNext})
    End Sub

    Public Sub ShowNumeric(ByVal sPrompt As String, ByVal sDefault As String, ByVal sUnits As String, ByVal iMaxLen As Integer, ByVal iDecimals As Integer, ByVal sMin As String, ByVal sMax As String)
        ' Ten digit keys in three columns, plus the Del key that StartEntry adds for KEY: entries.
        StartEntry(sPrompt, sDefault, iMaxLen, 3, "1,2,3,4,5,6,7,8,9,0".Split(","c), "KEY:")
    End Sub

    Public Sub ShowText(ByVal sPrompt As String, ByVal sDefault As String, ByVal sUnits As String, ByVal iMaxLen As Integer)
        ' Each character of the string becomes one key, 39 in all including a key for the space,
        ' laid out in six columns.
        Dim sKeys = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_ ".Select(Function(c) c.ToString()).ToArray()
        StartEntry(sPrompt, sDefault, iMaxLen, 6, sKeys, "KEY:")
    End Sub

    Public Sub ShowList(ByVal sPrompt As String, ByVal sDefault As String, ByVal sUnits As String, ByVal sList As String, ByVal sExtra As String, ByVal iMaxLen As Integer)
        ' Items are split on commas and trimmed, one per row in a single column; list entries get
        ' no Del key.
        StartEntry(sPrompt, sDefault, iMaxLen, 1, sList.Split(","c).Select(Function(s) s.Trim()).ToArray(), "ITEM:")
    End Sub

    Private Sub StartEntry(ByVal sPrompt As String, ByVal sDefault As String, ByVal iMaxLen As Integer, ByVal iColumns As Integer, ByVal sKeys() As String, ByVal sKind As String)
        _sField = sPrompt
        _iMaxLen = iMaxLen
        _iColumns = iColumns
        lblPrompt.Text = sPrompt
        lblValue.Text = sDefault
        For Each k In _keys
            Controls.Remove(k)
            k.Dispose()
        Next
        _keys.Clear()
        For Each sKey In sKeys.Concat(If(sKind = "KEY:", {"Del"}, {}))
            Dim k As New mButton
            ' The function string is the kind prefix plus the key text, which Key_eClicked strips
            ' off again to get the typed or picked text.
            k.ConfigureOptionButton(sKey, True, If(sKey = "Del", "DEL", sKind & sKey))
            AddHandler k.eClicked, AddressOf Key_eClicked
            _keys.Add(k)
            Controls.Add(k)
        Next
        ' Cancel and Next are shown again at each start, since a caller may have hidden them for
        ' the previous entry.
        mButtonCancel.Visible = True
        mButtonNext.Visible = True
        LayoutKeys()
    End Sub

    Private Sub LayoutKeys()
        Dim iGap As Integer = 4
        Dim iWidth As Integer = Math.Max(Width - 2 * iGap, 40)
        lblPrompt.SetBounds(iGap, iGap, iWidth, 20)
        lblValue.SetBounds(iGap, 26, iWidth, 28)
        ' One extra row is kept for Cancel and Next. For a numeric entry on a 240×320 control, 11
        ' keys give 4 rows plus 1, so keys are 74 wide and 48 high.
        Dim iRows As Integer = CInt(Math.Ceiling(_keys.Count / _iColumns)) + 1
        Dim iKeyW As Integer = (iWidth + iGap) \ _iColumns - iGap
        Dim iKeyH As Integer = Math.Max((Height - 60) \ Math.Max(iRows, 1) - iGap, 16)
        For i = 0 To _keys.Count - 1
            _keys(i).SetBounds(iGap + (i Mod _iColumns) * (iKeyW + iGap), 60 + (i \ _iColumns) * (iKeyH + iGap), iKeyW, iKeyH)
        Next
        ' The top of the last row slot, below every key row.
        Dim iBottom As Integer = 60 + (iRows - 1) * (iKeyH + iGap)
        mButtonCancel.SetBounds(iGap, iBottom, iWidth \ 2 - iGap, iKeyH)
        mButtonNext.SetBounds(iWidth \ 2 + iGap, iBottom, iWidth \ 2 - iGap, iKeyH)
    End Sub

    Private Sub pelritoSIPControl_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        LayoutKeys()
    End Sub

    Private Sub Key_eClicked(ByVal sFunction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String) Handles mButtonCancel.eClicked, mButtonNext.eClicked
        If sFunction = "CANCEL" Then
            RaiseEvent eSIPcomplete(False, _sField, lblValue.Text, False)
        ElseIf sFunction = "NEXT" Then
            RaiseEvent eSIPcomplete(True, _sField, lblValue.Text, True)
        ElseIf sFunction = "DEL" Then
            ' Del on an empty value does nothing.
            If lblValue.Text.Length > 0 Then lblValue.Text = lblValue.Text.Substring(0, lblValue.Text.Length - 1)
        ElseIf sFunction.StartsWith("ITEM:") Then
            lblValue.Text = sFunction.Substring(5)
            RaiseEvent eSIPcomplete(True, _sField, lblValue.Text, False)
        ElseIf sFunction.StartsWith("KEY:") AndAlso lblValue.Text.Length < _iMaxLen Then
            lblValue.Text &= sFunction.Substring(4)
            If lblValue.Text.Length = _iMaxLen Then RaiseEvent eSIPcomplete(True, _sField, lblValue.Text, False)
        End If
    End Sub
End Class
