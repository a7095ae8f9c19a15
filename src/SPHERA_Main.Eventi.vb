Partial Public Class SPHERA_Main
    Inherits System.Windows.Forms.Form

    Private Sub SPHERA_Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A new SHDATI gets its databases here, as the logo's right click makes them.
        CreazioneDatabase1("IMPOSTAZIONI/" & "SHMYSQL")
        CreazioneDatabase1("IMPOSTAZIONI/" & "MULTILINGUA")
        ' The calendars are laid out and coloured from the Colori rows, so a new SHDATI gets the
        ' plainest ones for every workstation: 30 days, the month, weekday, day and free-room rows,
        ' the room and type columns, a background for each kind of night.
        Dim DbColori As DAO.Database = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Colori.MDB")
        Dim RsColori As DAO.Recordset = DbColori.OpenRecordset("Colori", DAO.RecordsetTypeEnum.dbOpenDynaset)
        If RsColori.RecordCount = 0 Then
            For Each Voce In {"CALEN,NGIOR,30", "CALEN,VDMESE,1", "CALEN,VDGSTT,1", "CALEN,VDNGIO,1", "CAMER,VDNUM,1", "CAMER,VDTIP,1", "CAMER,NCAM,20", "GENER,VDISPO,1",
                              "CONFE,SFONDO,255,144,238,144", "OPZIO,SFONDO,255,255,255,128", "ATTES,SFONDO,255,255,200,120", "ALLOT,SFONDO,255,173,216,230",
                              "OCCUP,SFONDO,255,250,128,114", "PARTE,SFONDO,255,211,211,211", "INAGI,SFONDO,255,160,160,160"}
                Dim Parti() As String = Split(Voce & ",0,0,0", ",")
                RsColori.AddNew()
                RsColori.Fields("NumeroHotel").Value = 1
                RsColori.Fields("NTerminale").Value = 0
                RsColori.Fields("Codice").Value = 0
                RsColori.Fields("Tipo").Value = Parti(0)
                RsColori.Fields("Utente").Value = Parti(1)
                RsColori.Fields("A").Value = Val(Parti(2))
                RsColori.Fields("R").Value = Val(Parti(3))
                RsColori.Fields("G").Value = Val(Parti(4))
                RsColori.Fields("B").Value = Val(Parti(5))
                RsColori.Update()
            Next
        End If
        DbColori.Close()
        For i = 1 To 12
            GiorniMese(i) = Date.DaysInMonth(Now.Year, i)
        Next
        ListBox2.Items.AddRange(New String() {TM("Crea riserva"), TM("Inserisci inagibilità"), TM("Prenotazione veloce"), TM("Nuova prenotazione"), TM("Trasferisci singolo Ospite"), TM("Modifica"), TM("Annulla"), TM("Sposta"), TM("Inverti"), TM("Check-in"), TM("Pre Check-in"), TM("Check-in veloce"), TM("Accedi al conto")})
        TraduzioniTesto(Me)
        CaricaBooking(TipoBook, OrdineBook, DataRif, FiltroCam)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Risposta As String = InputBox(TM("Numero hotel"), TM("Cambia hotel"), HotelRif)
        If Val(Risposta) > 0 Then
            HotelRif = Val(Risposta)
            CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If DataGridView1.CurrentCell IsNot Nothing Then
            Dim Cella As Rectangle = DataGridView1.GetCellDisplayRectangle(DataGridView1.CurrentCell.ColumnIndex, DataGridView1.CurrentCell.RowIndex, False)
            MostraMenu(Cella.Right, Cella.Bottom)
        End If
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' Cancel (or an empty name) keeps the current user.
        Dim Risposta As String = InputBox(TM("Nome utente"), TM("Cambia utente"), Utente)
        If Risposta <> "" Then Utente = Risposta
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Shell("HCoreManager.exe", AppWinStyle.NormalFocus)
    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        Shell("HIMApp.exe", AppWinStyle.NormalFocus)
    End Sub

    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        Shell("APPLICAZIONI/HSTApp.exe", AppWinStyle.NormalFocus)
    End Sub

    Private Sub Button10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button10.Click
        Shell("APPLICAZIONI/HUTApp.exe", AppWinStyle.NormalFocus)
    End Sub

    Private Sub Label18_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label18.Click
        Shell("HCoreManager.exe", AppWinStyle.NormalFocus)
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        FlagViewBook = True
        CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)
    End Sub

    Private Sub Button22_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button22.Click
        FlagViewBook = False
        CaricaBookingT(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)
    End Sub

    Private Sub Button23_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button23.Click
        FlagViewBook = True
        CaricaGiornaliero()
    End Sub

    Private Sub DateTimePicker1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateTimePicker1.ValueChanged
        DataRif = Strings.Left(DateTimePicker1.Value.ToString, 10)
        If FlagViewBook Then
            CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)
        Else
            CaricaBookingT(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)
        End If
    End Sub

    ' The rebuild writes each booking and guest onto the rows it finds, so the rows it rebuilds, this
    ' hotel's from today's month on, go first; after it, the holds and out-of-service periods still
    ' running, which it does not read, are put back over their nights from that month on.
    Private Sub Button11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button11.Click
        Dim Db As DAO.Database
        Dim Qd As DAO.QueryDef
        Dim Rs As DAO.Recordset
        Dim Mese As String = Format(Now, "yyyyMM")
        Dim D1 As String, D2 As String

        Db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Disponibilita.mdb")
        For Each Sql As String In {"DELETE FROM Monitor WHERE NumeroHotel = pHotel and left(AMC,6) >= pMese", "DELETE FROM DisponibilitàTipi WHERE NumeroHotel = pHotel and left(AMT,6) >= pMese"}
            Qd = Db.CreateQueryDef("", "PARAMETERS pHotel Long, pMese Text; " & Sql)
            Qd.Parameters("pHotel").Value = HotelRif
            Qd.Parameters("pMese").Value = Mese
            Qd.Execute()
        Next
        Db.Close()

        RipristinoDisponibilita(Format(Now, "yyyyMMdd"))

        For Each Archivio As String In {"Generico1", "Generico"}
            Db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & Archivio & ".mdb")
            Qd = Db.CreateQueryDef("", If(Archivio = "Generico1", "PARAMETERS pHotel Long, pOggi Text; SELECT * FROM Camere_Riserva WHERE NumeroHotel = pHotel and DataFine >= pOggi", "PARAMETERS pHotel Long, pOggi Text; SELECT * FROM Camere_Inagibili WHERE NumeroHotel = pHotel and DataFine >= pOggi"))
            Qd.Parameters("pHotel").Value = HotelRif
            Qd.Parameters("pOggi").Value = Format(Now, "yyyyMMdd")
            Rs = Qd.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenDynaset)
            Rs.FindFirst("NumeroHotel > 0")
            Do While Rs.NoMatch = False
                ' DataFine is the last night; the routines stop before the day after it.
                D1 = Rs.Fields("DataInizio").Value
                If D1 < Mese & "01" Then D1 = Mese & "01"
                D2 = Rs.Fields("DataFine").Value
                D2 = Format(DateSerial(Mid(D2, 1, 4), Mid(D2, 5, 2), Mid(D2, 7, 2) + 1), "yyyyMMdd")
                If Archivio = "Generico1" Then
                    AggDispoMonR(Rs.Fields("NumeroCamera").Value, D1, D2, Rs.Fields("Note").Value & "", 1, HotelRif, 0)
                Else
                    AggDispoMonI(Rs.Fields("NumeroCamera").Value, D1, D2, 1, HotelRif)
                    AggiornamentoDisponibilitàI(Rs.Fields("NumeroCamera").Value, D1, D2, 1, HotelRif)
                End If
                Rs.FindNext("NumeroHotel > 0")
            Loop
            Db.Close()
        Next

        CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)
    End Sub

    Private Sub Button12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button12.Click
        If PrintDialog1.ShowDialog() = DialogResult.OK Then
            ' The page copies the screen: the window draws itself again where the dialog was, and
            ' DoEvents sends that drawing to the screen before the copy.
            Me.Refresh()
            Application.DoEvents()
            PrintDocument1.Print()
        End If
    End Sub

    ' The capture, scaled to fit within the page's margins.
    Private Sub PrintDocument1_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim Foto As Bitmap = CopiaAreaSchermo()
        Dim Scala As Single = Math.Min(e.MarginBounds.Width / Foto.Width, e.MarginBounds.Height / Foto.Height)
        e.Graphics.DrawImage(Foto, e.MarginBounds.Left, e.MarginBounds.Top, Foto.Width * Scala, Foto.Height * Scala)
        Foto.Dispose()
    End Sub

    Private Sub Button13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button13.Click
        LeggiHelp("SPHERA_Main")
    End Sub

    Private Sub Button14_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button14.Click
        BackupDatabase(InputBox(TM("Percorso del programma di backup"), TM("Backup")))
    End Sub

    ' The operations menu opens over the grid where the mouse is, for the current cell and the
    ' cells selected with the left button.
    Private Sub DataGridView1_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles DataGridView1.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right And DataGridView1.CurrentCell IsNot Nothing Then
            MostraMenu(e.X, e.Y)
        End If
    End Sub

    Private Sub MostraMenu(ByVal X As Integer, ByVal Y As Integer)
        ListBox2.Left = DataGridView1.Left + X
        ListBox2.Top = DataGridView1.Top + Y
        ' No entry is chosen: ListBox2_Click acts on ListBox2.Text, so a click that picks none
        ' does nothing instead of repeating the last entry.
        ListBox2.SelectedIndex = -1
        ListBox2.Visible = True
        ListBox2.BringToFront()
    End Sub

    Private Sub DataGridView1_CellMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles DataGridView1.CellMouseClick
        Dim NF As Integer
        If e.Button <> Windows.Forms.MouseButtons.Left Or e.RowIndex <= nrowcam Or e.ColumnIndex < 0 Then Exit Sub

        If FlagSposta Then
            ' Second click of "Sposta": the row clicked is the room the booking moves to.
            SpostaCamera(DataGridView1.Rows(e.RowIndex).Cells(0).Value.ToString.Trim)
            FlagSposta = False
            CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)
        ElseIf FlagInverti Then
            ' Second click of "Inverti": the stay clicked, all its nights in the row, is written as
            ' the second line of the book file, as the menu entry wrote the first.
            If Trim(TabBookingT(e.RowIndex, e.ColumnIndex)) = "" Then Exit Sub
            NottiDelSoggiorno(e.RowIndex, e.ColumnIndex)
            NF = FreeFile()
            FileOpen(NF, "Book" & Environ("PCLocal") & ".pss", OpenMode.Append)
            Print(NF, TabBooking(e.RowIndex, e.ColumnIndex) & ",")
            Select Case TabBookingT(e.RowIndex, e.ColumnIndex)
                Case "C", "P", "T"
                    Print(NF, "P" & ",")
                Case "O"
                    Print(NF, "O" & ",")
            End Select
            Print(NF, DataGridView1.Rows(e.RowIndex).Cells(0).Value.ToString.Trim & ",")
            Print(NF, D1IR & ",")
            Print(NF, D2IR & "," & vbCrLf)
            FileClose(NF)
            InvertiCamere()
            FlagInverti = False
            CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)
        ElseIf Not FlagViewBook And e.ColumnIndex >= start_col_calen Then
            ' Day situation of the type view: a status row passes its status, a room type row its
            ' type.
            Dim Riga As String = Trim(DataGridView1.Rows(e.RowIndex).Cells(1).Value & "")
            If Riga = "" Then Exit Sub
            D1IRDGV2 = DateAdd("d", e.ColumnIndex - start_col_calen - 1, DataRif)
            If Array.IndexOf(New String() {TM("Libere"), TM("Occupate"), TM("Confermate"), TM("Attesa caparra"), TM("Opzionate"), TM("Allotment")}, Riga) >= 0 Then
                Tipo1DGV2 = Riga
                Tipo2DGV2 = ""
            Else
                Tipo1DGV2 = ""
                Tipo2DGV2 = Riga
            End If
            MostraSit()
        End If
    End Sub

    ' D1IR and D2IR of the stay clicked: its first night and the day after its last, the cells
    ' of the clicked row that hold its booking code.
    Private Sub NottiDelSoggiorno(ByVal Riga As Integer, ByVal Colonna As Integer)
        Dim C1 As Integer = Colonna
        Dim C2 As Integer = Colonna
        Do While C1 > start_col_calen AndAlso TabBooking(Riga, C1 - 1) = TabBooking(Riga, Colonna)
            C1 = C1 - 1
        Loop
        Do While C2 < DataGridView1.ColumnCount - 1 AndAlso TabBooking(Riga, C2 + 1) = TabBooking(Riga, Colonna)
            C2 = C2 + 1
        Loop
        D1IR = DateAdd("d", C1 - start_col_calen - 1, DataRif)
        D2IR = DateAdd("d", C2 - start_col_calen, DataRif)
    End Sub

    Private Sub MostraSit()
        CaricaSit(D1IRDGV2, Tipo1DGV2, Tipo2DGV2)
        DataGridView2.Left = DataGridView1.Left
        DataGridView2.Width = DataGridView1.Width
        DataGridView2.Visible = True
        DataGridView2.BringToFront()
    End Sub

    Private Sub DataGridView2_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles DataGridView2.CellClick
        If e.RowIndex < 0 Or e.ColumnIndex < 0 Then Exit Sub
        Select Case DataGridView2.Rows(e.RowIndex).Cells(e.ColumnIndex).Value & ""
            Case TM("Esci")
                DataGridView2.Visible = False
            Case TM("Aggiorna")
                MostraSit()
        End Select
    End Sub

End Class
