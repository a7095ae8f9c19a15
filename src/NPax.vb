''' <summary>
''' Asks how many persons the quick check-in ("Check-in veloce" in ListBox2_Click) creates. OK
''' leaves the number in NPaxCV; Cancel, Esc or the window's X set NPaxCV to 0, so the caller
''' runs no check-in.
''' </summary>
Public Class NPax
    Inherits System.Windows.Forms.Form

    Private LabelPax As Label
    Private NumeroPax As NumericUpDown
    Private WithEvents ButtonOK As Button
    Private WithEvents ButtonAnnulla As Button

    ' True only when the dialog is closed through OK; any other way of closing it counts as
    ' Cancel.
    Private Confermato As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        LabelPax = New Label
        NumeroPax = New NumericUpDown
        ButtonOK = New Button
        ButtonAnnulla = New Button

        Me.SuspendLayout()

        LabelPax.AutoSize = False
        LabelPax.Location = New Point(12, 15)
        LabelPax.Size = New Size(150, 20)

        ' CheckInVeloce writes one guest record per person, so at least one is asked.
        NumeroPax.Location = New Point(168, 12)
        NumeroPax.Size = New Size(60, 22)
        NumeroPax.Minimum = 1
        NumeroPax.Maximum = 99
        NumeroPax.Value = 1

        ButtonOK.Location = New Point(72, 50)
        ButtonOK.Size = New Size(75, 26)

        ButtonAnnulla.Location = New Point(153, 50)
        ButtonAnnulla.Size = New Size(75, 26)

        Me.ClientSize = New Size(240, 88)
        Me.Controls.Add(LabelPax)
        Me.Controls.Add(NumeroPax)
        Me.Controls.Add(ButtonOK)
        Me.Controls.Add(ButtonAnnulla)
        Me.AcceptButton = ButtonOK
        Me.CancelButton = ButtonAnnulla
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent

        Me.ResumeLayout(False)
    End Sub

    ' The default instance is reused between calls, so the captions and the number are set again
    ' every time the dialog is shown.
    Private Sub NPax_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible = False Then Exit Sub

        Confermato = False

        Me.Text = TM("Check-in veloce")
        LabelPax.Text = TM("Numero persone")
        ButtonOK.Text = TM("OK")
        ButtonAnnulla.Text = TM("Annulla")

        ' The caller sets NPaxCV to 1 before opening the dialog; a value outside the range falls
        ' back to 1.
        If NPaxCV >= NumeroPax.Minimum And NPaxCV <= NumeroPax.Maximum Then
            NumeroPax.Value = NPaxCV
        Else
            NumeroPax.Value = 1
        End If
        NumeroPax.Select(0, Len(NumeroPax.Value.ToString))
        NumeroPax.Focus()
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        ' Reading Value also takes a number typed but not yet confirmed with the arrows.
        NPaxCV = CInt(NumeroPax.Value)
        Confermato = True
        Me.Close()
    End Sub

    Private Sub ButtonAnnulla_Click(sender As Object, e As EventArgs) Handles ButtonAnnulla.Click
        NPaxCV = 0
        Me.Close()
    End Sub

    ' Closing with the X (or any way other than OK) leaves NPaxCV at 0, so no check-in runs.
    Private Sub NPax_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Confermato = False Then
            NPaxCV = 0
        End If
    End Sub

End Class
