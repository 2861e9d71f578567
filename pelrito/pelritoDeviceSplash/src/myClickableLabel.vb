''' <summary>
''' A user control around an inner label that raises eMyClick when the control is clicked, and also
''' when the label itself is clicked on PC; SetText copies the control's colours and font onto the
''' label.
''' </summary>
Public Class myClickableLabel
#Region " Special Click "
    Public Event eMyClick()
    Private Sub myLabel_Click()
        RaiseEvent eMyClick()
    End Sub
#End Region

    Public Sub New()
        InitializeComponent()

        ' The standard click event doesnt work on PC
        If pelritoUtils.isPC Then
            AddHandler lbl.Click, AddressOf myLabel_Click
        End If
    End Sub
    Public Sub UpdateColors()
        lbl.ForeColor = Me.ForeColor
        lbl.BackColor = Me.BackColor
        lbl.Font = Me.Font
    End Sub
    Public Sub SetText(ByVal sText As String)
        lbl.Text = sText
        ' Colour or font changes on the control reach the label only when UpdateColors runs, as
        ' here.
        UpdateColors()
    End Sub
    Public Function GetText() As String
        Return lbl.Text
    End Function

    Private Sub myClickableLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent eMyClick()
    End Sub

    Public Sub CentreText()
        lbl.TextAlign = ContentAlignment.TopCenter
    End Sub

    Private Sub lbl_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbl.ParentChanged

    End Sub
End Class
