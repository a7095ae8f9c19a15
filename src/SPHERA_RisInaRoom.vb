''' <summary>
''' Creates or changes a hold (TipoIR = "R", Camere_Riserva in Generico1.mdb) or an
''' out-of-service period (TipoIR = "I", Camere_Inagibili in Generico.mdb) for room CameraIR of
''' hotel HotelRif, from D1IR to the night before D2IR (both dd/mm/yyyy, D2IR being the day after
''' the last selected night). The row stores DataFine as the last night (yyyymmdd), because its
''' readers count that day in (CaricaSit: DataFine >= day; CtrlDispo3 and CtrlDispo31: DataFine >=
''' start). A period of the same kind that already starts on D1IR for the room is found the same
''' way the "Annulla" entry finds it; its text is shown, and OK replaces it.
''' </summary>
Public Class SPHERA_RisInaRoom
    Inherits System.Windows.Forms.Form

    Private LabelCamera As Label
    Private LabelPeriodo As Label
    Private LabelTesto As Label
    Private TextTesto As TextBox
    Private WithEvents ButtonOK As Button
    Private WithEvents ButtonAnnulla As Button

    ' Set each time the dialog is shown: True when a period of this kind already starts on D1IR.
    Private Esistente As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        LabelCamera = New Label
        LabelPeriodo = New Label
        LabelTesto = New Label
        TextTesto = New TextBox
        ButtonOK = New Button
        ButtonAnnulla = New Button

        Me.SuspendLayout()

        LabelCamera.AutoSize = False
        LabelCamera.Location = New Point(12, 12)
        LabelCamera.Size = New Size(360, 20)
        LabelCamera.Font = New Font(Me.Font, FontStyle.Bold)

        LabelPeriodo.AutoSize = False
        LabelPeriodo.Location = New Point(12, 36)
        LabelPeriodo.Size = New Size(360, 20)

        LabelTesto.AutoSize = False
        LabelTesto.Location = New Point(12, 64)
        LabelTesto.Size = New Size(360, 20)

        TextTesto.Location = New Point(12, 86)
        TextTesto.Size = New Size(360, 22)
        ' Jet text fields hold at most 255 characters.
        TextTesto.MaxLength = 255

        ButtonOK.Location = New Point(216, 122)
        ButtonOK.Size = New Size(75, 26)

        ButtonAnnulla.Location = New Point(297, 122)
        ButtonAnnulla.Size = New Size(75, 26)

        Me.ClientSize = New Size(384, 160)
        Me.Controls.Add(LabelCamera)
        Me.Controls.Add(LabelPeriodo)
        Me.Controls.Add(LabelTesto)
        Me.Controls.Add(TextTesto)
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

    ' Holds live in Generico1.mdb, out-of-service periods in Generico.mdb, as in the "Annulla"
    ' entry. The recordset holds the room's periods of that kind that start on D1 (yyyymmdd), as
    ' "Annulla" finds them by their start day alone.
    Private Function ApriPeriodi(ByRef db2 As DAO.Database, ByVal D1 As String) As DAO.Recordset
        Dim qd As DAO.QueryDef
        If TipoIR = "R" Then
            db2 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Generico1.mdb")
            qd = db2.CreateQueryDef("", "PARAMETERS pHotel Long, pCamera Text, pInizio Text; Select * from Camere_Riserva Where NumeroHotel = pHotel and NumeroCamera = pCamera and DataInizio = pInizio;")
        Else
            db2 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Generico.mdb")
            qd = db2.CreateQueryDef("", "PARAMETERS pHotel Long, pCamera Text, pInizio Text; Select * from Camere_Inagibili Where NumeroHotel = pHotel and NumeroCamera = pCamera and DataInizio = pInizio;")
        End If
        qd.Parameters("pHotel").Value = HotelRif
        qd.Parameters("pCamera").Value = CameraIR
        qd.Parameters("pInizio").Value = D1
        ApriPeriodi = qd.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenDynaset)
    End Function

    ' The default instance is reused, so the module fields are read and the controls reset every
    ' time the dialog is shown, not in the constructor.
    Private Sub SPHERA_RisInaRoom_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        Dim db2 As DAO.Database
        Dim rs As DAO.Recordset
        Dim D1 As String
        Dim UltimaNotte As String

        If Me.Visible = False Then Exit Sub

        D1 = Mid(D1IR, 7, 4) & Mid(D1IR, 4, 2) & Mid(D1IR, 1, 2)
        UltimaNotte = DateAdd("d", -1, D2IR)

        db2 = Nothing
        rs = ApriPeriodi(db2, D1)
        If rs.RecordCount > 0 Then
            Esistente = True
            TextTesto.Text = Trim(rs.Fields("Note").Value & "")
        Else
            Esistente = False
            TextTesto.Text = ""
        End If
        db2.Close()

        If TipoIR = "R" Then
            If Esistente Then Me.Text = TM("Modifica riserva") Else Me.Text = TM("Crea riserva")
            LabelTesto.Text = TM("Nome della riserva")
        Else
            If Esistente Then Me.Text = TM("Modifica inagibilità") Else Me.Text = TM("Inserisci inagibilità")
            LabelTesto.Text = TM("Note inagibilità")
        End If
        LabelCamera.Text = TM("Camera") & " " & CameraIR
        LabelPeriodo.Text = TM("Dal") & " " & D1IR & " " & TM("al") & " " & UltimaNotte & " (" & DateDiff("d", D1IR, D2IR) & " " & TM("notti") & ")"
        ButtonOK.Text = TM("OK")
        ButtonAnnulla.Text = TM("Annulla")

        TextTesto.SelectAll()
        TextTesto.Focus()
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Dim db2 As DAO.Database
        Dim rs As DAO.Recordset
        Dim Testo As String
        Dim D1, D2, UltimaNotte As String
        Dim VecchioD2 As String

        Testo = Trim(TextTesto.Text)
        If Testo = "" Then
            If TipoIR = "R" Then
                Synt.SpeakAsync(TM("Inserire il nome della riserva!"))
                MsgBox(TM("Inserire il nome della riserva!"), vbExclamation, Me.Text)
            Else
                Synt.SpeakAsync(TM("Inserire una nota per la camera inagibile!"))
                MsgBox(TM("Inserire una nota per la camera inagibile!"), vbExclamation, Me.Text)
            End If
            TextTesto.Focus()
            Exit Sub
        End If

        ' dd/mm/yyyy rebuilt as yyyymmdd by character position, as everywhere else. D2 is the day
        ' after the last night, the end form the availability routines take (they stop before it);
        ' UltimaNotte is the last night, which is what DataFine stores.
        UltimaNotte = DateAdd("d", -1, D2IR)
        D1 = Mid(D1IR, 7, 4) & Mid(D1IR, 4, 2) & Mid(D1IR, 1, 2)
        D2 = Mid(D2IR, 7, 4) & Mid(D2IR, 4, 2) & Mid(D2IR, 1, 2)
        UltimaNotte = Mid(UltimaNotte, 7, 4) & Mid(UltimaNotte, 4, 2) & Mid(UltimaNotte, 1, 2)

        ' A selection that gives no night at all (current cell not selected) is not written.
        If D2 <= D1 Then
            MsgBox(TM("Periodo non valido!"), vbExclamation, Me.Text)
            Exit Sub
        End If

        db2 = Nothing
        rs = ApriPeriodi(db2, D1)

        ' A period of this kind starting on D1IR is replaced: its own days are cleared first,
        ' exactly as "Annulla" clears them, then the new period is written.
        If rs.RecordCount > 0 Then
            VecchioD2 = Trim(rs.Fields("DataFine").Value & "")
            If Len(VecchioD2) <> 8 Or VecchioD2 < D1 Then VecchioD2 = D1
            ' The stored DataFine is the last night; the routines stop before their end day, so
            ' they get the day after it.
            VecchioD2 = Format(DateSerial(Mid(VecchioD2, 1, 4), Mid(VecchioD2, 5, 2), Mid(VecchioD2, 7, 2) + 1), "yyyyMMdd")
            rs.Delete()
            If TipoIR = "R" Then
                AggDispoMonR(CameraIR, D1, VecchioD2, " ", 0, HotelRif, 0)
            Else
                AggDispoMonI(CameraIR, D1, VecchioD2, 0, HotelRif)
                AggiornamentoDisponibilitàI(CameraIR, D1, VecchioD2, 0, HotelRif)
            End If
        End If

        rs.AddNew()
        rs.Fields("NumeroHotel").Value = HotelRif
        rs.Fields("NumeroCamera").Value = CameraIR
        rs.Fields("DataInizio").Value = D1
        rs.Fields("DataFine").Value = UltimaNotte
        rs.Fields("Note").Value = Testo
        rs.Update()
        db2.Close()

        ' The mirror of "Annulla": the same routines over the same range form, with 1 instead of
        ' 0. A hold only marks the monitor; an out-of-service room also leaves the free count.
        If TipoIR = "R" Then
            AggDispoMonR(CameraIR, D1, D2, Testo, 1, HotelRif, 0)
        Else
            AggDispoMonI(CameraIR, D1, D2, 1, HotelRif)
            AggiornamentoDisponibilitàI(CameraIR, D1, D2, 1, HotelRif)
        End If

        Me.Close()
    End Sub

    ' Cancel (or Esc, or the window's X) changes nothing.
    Private Sub ButtonAnnulla_Click(sender As Object, e As EventArgs) Handles ButtonAnnulla.Click
        Me.Close()
    End Sub

End Class
