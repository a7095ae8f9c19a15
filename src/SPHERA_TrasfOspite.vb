''' <summary>
''' Moves one in-house guest of room CameraIR (the guests present on day D1IR, dd/mm/yyyy) to
''' another room of hotel HotelRif. The guest's Scheda_Cliente row takes the new NumeroCamera and
''' the room plan follows through AggDispoMonO.
''' </summary>
Public Class SPHERA_TrasfOspite
    Inherits System.Windows.Forms.Form

    Private LabelCamera As Label
    Private LabelOspiti As Label
    Private ListOspiti As ListBox
    Private LabelNuovaCamera As Label
    Private TextNuovaCamera As TextBox
    Private WithEvents ButtonOK As Button
    Private WithEvents ButtonAnnulla As Button

    ' NumeroProgressivo of each ListOspiti line, in the same order.
    Private Progressivi As New List(Of Integer)

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        LabelCamera = New Label
        LabelOspiti = New Label
        ListOspiti = New ListBox
        LabelNuovaCamera = New Label
        TextNuovaCamera = New TextBox
        ButtonOK = New Button
        ButtonAnnulla = New Button

        Me.SuspendLayout()

        LabelCamera.AutoSize = False
        LabelCamera.Location = New Point(12, 12)
        LabelCamera.Size = New Size(360, 20)
        LabelCamera.Font = New Font(Me.Font, FontStyle.Bold)

        LabelOspiti.AutoSize = False
        LabelOspiti.Location = New Point(12, 38)
        LabelOspiti.Size = New Size(360, 20)

        ListOspiti.Location = New Point(12, 60)
        ListOspiti.Size = New Size(360, 108)
        ListOspiti.IntegralHeight = False

        LabelNuovaCamera.AutoSize = False
        LabelNuovaCamera.Location = New Point(12, 180)
        LabelNuovaCamera.Size = New Size(200, 20)

        TextNuovaCamera.Location = New Point(218, 177)
        TextNuovaCamera.Size = New Size(154, 22)

        ButtonOK.Location = New Point(216, 214)
        ButtonOK.Size = New Size(75, 26)

        ButtonAnnulla.Location = New Point(297, 214)
        ButtonAnnulla.Size = New Size(75, 26)

        Me.ClientSize = New Size(384, 252)
        Me.Controls.Add(LabelCamera)
        Me.Controls.Add(LabelOspiti)
        Me.Controls.Add(ListOspiti)
        Me.Controls.Add(LabelNuovaCamera)
        Me.Controls.Add(TextNuovaCamera)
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

    ' The default instance is reused, so the module fields are read and the list rebuilt every
    ' time the dialog is shown.
    Private Sub SPHERA_TrasfOspite_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible = False Then Exit Sub

        Me.Text = TM("Trasferisci singolo Ospite")
        LabelCamera.Text = TM("Camera") & " " & CameraIR & " - " & D1IR
        LabelNuovaCamera.Text = TM("Trasferisci nella camera")
        ButtonOK.Text = TM("OK")
        ButtonAnnulla.Text = TM("Annulla")
        TextNuovaCamera.Text = ""

        CaricaOspiti()

        If ListOspiti.Items.Count > 0 Then
            TextNuovaCamera.Focus()
        End If
    End Sub

    ' Guests still in house (Partito = 'N') in CameraIR on day D1IR: arrived on or before it and
    ' leaving after it, the same day window CaricaSit uses.
    Private Sub CaricaOspiti()
        Dim db2 As DAO.Database
        Dim rs As DAO.Recordset

        ListOspiti.Items.Clear()
        Progressivi.Clear()

        db2 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
        rs = OspitiInCamera(db2, 0)
        rs.FindFirst("NumeroProgressivo > 0")
        Do While rs.NoMatch = False
            Progressivi.Add(CInt(rs.Fields("NumeroProgressivo").Value))
            ListOspiti.Items.Add(rs.Fields("NumeroProgressivo").Value & " - " & Trim(rs.Fields("NomeCliente").Value & ""))
            rs.FindNext("NumeroProgressivo > 0")
        Loop
        db2.Close()

        If ListOspiti.Items.Count = 0 Then
            LabelOspiti.Text = TM("Nessun ospite presente in camera")
        Else
            LabelOspiti.Text = TM("Ospite da trasferire")
            ' With a single guest there is nothing to choose.
            If ListOspiti.Items.Count = 1 Then ListOspiti.SelectedIndex = 0
        End If
    End Sub

    ' The guests of CaricaOspiti but the one whose NumeroProgressivo is Escluso.
    Private Function OspitiInCamera(ByVal db2 As DAO.Database, ByVal Escluso As Integer) As DAO.Recordset
        Dim qd As DAO.QueryDef
        qd = db2.CreateQueryDef("", "PARAMETERS pHotel Long, pCamera Text, pGiorno Text, pEscluso Long; Select * from Scheda_Cliente Where NumeroHotel = pHotel and NumeroCamera = pCamera and Partito = 'N' and DataArrivo <= pGiorno and DataPartenza > pGiorno and NumeroProgressivo <> pEscluso Order by NumeroProgressivo")
        qd.Parameters("pHotel").Value = HotelRif
        qd.Parameters("pCamera").Value = CameraIR
        qd.Parameters("pGiorno").Value = Mid(D1IR, 7, 4) & Mid(D1IR, 4, 2) & Mid(D1IR, 1, 2)
        qd.Parameters("pEscluso").Value = Escluso
        OspitiInCamera = qd.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenDynaset)
    End Function

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Dim db2 As DAO.Database
        Dim qd As DAO.QueryDef
        Dim rs, rs2 As DAO.Recordset
        Dim NuovaCamera As String
        Dim Progr, Altro As Integer
        Dim Trovata, AltriOspiti As Boolean

        If ListOspiti.SelectedIndex < 0 Then
            Synt.SpeakAsync(TM("Selezionare un ospite da trasferire!"))
            MsgBox(TM("Selezionare un ospite da trasferire!"), vbExclamation, Me.Text)
            Exit Sub
        End If
        Progr = Progressivi(ListOspiti.SelectedIndex)

        ' The destination must be one of the hotel's rooms; its stored spelling is kept.
        NuovaCamera = Trim(TextNuovaCamera.Text)
        Trovata = False
        If NuovaCamera <> "" Then
            db2 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
            qd = db2.CreateQueryDef("", "PARAMETERS pHotel Long, pCamera Text; Select * from NumeriCamere Where NumeroHotel = pHotel and NumeroCamera = pCamera")
            qd.Parameters("pHotel").Value = HotelRif
            qd.Parameters("pCamera").Value = NuovaCamera
            rs = qd.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenDynaset)
            If rs.RecordCount > 0 Then
                Trovata = True
                NuovaCamera = Trim(rs.Fields("NumeroCamera").Value & "")
            End If
            db2.Close()
        End If
        If Trovata = False Then
            Synt.SpeakAsync(TM("Camera inesistente!"))
            MsgBox(TM("Camera inesistente!"), vbExclamation, Me.Text)
            TextNuovaCamera.Focus()
            TextNuovaCamera.SelectAll()
            Exit Sub
        End If
        If UCase(NuovaCamera) = UCase(Trim(CameraIR)) Then
            MsgBox(TM("Ospite già presente nella camera indicata!"), vbExclamation, Me.Text)
            TextNuovaCamera.Focus()
            TextNuovaCamera.SelectAll()
            Exit Sub
        End If

        db2 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
        qd = db2.CreateQueryDef("", "PARAMETERS pHotel Long, pProgr Long; Select * from Scheda_Cliente Where NumeroHotel = pHotel and NumeroProgressivo = pProgr")
        qd.Parameters("pHotel").Value = HotelRif
        qd.Parameters("pProgr").Value = Progr
        rs = qd.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenDynaset)
        If rs.RecordCount = 0 Then
            db2.Close()
            MsgBox(TM("Ospite non trovato!"), vbExclamation, Me.Text)
            CaricaOspiti()
            Exit Sub
        End If

        ' Another guest still in the old room on the same day keeps it occupied.
        rs2 = OspitiInCamera(db2, Progr)
        AltriOspiti = (rs2.RecordCount > 0)
        If AltriOspiti Then Altro = rs2.Fields("NumeroProgressivo").Value

        ' AggDispoMonO reads the guest's row (room and stay) itself, so the old room is released
        ' before the row changes: FlagCA 2 blanks the monitor days and gives the room back to the
        ' free count of its type.
        AggDispoMonO("O", Progr, 2)

        rs.Edit()
        rs.Fields("NumeroCamera").Value = NuovaCamera
        rs.Update()
        db2.Close()

        ' FlagCA 1, after the change, writes the guest into the new room and takes it from the
        ' free count of its type.
        AggDispoMonO("O", Progr, 1)
        ' A guest who stays takes the old room back and shows on its nights.
        If AltriOspiti Then AggDispoMonO("O", Altro, 1)

        Me.Close()
    End Sub

    ' Cancel (or Esc, or the window's X) changes nothing.
    Private Sub ButtonAnnulla_Click(sender As Object, e As EventArgs) Handles ButtonAnnulla.Click
        Me.Close()
    End Sub

End Class
