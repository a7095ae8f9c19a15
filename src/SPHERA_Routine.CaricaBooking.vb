Partial Module SPHERA_Routine
    ''' <summary>
    ''' Rebuilds SPHERA_Main.DataGridView1 as a room-by-day booking calendar. The grid has optional
    ''' room columns and ngg day columns, the first of which is the day before DataRif. Header rows
    ''' sit above one row per room that passes FiltroCam, which is inserted as raw SQL into the
    ''' Where clause. The grid is then filled with occupancy from the Monitor table, and a free-room
    ''' count is added for each day. Row and column positions are left in the shared fields
    ''' start_col_calen, nrowcam, nreven1 to nreven3, nrmese, nrgstt, nrngg, nrnote and nrdispo, and
    ''' cell codes are left in TabBooking and TabBookingT.
    ''' </summary>
    Public Sub CaricaBooking(ByVal Tipo As Integer, ByVal Ordine As Integer, ByVal DataRif As String, ByVal FiltroCam As String)
        Dim DbColori As DAO.Database
        Dim RsColori As DAO.Recordset
        Dim RsColoriAux As DAO.Recordset
        Dim DbNumCam As DAO.Database
        Dim RsNumCam As DAO.Recordset
        Dim r As Integer
        Dim c As Integer
        Dim MaxColWidth As Integer
        Dim NCol As Integer
        Dim ncolel As Integer
        Dim Nriga As Integer
        Dim Altezzariga As Integer
        Dim NumRig As Integer
        Dim Giorno As Integer
        Dim dataall As String
        Dim dataoggi As String
        Dim LarghezzaGiorno As Integer
        Dim DbDisp As DAO.Database
        Dim Anno As Integer
        Dim Mese As Integer
        Dim NomeCli As String
        Dim NRoccu As Integer
        Dim RedCli As String
        Dim GreenCli As String
        Dim BlueCli As String
        Dim NumGioni As Integer, NumGionif As Integer
        Dim DataFoto As String
        Dim CodMon As String
        Dim TipoOcc As String
        Dim dbCliente As DAO.Database
        Dim RsCliente As DAO.Recordset
        Dim dbTipiCamere As DAO.Database
        Dim RsTipiCamere As DAO.Recordset
        Dim apposf As Boolean = False
        Dim apposftext As Boolean = False
        Dim flfont As Boolean = False
        Dim appostr As String
        Dim rowlav As Integer
        Dim ncolelleto As Integer
        Dim NLElleto As Integer

        Dim appocar As Boolean = False
        Dim appoltt As String

        ' Layout settings are looked up for this terminal (PCLocal) and fall back to the rows with
        ' NTerminale = 0 when the terminal has none.
        DbColori = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Colori.MDB")
        RsColori = DbColori.OpenRecordset("Select * From Colori Where NumeroHotel = 1")
        RsColori.FindFirst("NTerminale = " & PCLocal)
        If RsColori.NoMatch Then
            RsColori = DbColori.OpenRecordset("Select * From Colori Where NumeroHotel = 1 and NTerminale = 0")
            ' Two recordsets over the same rows keep separate current positions, so a FindFirst on
            ' one never moves the other during the nested lookups below.
            RsColoriAux = DbColori.OpenRecordset("Select * From Colori Where NumeroHotel = 1 and NTerminale = 0")
        Else
            RsColori = DbColori.OpenRecordset("Select * From Colori Where NumeroHotel = 1 and NTerminale = " & PCLocal)
            RsColoriAux = DbColori.OpenRecordset("Select * From Colori Where NumeroHotel = 1 and NTerminale = " & PCLocal)
        End If
        ' -1 marks a header row as not shown; every later write to these rows first checks for a
        ' value of 0 or more.
        nreven1 = -1
        nreven2 = -1
        nreven3 = -1
        nrmese = -1
        nrgstt = -1
        nrngg = -1
        nrdispo = -1
        nrnote = -1
        ' The layout rows are kept under hotel 1 (the recordsets above hold only those), whatever
        ' hotel the calendar shows.
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'GENER' and Utente = 'SFONDO'")
        If RsColori.NoMatch = False Then
            SPHERA_Main.DataGridView1.BackgroundColor = Color.FromArgb(Val(RsColori.Fields("A").Value), Val(RsColori.Fields("R").Value), Val(RsColori.Fields("G").Value), Val(RsColori.Fields("B").Value))
        End If
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'GENER' and Utente = 'IMAGE'")
        If RsColori.NoMatch = False Then
            If Trim(RsColori.Fields("Testo").Value) = "" Then

            Else

            End If
        End If
        ' Clearing the columns empties the grid, so each call rebuilds the layout from nothing.
        SPHERA_Main.DataGridView1.Columns.Clear()
        SPHERA_Main.DataGridView1.CellBorderStyle = DataGridViewCellBorderStyle.SingleVertical

        MaxColWidth = 0

        NCol = 0
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Andiamo a determinare i parametri comuni a tutti e tre i livelli
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'VDNUM'")
        ' Each optional room column is enabled when field A of its settings row is 1, and it is
        ' named after that row's Utente value. The room-filling loop writes number, type, beds and
        ' attributes at fixed offsets 0 to 3. Occupancy reads cell 0 as the room number, and the
        ' free count reads cell 1 as the type. The order of these four blocks must therefore stay
        ' as it is.
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value = 1 Then
                apposf = True
                appostr = RsColori.Fields("Utente").Value
                SPHERA_Main.DataGridView1.Columns.Add(appostr, appostr)
                SPHERA_Main.DataGridView1.Columns.Item(NCol).Width = 50
                ' MaxColWidth totals the fixed room columns, so that the day columns can share the
                ' width that is left.
                MaxColWidth = MaxColWidth + 50
                NCol = NCol + 1
            End If
        End If
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'VDTIP'")
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value = 1 Then
                apposftext = True

                appostr = RsColori.Fields("Utente").Value
                SPHERA_Main.DataGridView1.Columns.Add(appostr, appostr)
                SPHERA_Main.DataGridView1.Columns.Item(NCol).Width = 50
                MaxColWidth = MaxColWidth + 50
                NCol = NCol + 1
            End If
        End If
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'VDLTT'")
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value = 1 Then
                flfont = True
                appostr = RsColori.Fields("Utente").Value
                SPHERA_Main.DataGridView1.Columns.Add(appostr, appostr)
                SPHERA_Main.DataGridView1.Columns.Item(NCol).Width = 20
                MaxColWidth = MaxColWidth + 20
                NCol = NCol + 1
            End If
        End If

        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'VDCAR'")
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value = 1 Then
                appocar = True
                appostr = RsColori.Fields("Utente").Value
                SPHERA_Main.DataGridView1.Columns.Add(appostr, appostr)
                SPHERA_Main.DataGridView1.Columns.Item(NCol).Width = 90
                MaxColWidth = MaxColWidth + 90
                NCol = NCol + 1
            End If
        End If
        ' The day columns start right after the room columns. ncolelleto is the last room column,
        ' or -1 when none is enabled, and it bounds the room-column colouring loops.
        start_col_calen = NCol
        ncolelleto = NCol - 1

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Andiamo a settare il numero dei giorni da visualizzare
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'NGIOR'")
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value > 0 Then
                ngg = RsColori.Fields("A").Value
                ' Each day column gets an equal share of the remaining width, truncated by Int.
                ' For example, a grid 1000 wide with 210 used by room columns and 30 days gives
                ' Int(790 / 30) = 26. If NGIOR is missing or not above 0, ngg is left unchanged.
                LarghezzaGiorno = Int((SPHERA_Main.DataGridView1.Width - MaxColWidth) / RsColori.Fields("A").Value)
                For NLElleto = 1 To RsColori.Fields("A").Value
                    appostr = RsColori.Fields("Utente").Value & NLElleto
                    SPHERA_Main.DataGridView1.Columns.Add(appostr, appostr)
                    SPHERA_Main.DataGridView1.Columns.Item(NCol).Width = LarghezzaGiorno
                    NCol = NCol + 1
                Next
            End If
        End If
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Andiamo a settare il numero delle righe da visualizzare
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        Nriga = 0
        ' Event rows occupy the top three rows, one per Livello from 0 to 2. When the option is
        ' off, only level 0 keeps row 0.
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'VDEVEN'")
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value = 1 Then
                SPHERA_Main.DataGridView1.Rows.Add()
                SPHERA_Main.DataGridView1.Rows.Add()
                Nriga = Nriga + 2
                nreven1 = 0
                nreven2 = 1
                nreven3 = 2
            Else
                nreven1 = 0
                nreven2 = -1
                nreven3 = -1
            End If
        End If
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'VDMESE'")
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value = 1 Then
                SPHERA_Main.DataGridView1.Rows.Add()
                Nriga = Nriga + 1
                ' Each header index is taken after the count goes up, so it equals the number of
                ' rows added so far. With every option on, events use rows 0 to 2, month 3,
                ' weekday 4, day number 5, notes 6 and availability 7, and rooms start at nrowcam
                ' + 1 = 8.
                nrmese = Nriga
            End If
        End If
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'VDGSTT'")
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value = 1 Then
                SPHERA_Main.DataGridView1.Rows.Add()
                Nriga = Nriga + 1
                nrgstt = Nriga
            End If
        End If
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'VDNGIO'")
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value = 1 Then
                SPHERA_Main.DataGridView1.Rows.Add()
                Nriga = Nriga + 1
                nrngg = Nriga
            End If
        End If
        ' The notes row is always present, whatever the settings say.
        SPHERA_Main.DataGridView1.Rows.Add()
        Nriga = Nriga + 1
        nrnote = Nriga
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'GENER' and Utente = 'VDISPO'")
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value = 1 Then
                SPHERA_Main.DataGridView1.Rows.Add()
                Nriga = Nriga + 1
                nrdispo = Nriga
            End If
        End If
        ' nrowcam is the last header row; rows after it are rooms.
        nrowcam = Nriga
        RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'NCAM'")
        If RsColori.NoMatch = False Then
            If RsColori.Fields("A").Value > 0 Then
                ' Row height divides the grid height among NCAM rooms plus the header rows,
                ' truncated. For example, a height of 600 with NCAM 20 and 7 header rows gives
                ' Int(600 / 27) = 22.
                Altezzariga = Int(SPHERA_Main.DataGridView1.Height / (RsColori.Fields("A").Value + Nriga))
            End If
        End If
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Andiamo a compilare i numeri delle camere 
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        DbNumCam = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "NumeriCamere.MDB")
        ' The subquery reads TipiCamere from its own .mdb through the IN clause. Only rooms whose
        ' type has Tipologia C or A are kept, and this count must match the second query used to
        ' fill the rows.
        RsNumCam = DbNumCam.OpenRecordset("Select * From NumeriCamere Where " & FiltroCam & " and TipoCamera in (Select Sigla from TipiCamere in '" & Environ("SHDATI") & "TipiCamere.MDB' Where NumeroHotel = " & HotelRif & " and (Tipologia = 'C' or tipologia = 'A')) Order by NumeroCamera;")
        RsNumCam.FindFirst("NumeroHotel = " & HotelRif)
        NumRig = 0
        Do While RsNumCam.NoMatch = False
            NumRig = NumRig + 1
            RsNumCam.FindNext("NumeroHotel = " & HotelRif)
        Loop
        DbNumCam.Close()
        ' The extra row covers the offset described above. The last header index, nrowcam, takes
        ' the first row added here, so n rooms end up in rows nrowcam + 1 to nrowcam + n.
        NumRig = NumRig + 1
        If NumRig > 0 Then
            For r = 1 To NumRig
                SPHERA_Main.DataGridView1.Rows.Add()
                Nriga = Nriga + 1
            Next r
        End If
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' pulizia della prima cella (tolgo selez iniziale)
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        SPHERA_Main.DataGridView1.Rows(0).Cells(0).Selected = False
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' coloro tutto lo sfondo
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = 'GENER' and Utente = 'SFONDO'")
        ' The general background paints every cell and the two summary labels first. The blocks
        ' that follow overwrite parts of it, so they must run after this one.
        For rowlav = 0 To Nriga - 1 Step 1
            SPHERA_Main.DataGridView1.Rows(rowlav).Height = Altezzariga
            If RsColoriAux.NoMatch = False Then
                SPHERA_Main.Label11.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                SPHERA_Main.Label12.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                For ncolel = 0 To NCol - 1 Step 1
                    SPHERA_Main.DataGridView1.Rows(rowlav).Cells(ncolel).Style.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                Next
            End If
        Next
        RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'SFONDO'")
        ' Calendar colours apply only to header rows 0 to nrowcam and only in the day columns.
        If RsColoriAux.NoMatch = False Then
            For rowlav = 0 To nrowcam Step 1
                For ncolel = ncolelleto + 1 To NCol - 1 Step 1
                    SPHERA_Main.DataGridView1.Rows(rowlav).Cells(ncolel).Style.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                Next
            Next
        End If
        RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'TESTO'")
        If RsColoriAux.NoMatch = False Then
            For rowlav = 0 To nrowcam Step 1
                For ncolel = ncolelleto + 1 To NCol - 1 Step 1
                    SPHERA_Main.DataGridView1.Rows(rowlav).Cells(ncolel).Style.ForeColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                Next
            Next
        End If
        RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'FONT'")
        If RsColoriAux.NoMatch = False Then
            For rowlav = 0 To nrowcam Step 1
                For ncolel = ncolelleto + 1 To NCol - 1 Step 1
                    ' The font uses the settings row's Testo as the family name and field A as the
                    ' size.
                    SPHERA_Main.DataGridView1.Rows(rowlav).Cells(ncolel).Style.Font = New Font(RsColoriAux.Fields("Testo").Value.ToString, RsColoriAux.Fields("A").Value)
                Next
            Next
        End If
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' settaggio delle date 
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        dataall = DataRif
        ' The Date returned by DateAdd is stored as text, and later steps read it as dd/mm/yyyy
        ' (day in characters 1-2, month 4-5, year 7-10). This relies on the system short date
        ' format having that layout. The first day column shows the day before DataRif.
        dataall = DateAdd("d", -1, dataall)
        For Giorno = start_col_calen To ngg + (start_col_calen - 1)
            ' A month and year label goes on the first day column and on every column whose day is
            ' 01. That row is also made 1.5 times taller; with a row height of 22 it becomes 22 +
            ' 11 = 33.
            If Left(dataall, 2) = "01" Or Giorno = start_col_calen Then
                If nrmese >= 0 Then
                    SPHERA_Main.DataGridView1.Rows(nrmese).Cells(Giorno).Value = MonthName(CInt(Mid(dataall, 4, 2))) & " " & Mid(dataall, 7, 4)
                    SPHERA_Main.DataGridView1.Rows(nrmese).Cells(Giorno).Style.WrapMode = DataGridViewTriState.True
                    SPHERA_Main.DataGridView1.Rows(nrmese).Height = Altezzariga + Int(Altezzariga / 2)
                End If
            End If
            If nrngg >= 0 Then
                SPHERA_Main.DataGridView1.Rows(nrngg).Cells(Giorno).Value = Left(dataall, 2)
                SPHERA_Main.DataGridView1.Rows(nrngg).Cells(Giorno).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If

            If nrgstt >= 0 Then
                ' Weekday is counted from Sunday, so Monday is 2 and maps to name 1 of the system
                ' week. Sunday maps to name 7. This gives the right names when the system week
                ' starts on Monday.
                If Weekday(CDate(dataall), FirstDayOfWeek.Sunday) = vbSunday Then
                    SPHERA_Main.DataGridView1.Rows(nrgstt).Cells(Giorno).Value = WeekdayName(7, , FirstDayOfWeek.System)
                Else
                    SPHERA_Main.DataGridView1.Rows(nrgstt).Cells(Giorno).Value = WeekdayName(Weekday(CDate(dataall), FirstDayOfWeek.Sunday) - 1, , FirstDayOfWeek.System)
                End If
                ' Weekend colouring matches the Italian names "domenica" and "sabato", so it
                ' applies only when the culture produces those names.
                If SPHERA_Main.DataGridView1.Rows(nrgstt).Cells(Giorno).Value = "domenica" Then
                    RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'SFDOM'")
                    If RsColoriAux.NoMatch = False Then
                        ' Nriga is both the loop counter and its bound. The bound is fixed when
                        ' the loop starts, and on exit the counter is one past it, so Nriga
                        ' returns to its previous value whenever at least one room row exists.
                        For Nriga = nrowcam + 1 To Nriga - 1 Step 1
                            SPHERA_Main.DataGridView1.Rows(Nriga).Cells(Giorno).Style.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                        Next
                    End If
                End If
                If SPHERA_Main.DataGridView1.Rows(nrgstt).Cells(Giorno).Value = "sabato" Then
                    RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'SFSAB'")
                    If RsColoriAux.NoMatch = False Then
                        For Nriga = nrowcam + 1 To Nriga - 1 Step 1
                            SPHERA_Main.DataGridView1.Rows(Nriga).Cells(Giorno).Style.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                        Next
                    End If
                End If
                SPHERA_Main.DataGridView1.Rows(nrgstt).Cells(Giorno).Style.WrapMode = DataGridViewTriState.True
            End If
            ' Today's column is found by comparing with the first 10 characters of Now as text,
            ' which again assumes dd/mm/yyyy.
            If dataall = Left(Now.ToString, 10) Then
                RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'SFOGG'")
                If RsColoriAux.NoMatch = False Then
                    For Nriga = nrowcam + 1 To Nriga - 1 Step 1
                        SPHERA_Main.DataGridView1.Rows(Nriga).Cells(Giorno).Style.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                    Next

                End If
            End If
            dataall = DateAdd("d", 1, dataall)
        Next

        RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'SFONDO'")
        If RsColoriAux.NoMatch = False Then
            ' Room-column colours and fonts cover only the room rows, in columns 0 to ncolelleto.
            For Nriga = nrowcam + 1 To Nriga - 1 Step 1
                For ncolel = 0 To ncolelleto Step 1
                    SPHERA_Main.DataGridView1.Rows(Nriga).Cells(ncolel).Style.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                Next
            Next
        End If
        RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'TESTO'")
        If RsColoriAux.NoMatch = False Then
            For Nriga = nrowcam + 1 To Nriga - 1 Step 1
                For ncolel = 0 To ncolelleto Step 1
                    SPHERA_Main.DataGridView1.Rows(Nriga).Cells(ncolel).Style.ForeColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                Next
            Next
        End If
        RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'FONT'")
        If RsColoriAux.NoMatch = False Then
            For Nriga = nrowcam + 1 To Nriga - 1 Step 1
                For ncolel = 0 To ncolelleto Step 1
                    SPHERA_Main.DataGridView1.Rows(Nriga).Cells(ncolel).Style.Font = New Font(RsColoriAux.Fields("Testo").Value.ToString, RsColoriAux.Fields("A").Value)
                Next
            Next
        End If
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' settaggio stanze 
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        NLElleto = 0
        NumRig = nrowcam + 1
        DbNumCam = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "NumeriCamere.MDB")
        ' OrdineBook = 1 lists rooms by number; any other value groups them by type first. The
        ' filter matches the counting query, so the room count fits the rows added.
        If OrdineBook = 1 Then
            RsNumCam = DbNumCam.OpenRecordset("Select * From NumeriCamere Where " & FiltroCam & " and TipoCamera in (Select Sigla from TipiCamere in '" & Environ("SHDATI") & "TipiCamere.MDB' Where NumeroHotel = " & HotelRif & " and (Tipologia = 'C' or tipologia = 'A')) Order by NumeroCamera;")
        Else
            RsNumCam = DbNumCam.OpenRecordset("Select * From NumeriCamere Where " & FiltroCam & " and TipoCamera in (Select Sigla from TipiCamere in '" & Environ("SHDATI") & "TipiCamere.MDB' Where NumeroHotel = " & HotelRif & " and (Tipologia = 'C' or tipologia = 'A')) Order by TipoCamera,NumeroCamera;")
        End If
        RsNumCam.FindFirst("NumeroHotel = " & HotelRif)
        ' The row bound stops the loop at the last row that was added for rooms.
        Do While RsNumCam.NoMatch = False And NumRig <= Nriga - 1
            'PER OGNI TIPO DI CARATTERISTICA DELLA CAMERA
            If apposf = True Then
                ' Per-type colours come from settings rows whose Tipo is the room's type code.
                RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = '" & Trim(RsNumCam.Fields("TipoCamera").Value.ToString) & "' and Utente = 'SFONDO'")
                If RsColoriAux.NoMatch = False Then SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto).Style.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = '" & Trim(RsNumCam.Fields("TipoCamera").Value.ToString) & "' and Utente = 'TESTO'")
                If RsColoriAux.NoMatch = False Then SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto).Style.ForeColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto).Value = RsNumCam.Fields("NumeroCamera").Value
                SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto).Style.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            If apposftext = True Then
                RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = '" & Trim(RsNumCam.Fields("TipoCamera").Value.ToString) & "' and Utente = 'SFONDO'")
                If RsColoriAux.NoMatch = False Then
                    SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 1).Style.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                End If
                RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = '" & Trim(RsNumCam.Fields("TipoCamera").Value.ToString) & "' and Utente = 'TESTO'")
                If RsColoriAux.NoMatch = False Then
                    SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 1).Style.ForeColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                End If
                SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 1).Value = RsNumCam.Fields("TipoCamera").Value
            End If
            If flfont = True Then
                RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = '" & Trim(RsNumCam.Fields("TipoCamera").Value.ToString) & "' and Utente = 'SFONDO'")
                If RsColoriAux.NoMatch = False Then
                    SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 2).Style.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                End If
                RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = '" & Trim(RsNumCam.Fields("TipoCamera").Value.ToString) & "' and Utente = 'TESTO'")
                If RsColoriAux.NoMatch = False Then
                    SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 2).Style.ForeColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                End If
                SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 2).Value = RsNumCam.Fields("PostiLetto").Value
            End If
            If appocar = True Then
                RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = '" & Trim(RsNumCam.Fields("TipoCamera").Value.ToString) & "' and Utente = 'SFONDO'")
                If RsColoriAux.NoMatch = False Then
                    SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 3).Style.BackColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                End If
                RsColoriAux.FindFirst("NumeroHotel = 1 and Tipo = '" & Trim(RsNumCam.Fields("TipoCamera").Value.ToString) & "' and Utente = 'TESTO'")
                If RsColoriAux.NoMatch = False Then
                    SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 3).Style.ForeColor = Color.FromArgb(Val(RsColoriAux.Fields("A").Value), Val(RsColoriAux.Fields("R").Value), Val(RsColoriAux.Fields("G").Value), Val(RsColoriAux.Fields("B").Value))
                End If
                ' The attributes cell shows "TipoCamera1/Attributi" when both are filled,
                ' otherwise whichever one is present.
                If RsNumCam.Fields("TipoCamera1").Value.ToString.Trim > "" Then
                    If RsNumCam.Fields("Attributi").Value.ToString.Trim > "" Then
                        SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 3).Value = RsNumCam.Fields("TipoCamera1").Value & "/" & RsNumCam.Fields("Attributi").Value
                    Else
                        SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 3).Value = RsNumCam.Fields("TipoCamera1").Value
                    End If
                Else
                    SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NLElleto + 3).Value = RsNumCam.Fields("Attributi").Value
                End If
            End If

            NumRig = NumRig + 1
            RsNumCam.FindNext("NumeroHotel = " & HotelRif)

        Loop
        DbNumCam.Close()

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Settaggio delle manifestazioni 
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        dataall = DateAdd("d", -1, DataRif)
        ' Converted to yyyymmdd so that the text comparisons on Datarif follow date order. The
        ' window runs from the day before DataRif to DataRif + ngg.
        dataall = Mid(dataall, 7, 4) & Mid(dataall, 4, 2) & Mid(dataall, 1, 2)
        dataoggi = DateAdd("d", ngg, DataRif)
        dataoggi = Mid(dataoggi, 7, 4) & Mid(dataoggi, 4, 2) & Mid(dataoggi, 1, 2)
        For Giorno = 0 To SPHERA_Main.DataGridView1.ColumnCount - 1 - start_col_calen
            ' Every day cell of the notes row is reset to a space before the markers are placed.
            SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + Giorno).Value = " "
            SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + Giorno).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        Next
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Settaggio delle manifestazioni per giorno
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        DbDisp = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "AgendaGiorno.mdb")
        RsNumCam = DbDisp.OpenRecordset("Select * From AgendaGiorno Where NumeroHotel = " & HotelRif & " and Datarif >= '" & dataall & "' and Datarif <= '" & dataoggi & "' Order by DataRif;")
        RsNumCam.FindFirst("NumeroHotel = " & HotelRif)
        Do While RsNumCam.NoMatch = False
            dataall = RsNumCam.Fields("Datarif").Value.ToString
            dataall = Mid(dataall, 7, 2) & "/" & Mid(dataall, 5, 2) & "/" & Mid(dataall, 1, 4)
            ' Giorno counts days from DataRif, and the first day column is DataRif - 1, so the
            ' column is start_col_calen + Giorno + 1. An entry on DataRif lands in the second day
            ' column, and one on the day before lands in the first. Days past the last column are
            ' skipped.
            Giorno = DateDiff("d", DataRif, dataall, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            If start_col_calen + Giorno + 1 > SPHERA_Main.DataGridView1.ColumnCount - 1 Then
                GoTo exitpr0
            End If
            SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + Giorno + 1).Value = "X"
exitpr0:
            RsNumCam.FindNext("NumeroHotel = " & HotelRif)
        Loop
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Settaggio delle manifestazioni orarie
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        dataall = DateAdd("d", -1, DataRif)
        dataall = Mid(dataall, 7, 4) & Mid(dataall, 4, 2) & Mid(dataall, 1, 2)
        dataoggi = DateAdd("d", ngg, DataRif)
        dataoggi = Mid(dataoggi, 7, 4) & Mid(dataoggi, 4, 2) & Mid(dataoggi, 1, 2)

        RsNumCam = DbDisp.OpenRecordset("Select * From AgendaGiornoOraria Where NumeroHotel = " & HotelRif & " and Datarif >= '" & dataall & "' and Datarif <= '" & dataoggi & "' Order by DataRif;")
        RsNumCam.FindFirst("NumeroHotel = " & HotelRif)
        Do While RsNumCam.NoMatch = False
            dataall = RsNumCam.Fields("Datarif").Value.ToString
            dataall = Mid(dataall, 7, 2) & "/" & Mid(dataall, 5, 2) & "/" & Mid(dataall, 1, 4)
            Giorno = DateDiff("d", DataRif, dataall, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            ' Hourly entries add "!" to a day. The daily pass must run first, so that a day with
            ' both kinds becomes "X!".
            If start_col_calen + Giorno + 1 <= SPHERA_Main.DataGridView1.ColumnCount - 1 Then
                If SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + Giorno + 1).Value = "X" Then
                    SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + Giorno + 1).Value = "X!"
                Else
                    SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + Giorno + 1).Value = "!"
                End If
            End If
            RsNumCam.FindNext("NumeroHotel = " & HotelRif)
        Loop
        DbDisp.Close()
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Settaggio degli eventi
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        dataall = DateAdd("d", -1, DataRif)
        dataall = Mid(dataall, 7, 4) & Mid(dataall, 4, 2) & Mid(dataall, 1, 2)
        dataoggi = DateAdd("d", ngg, DataRif)
        dataoggi = Mid(dataoggi, 7, 4) & Mid(dataoggi, 4, 2) & Mid(dataoggi, 1, 2)

        DbDisp = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Manifestazioni.MDB")
        RsNumCam = DbDisp.OpenRecordset("Select * From Manifestazioni Where NumeroHotel = " & HotelRif & " and AMC >= '" & dataall & "' and AMC <= '" & dataoggi & "' Order by AMC;")
        RsNumCam.FindFirst("NumeroHotel = " & HotelRif)
        Do While RsNumCam.NoMatch = False
            ' A level-0 event whose Giorno + 4 passes the last column index has Giorno reset to
            ' ColumnCount - 5 before the usual bound check. Each level writes its description and
            ' colour into row 0, 1 or 2.
            If nreven1 >= 0 And RsNumCam.Fields("Livello").Value = 0 Then
                dataall = RsNumCam.Fields("AMC").Value.ToString
                dataall = Mid(dataall, 7, 2) & "/" & Mid(dataall, 5, 2) & "/" & Mid(dataall, 1, 4)
                Giorno = DateDiff("d", DataRif, dataall, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                If Giorno + 4 > SPHERA_Main.DataGridView1.ColumnCount - 1 Then
                    Giorno = SPHERA_Main.DataGridView1.ColumnCount - 5
                End If
                If start_col_calen + Giorno + 1 > SPHERA_Main.DataGridView1.ColumnCount - 1 Then
                Else
                    SPHERA_Main.DataGridView1.Rows(0).Cells(start_col_calen + Giorno + 1).Style.BackColor = Color.FromArgb(255, Val(RsNumCam.Fields("Rosso").Value), Val(RsNumCam.Fields("Verde").Value), Val(RsNumCam.Fields("Blu").Value))
                    SPHERA_Main.DataGridView1.Rows(0).Cells(start_col_calen + Giorno + 1).Value = RsNumCam.Fields("DescrEstesa").Value
                End If
            End If
            If nreven2 >= 0 And RsNumCam.Fields("Livello").Value = 1 Then
                dataall = RsNumCam.Fields("AMC").Value.ToString
                dataall = Mid(dataall, 7, 2) & "/" & Mid(dataall, 5, 2) & "/" & Mid(dataall, 1, 4)
                Giorno = DateDiff("d", DataRif, dataall, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                If start_col_calen + Giorno + 1 > SPHERA_Main.DataGridView1.ColumnCount - 1 Then
                Else
                    SPHERA_Main.DataGridView1.Rows(1).Cells(start_col_calen + Giorno + 1).Style.BackColor = Color.FromArgb(255, Val(RsNumCam.Fields("Rosso").Value), Val(RsNumCam.Fields("Verde").Value), Val(RsNumCam.Fields("Blu").Value))
                    SPHERA_Main.DataGridView1.Rows(1).Cells(start_col_calen + Giorno + 1).Value = RsNumCam.Fields("DescrEstesa").Value
                End If
            End If
            If nreven3 >= 0 And RsNumCam.Fields("Livello").Value = 2 Then
                dataall = RsNumCam.Fields("AMC").Value.ToString
                dataall = Mid(dataall, 7, 2) & "/" & Mid(dataall, 5, 2) & "/" & Mid(dataall, 1, 4)
                Giorno = DateDiff("d", DataRif, dataall, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                If start_col_calen + Giorno + 1 > SPHERA_Main.DataGridView1.ColumnCount - 1 Then
                Else
                    SPHERA_Main.DataGridView1.Rows(2).Cells(start_col_calen + Giorno + 1).Style.BackColor = Color.FromArgb(255, Val(RsNumCam.Fields("Rosso").Value), Val(RsNumCam.Fields("Verde").Value), Val(RsNumCam.Fields("Blu").Value))
                    SPHERA_Main.DataGridView1.Rows(2).Cells(start_col_calen + Giorno + 1).Value = RsNumCam.Fields("DescrEstesa").Value
                End If
            End If
            RsNumCam.FindNext("NumeroHotel = " & HotelRif)
        Loop
        DbDisp.Close()
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Blocco le prime righe
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        For Giorno = 0 To nrowcam
            ' Freezing the header rows keeps them in view while the room rows scroll.
            SPHERA_Main.DataGridView1.Rows(Giorno).Frozen = True
        Next
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Settaggio delle occupazioni
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        dataall = DateAdd("d", -1, DataRif)
        dataall = Mid(dataall, 7, 4) & Mid(dataall, 4, 2) & Mid(dataall, 1, 2)
        dataoggi = DateAdd("d", ngg, DataRif)
        dataoggi = Mid(dataoggi, 7, 4) & Mid(dataoggi, 4, 2) & Mid(dataoggi, 1, 2)
        ' The shared booking code and use tables are cleared over indexes 0 to 300 by 0 to 200.
        ' Both tables are filled below by grid row and column.
        For r = 0 To 300 Step 1
            For c = 0 To 200 Step 1
                TabBooking(r, c) = ""
                TabBookingT(r, c) = ""
            Next
        Next
        DbDisp = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Disponibilita.MDB")
        ' Monitor rows are keyed by AMC, which is yyyymm followed by the room number. Only the
        ' months from the window's first to its last are loaded.
        RsNumCam = DbDisp.OpenRecordset("Select * From Monitor Where NumeroHotel = " & HotelRif & " and left(AMC,6) >= '" & Left(dataall, 6) & "' and left(AMC,6) <= '" & Left(dataoggi, 6) & "' Order by AMC;")
        For NumRig = nrowcam + 1 To Nriga - 1 Step 1
            ' The room number is read back from cell 0, the VDNUM column.
            appoltt = SPHERA_Main.DataGridView1.Rows(NumRig).Cells(0).Value.ToString.Trim
            ' Matching both the length and the ending stops a room from taking another room's
            ' rows. Room "12" needs an AMC of length 8 ending in "12", so "yyyymm112", which has
            ' length 9, is excluded.
            RsNumCam.FindFirst("NumeroHotel = " & HotelRif & " and len(AMC) = " & (6 + Len(appoltt)) & " and right(AMC," & Len(appoltt) & ")='" & appoltt & "'")
            Do While RsNumCam.NoMatch = False
                ' These fields hold one fixed slot per day. Cliente, Red, Green and Blue use 3
                ' characters, Codice uses 5 and Uso uses 1. Day 3 of Cliente is characters 7-9,
                ' and day 3 of Codice is characters 11-15.
                NomeCli = RsNumCam.Fields("Cliente").Value
                CodMon = RsNumCam.Fields("Codice").Value
                TipoOcc = RsNumCam.Fields("Uso").Value
                RedCli = RsNumCam.Fields("Red").Value
                GreenCli = RsNumCam.Fields("Green").Value
                BlueCli = RsNumCam.Fields("Blue").Value
                If NomeCli.Trim > "" Then

                    Anno = Val(Mid(RsNumCam.Fields("AMC").Value.ToString.Trim, 1, 4))
                    Mese = Val(Mid(RsNumCam.Fields("AMC").Value.ToString.Trim, 5, 2))
                    NumGionif = DateTime.DaysInMonth(Anno, Mese)
                    For NumGioni = 1 To NumGionif Step 1
                        ' A day with a blank client slot is left as it is, so it later counts as
                        ' free.
                        If Mid(NomeCli, 3 * (NumGioni - 1) + 1, 3).Trim > "" Then
                            DataFoto = Format(NumGioni, "00") & "/" & Mid(RsNumCam.Fields("AMC").Value.ToString.Trim, 5, 2) & "/" & Mid(RsNumCam.Fields("AMC").Value.ToString.Trim, 1, 4)
                            NRoccu = DateDiff("d", DataRif, DataFoto, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                            ' The day is kept only if it falls within the day columns. With
                            ' start_col_calen 4 and 34 columns, offsets -1 to 28 map to columns 4
                            ' to 33.
                            If NRoccu >= -1 And NRoccu <= NCol - start_col_calen - 2 Then
                                RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'GENER' and Utente = 'FONT'")
                                If RsColori.NoMatch = False Then
                                    SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NRoccu + start_col_calen + 1).Style.Alignment = DataGridViewContentAlignment.BottomLeft
                                    SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NRoccu + start_col_calen + 1).Style.Font = New Font(RsColori.Fields("Testo").Value.ToString, RsColori.Fields("A").Value)
                                End If
                                ' TabBooking keeps each cell's booking code and TabBookingT its
                                ' use character, indexed like the grid.
                                TabBooking(NumRig, NRoccu + start_col_calen + 1) = Mid(CodMon, 5 * (NumGioni - 1) + 1, 5)
                                TabBookingT(NumRig, NRoccu + start_col_calen + 1) = Mid(TipoOcc, 1 * (NumGioni - 1) + 1, 1)
                                SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NRoccu + start_col_calen + 1).Style.BackColor = Color.FromArgb(255, Val(Mid(RedCli, 3 * (NumGioni - 1) + 1, 3)), Val(Mid(GreenCli, 3 * (NumGioni - 1) + 1, 3)), Val(Mid(BlueCli, 3 * (NumGioni - 1) + 1, 3)))
                                SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NRoccu + start_col_calen + 1).Value = Mid(NomeCli, 3 * (NumGioni - 1) + 1, 3)
                                If NRoccu + start_col_calen + 1 > 0 Then
                                    ' A cell whose code differs from the cell on its left gets ">"
                                    ' to mark the first day of a stay. The first day column
                                    ' compares with a room column, whose code was cleared to "",
                                    ' so an occupied first day column is always marked.
                                    If TabBooking(NumRig, NRoccu + start_col_calen + 1) <> TabBooking(NumRig, NRoccu + start_col_calen) Then
                                        SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NRoccu + start_col_calen + 1).Value = ">" & Mid(NomeCli, 3 * (NumGioni - 1) + 1, 3)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                RsNumCam.FindNext("NumeroHotel = " & HotelRif & " and len(AMC) = " & (6 + Len(appoltt)) & " and right(AMC," & Len(appoltt) & ")='" & appoltt & "'")
            Loop
        Next
        DbDisp.Close()
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Andiamo a determinare il numero dei clienti come collettivi
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        dbCliente = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.MDB")
        ' The sum of NumeroHotel over guests not yet departed, divided by HotelRif, gives the row
        ' count; with HotelRif 2 and 15 guests, 30 / 2 = 15. With no guests, SUM gives Null, the
        ' criterion finds no match and TotPax becomes 0.
        RsCliente = dbCliente.OpenRecordset("Select sum(NumeroHotel) as Qnt From Scheda_Cliente Where NumeroHotel = " & HotelRif & " and Partito = 'N'")
        RsCliente.FindFirst("Qnt >= 0")
        If RsCliente.NoMatch = False Then
            TotPax = RsCliente.Fields("Qnt").Value / HotelRif
        Else
            TotPax = 0
        End If
        dbCliente.Close()
        ' TotCam is reset, and counted below, only when DataRif is today; otherwise it keeps the
        ' value it already had.
        If DataRif = Left(Now.ToString, 10) Then
            TotCam = 0
        End If
        dbTipiCamere = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "TipiCamere.MDB")
        RsTipiCamere = dbTipiCamere.OpenRecordset("Select * From TipiCamere Where NumeroHotel = " & HotelRif)
        ' NCol is reused here as the day-column counter.
        For NCol = start_col_calen To start_col_calen + ngg - 1 Step 1
            NRoccu = 0
            For NumRig = nrowcam + 1 To Nriga - 1 Step 1
                ' Only rooms whose type cell gives "C" through TipoCamera take part in the counts.
                If TipoCamera(SPHERA_Main.DataGridView1.Rows(NumRig).Cells(1).Value.ToString.Trim, RsTipiCamere) = "C" Then
                    ' A day cell with no text counts as free.
                    If SPHERA_Main.DataGridView1.Rows(NumRig).Cells(NCol).Value = "" Then
                        NRoccu = NRoccu + 1
                    Else
                        If DataRif = Left(Now.ToString, 10) Then
                            ' A column's date is DataRif + (column - start_col_calen - 1), so only
                            ' today's column adds its occupied rooms to TotCam.
                            If Left(DateAdd("d", NCol - start_col_calen - 1, DataRif).ToString, 10) = Left(Now.ToString, 10) Then
                                TotCam = TotCam + 1
                            End If
                        End If
                    End If
                End If
            Next
            If nrdispo >= 0 Then
                RsColori.FindFirst("NumeroHotel = 1 and Tipo = 'GENER' and Utente = 'SFMIN'")
                If RsColori.NoMatch = False Then SPHERA_Main.DataGridView1.Rows(nrdispo).Cells(NCol).Style.BackColor = Color.FromArgb(Val(RsColori.Fields("A").Value), Val(RsColori.Fields("R").Value), Val(RsColori.Fields("G").Value), Val(RsColori.Fields("B").Value))
                SPHERA_Main.DataGridView1.Rows(nrdispo).Cells(NCol).Style.Alignment = DataGridViewContentAlignment.BottomCenter
                ' The free-room count for the day is written into the availability row, on the
                ' SFMIN colour when one is set.
                SPHERA_Main.DataGridView1.Rows(nrdispo).Cells(NCol).Value = NRoccu
            End If

            NRoccu = 0
        Next
        DbColori.Close()
        dbTipiCamere.Close()
        ' Label texts go through TM, so they follow the language in SHLingua.
        SPHERA_Main.Label11.Text = TM("Camere : ") & TotCam
        SPHERA_Main.Label12.Text = TM("Persone : ") & TotPax
        SPHERA_Main.DataGridView1.Visible = True
    End Sub

End Module
