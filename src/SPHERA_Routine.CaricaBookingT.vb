' Builds in SPHERA_Main.DataGridView1 the room-availability calendar of hotel HotelRif: two label
' columns, one column per day from the day before DataRif, a header block of event, date and note
' rows, then room-type rows and six total rows. Layout, colours and fonts come from Colori.MDB
' rows of terminal PCLocal, or of terminal 0 when it has none. Header cells are filled from the
' agenda and event databases. Room cells start at TipiCamere quantities, are overwritten per day
' from DisponibilitàTipi, and are summed into group and total rows. Later steps find rows through
' outside fields such as nrowcam and start_col_calen and through label text, so the steps depend
' on this order.
Partial Module SPHERA_Routine

    ''' <summary>
    ''' DataRif is read as dd/mm/yyyy text: the code slices it with Left and Mid, and it expects
    ''' DateAdd results assigned to strings to come out in the same layout. FiltroCam is spliced
    ''' unchanged into the WHERE clauses of the room-type queries, so it must be a valid condition
    ''' in DAO SQL.
    ''' </summary>
    Sub CaricaBookingT(ByVal Tipo As Integer, ByVal Ordine As Integer, ByVal DataRif As String, ByVal FiltroCam As String)
        Dim DbProp As DAO.Database
        Dim RsTemp1 As DAO.Recordset
        Dim DbAnag As DAO.Database
        Dim RsAnag As DAO.Recordset
        Dim RsProp As DAO.Recordset
        Dim i As Integer
        Dim j As Integer
        Dim LarghezzaGiorno As Integer
        Dim col As Integer
        Dim AltezzaRiga As Integer
        Dim DataDa As String

        Dim i2 As Integer
        Dim DataRifA As String
        Dim DataRifRif As String
        Dim DataRifTom As String
        Dim jd As Integer
        Dim NG As Integer
        Dim flag_macro As Boolean = False
        Dim ColRifTom As Boolean = False
        Dim CellValue As String
        Dim numcam_tipo As Integer
        Dim FgManifestazioni As Boolean = False
        Dim FgDisponibilita As Boolean = False

        ' Colori.MDB holds layout and colour rows keyed by Tipo and Utente. A colour row stores
        ' alpha, red, green and blue in fields A, R, G and B. A font row stores the family name in
        ' Testo and the size in A. A layout row stores its setting in A.
        DbProp = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "Colori.MDB")
        RsTemp1 = DbProp.OpenRecordset("Select * From Colori Where NumeroHotel = 1", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' The first recordset is not filtered by terminal and only tells whether terminal PCLocal
        ' has rows of its own. Both recordsets are then reopened for that terminal, or for
        ' terminal 0 when it has none. RsTemp1 serves the layout lookups and RsProp the colour
        ' lookups.
        RsTemp1.FindFirst("NTerminale = " & PCLocal)
        If RsTemp1.NoMatch Then
            RsTemp1 = DbProp.OpenRecordset("Select * From Colori Where NumeroHotel = 1 and NTerminale = 0", DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsProp = DbProp.OpenRecordset("Select * From Colori Where NumeroHotel = 1 and NTerminale = 0", DAO.RecordsetTypeEnum.dbOpenDynaset)
        Else
            RsTemp1 = DbProp.OpenRecordset("Select * From Colori Where NumeroHotel = 1 and NTerminale = " & PCLocal, DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsProp = DbProp.OpenRecordset("Select * From Colori Where NumeroHotel = 1 and NTerminale = " & PCLocal, DAO.RecordsetTypeEnum.dbOpenDynaset)
        End If
        ' -1 marks a header row that is not shown. Later steps write to a header row only when its
        ' index is 0 or more.
        nreven1 = -1
        nreven2 = -1
        nreven3 = -1
        nrmese = -1
        nrgstt = -1
        nrngg = -1
        nrdispo = -1
        nrnote = -1
        'Ricerca SFONDO
        ' The layout rows are kept under hotel 1 (the recordsets above hold only those), whatever
        ' hotel the calendar shows.
        RsTemp1.FindFirst("NumeroHotel = 1 and Tipo = 'GENER' and Utente = 'SFONDO'")
        If Not RsTemp1.NoMatch Then
            SPHERA_Main.DataGridView1.BackgroundColor = Color.FromArgb(Val(RsTemp1.Fields("A").Value), Val(RsTemp1.Fields("R").Value), Val(RsTemp1.Fields("G").Value), Val(RsTemp1.Fields("B").Value))
        End If

        SPHERA_Main.DataGridView1.Columns.Clear()
        SPHERA_Main.DataGridView1.CellBorderStyle = DataGridViewCellBorderStyle.SingleVertical

        'Aggiunge colonne sx per macro e tipo
        Dim TotWidth As Integer = 0
        Dim col_sx_tot As Integer
        ' Column 0 (Macro) and column 1 (Tipo) are the label columns. Later code reads column 0 as
        ' the group key and column 1 as the room-type key or the total label.
        col = 0
        flag_macro = True 'Inserito per visualizzare 1 volta le colonne di maschere tom
        CellValue = "Macro"
        SPHERA_Main.DataGridView1.Columns.Add(CellValue, CellValue)
        SPHERA_Main.DataGridView1.Columns(col).Width = 80
        TotWidth = TotWidth + 80
        col = col + 1

        ColRifTom = True 'Inserito per visualizzare 1 volta le colonne di maschere tom
        CellValue = "Tipo"
        SPHERA_Main.DataGridView1.Columns.Add(CellValue, CellValue)
        SPHERA_Main.DataGridView1.Columns(col).Width = 80
        TotWidth = TotWidth + 80
        col = col + 1

        ' start_col_calen is 2 and col_sx_tot is 1, so the day columns begin right after the label
        ' columns. The loops that style calendar cells start at col_sx_tot + 1.
        start_col_calen = col
        col_sx_tot = col - 1 'Inserito 03/10/2023

        'Aggiunge colonne Calendari
        RsTemp1.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'NGIOR'")
        If Not RsTemp1.NoMatch Then
            If RsTemp1.Fields("A").Value > 0 Then
                ngg = RsTemp1.Fields("A").Value
                ' Each day column gets an equal share of the grid width left after the 160 pixels
                ' of label columns. A 1000-pixel grid with NGIOR 14 gives Int(840 / 14) = 60.
                ' Without an NGIOR entry above 0, no day columns are added and ngg is not assigned
                ' here.
                LarghezzaGiorno = Int((SPHERA_Main.DataGridView1.Width - TotWidth) / RsTemp1.Fields("A").Value)
                NG = RsTemp1.Fields("A").Value
                For i = 1 To NG
                    ' Day columns are named from the Utente value plus the day number: NGIOR1,
                    ' NGIOR2 and so on.
                    CellValue = RsTemp1.Fields("Utente").Value & i
                    SPHERA_Main.DataGridView1.Columns.Add(CellValue, CellValue)
                    SPHERA_Main.DataGridView1.Columns(col).Width = LarghezzaGiorno
                    col = col + 1
                Next
            End If
        End If
        'Aggiunge Righe x Calendari
        j = 0

        ' j counts the rows added so far, and each header index is taken from it. With VDEVEN set
        ' to 1, two rows are added and the three event levels map to rows 0, 1 and 2. When VDEVEN
        ' exists but is not 1, level 0 still maps to row 0 and the other two levels are turned
        ' off. With no VDEVEN entry, all three stay off.
        RsTemp1.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'VDEVEN'")
        If Not RsTemp1.NoMatch Then
            If RsTemp1.Fields("A").Value = 1 Then
                SPHERA_Main.DataGridView1.Rows.Add()
                SPHERA_Main.DataGridView1.Rows.Add()
                j = j + 2
                nreven1 = 0
                nreven2 = 1
                nreven3 = 2
            Else
                nreven1 = 0
                nreven2 = -1
                nreven3 = -1
            End If
        End If

        ' The month, weekday and day-number rows are each optional. A shown row gets the running
        ' count after its row is added. With VDEVEN on and all three shown, they get 3, 4 and 5,
        ' and the note row gets 6.
        RsTemp1.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'VDMESE'")
        If Not RsTemp1.NoMatch Then
            If RsTemp1.Fields("A").Value = 1 Then
                SPHERA_Main.DataGridView1.Rows.Add()
                j = j + 1
                nrmese = j
            End If
        End If

        RsTemp1.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'VDGSTT'")
        If Not RsTemp1.NoMatch Then
            If RsTemp1.Fields("A").Value = 1 Then
                SPHERA_Main.DataGridView1.Rows.Add()
                j = j + 1
                nrgstt = j
            End If
        End If

        RsTemp1.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'VDNGIO'")
        If Not RsTemp1.NoMatch Then
            If RsTemp1.Fields("A").Value = 1 Then
                SPHERA_Main.DataGridView1.Rows.Add()
                j = j + 1
                nrngg = j
            End If
        End If

        ' The note row is always added, and nrowcam equals its index. Rows 0 to nrowcam form the
        ' header block. Rows from nrowcam + 1 up to j - 1 hold the room types and the totals.
        SPHERA_Main.DataGridView1.Rows.Add()
        j = j + 1
        nrnote = j

        'Aggiunge Righe x camere
        nrowcam = j
        RsTemp1.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'NCAM'")
        If Not RsTemp1.NoMatch Then
            If RsTemp1.Fields("A").Value > 0 Then
                ' Row height spreads the grid height over room rows plus header rows; 600 pixels
                ' with NCAM 20 and j 5 gives 24. With no NCAM entry above 0, AltezzaRiga stays 0.
                AltezzaRiga = Int((SPHERA_Main.DataGridView1.Height) / (RsTemp1.Fields("A").Value + j))
            End If
        End If

        '----------Inizio ricerca numero tipi camere come somma delle abilitazioni------------------

        'Prima maschera Tom - Conta abilitazioni
        numcam_tipo = 0
        ' Counts the macro-group records that pass FiltroCam. FindFirst and FindNext with Sigla >
        ' '' visit each record with a non-empty Sigla once.
        DbAnag = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "TipiCamere_Macro.MDB")
        RsAnag = DbAnag.OpenRecordset("Select * From TipiCamere_Macro Where " & FiltroCam & " Order by Sigla,TipoCamera;", DAO.RecordsetTypeEnum.dbOpenDynaset)
        RsAnag.FindFirst("Sigla > ''")
        Do While Not RsAnag.NoMatch
            numcam_tipo = numcam_tipo + 1
            RsAnag.FindNext("Sigla > ''")
        Loop
        DbAnag.Close()

        'Altre maschere Tom : Conta abilitazioni
        Dim num_col_tipo As Integer
        num_col_tipo = numcam_tipo
        ' The count of TipiCamere records for HotelRif is added on top. The row allowance
        ' therefore covers both tables, whichever one the type column is later filled from.
        DbAnag = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "TipiCamere.MDB")
        RsAnag = DbAnag.OpenRecordset("Select * From TipiCamere Where " & FiltroCam & " and Tipologia = 'C' Order by Sigla;", DAO.RecordsetTypeEnum.dbOpenDynaset)
        RsAnag.FindFirst("NumeroHotel = " & HotelRif)
        Do While Not RsAnag.NoMatch
            num_col_tipo = num_col_tipo + 1
            RsAnag.FindNext("NumeroHotel = " & HotelRif)
        Loop
        DbAnag.Close()
        ' The extra one and the seven extra rows leave space beyond the counted records. The
        ' totals section alone writes seven rows: one blank and six labelled.
        num_col_tipo = num_col_tipo + 1
        If num_col_tipo > 0 Then
            For i = 1 To num_col_tipo + 7 'Inserito 03/10/2023
                SPHERA_Main.DataGridView1.Rows.Add()
                j = j + 1
            Next
        End If

        '----------Fine ricerca numero tipi camere come somma delle abilitazioni------------------

        'Formatta la matrice
        SPHERA_Main.DataGridView1.Rows(0).Cells(0).Selected = False

        'Ricerca SFONDO
        RsProp.FindFirst("NumeroHotel = 1 and Tipo = 'GENER' and Utente = 'SFONDO'")
        ' Every row gets the computed height. When a GENER SFONDO colour exists, every cell also
        ' gets that background. The header and room styles below then override parts of it, so
        ' this pass must come first.
        For i = 0 To j - 1
            SPHERA_Main.DataGridView1.Rows(i).Height = AltezzaRiga
            If Not RsProp.NoMatch Then
                For i2 = 0 To col - 1
                    SPHERA_Main.DataGridView1.Rows(i).Cells(i2).Style.BackColor = Color.FromArgb(Val(RsProp.Fields("A").Value), Val(RsProp.Fields("R").Value), Val(RsProp.Fields("G").Value), Val(RsProp.Fields("B").Value))
                Next
            End If
        Next

        'Ricerca SFONDO - Righe Calendari
        RsProp.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'SFONDO'")
        ' The calendar background, text colour and font apply only to the header rows 0 to
        ' nrowcam, and only in the day columns.
        If Not RsProp.NoMatch Then
            For i = 0 To nrowcam
                For i2 = col_sx_tot + 1 To col - 1
                    SPHERA_Main.DataGridView1.Rows(i).Cells(i2).Style.BackColor = Color.FromArgb(Val(RsProp.Fields("A").Value), Val(RsProp.Fields("R").Value), Val(RsProp.Fields("G").Value), Val(RsProp.Fields("B").Value))
                Next
            Next
        End If

        'Ricerca TESTO - Righe Calendari
        RsProp.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'TESTO'")
        If Not RsProp.NoMatch Then
            For i = 0 To nrowcam
                For i2 = col_sx_tot + 1 To col - 1
                    SPHERA_Main.DataGridView1.Rows(i).Cells(i2).Style.ForeColor = Color.FromArgb(Val(RsProp.Fields("A").Value), Val(RsProp.Fields("R").Value), Val(RsProp.Fields("G").Value), Val(RsProp.Fields("B").Value))
                Next
            Next
        End If

        'FONT
        RsProp.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'FONT'")
        If Not RsProp.NoMatch Then
            For i = 0 To nrowcam
                For i2 = col_sx_tot + 1 To col - 1
                    ' New Font takes the family name from Testo and the size in points from A.
                    SPHERA_Main.DataGridView1.Rows(i).Cells(i2).Style.Font = New Font(RsProp.Fields("Testo").Value.ToString, RsProp.Fields("A").Value)
                Next
            Next
        End If

        'Inserimento dati Calendari
        'Inserimento del mese

        DataRifA = DataRif
        ' The calendar starts one day before DataRif. DataRifA steps one day per column from
        ' there. Assigning the result back to a string relies on the text coming out in dd/mm/yyyy
        ' order for the Left and Mid slices below.
        DataRifA = DateAdd("d", -1, DataRifA)

        For i = start_col_calen To start_col_calen + ngg - 1

            ' The month name goes in the first column and in each column whose day is 01. A month
            ' change inside the range therefore gets its own label.
            If Left(DataRifA, 2) = "01" Or i = start_col_calen Then        'Nome Mese
                If nrmese >= 0 Then
                    SPHERA_Main.DataGridView1.Rows(nrmese).Cells(i).Value = MonthName(Mid(DataRifA, 4, 2)) & " " & Mid(DataRifA, 7, 4)
                    SPHERA_Main.DataGridView1.Rows(nrmese).Cells(i).Style.WrapMode = DataGridViewTriState.True
                    ' The month row is half as tall again as the others (AltezzaRiga 24 gives 36).
                    SPHERA_Main.DataGridView1.Rows(nrmese).Height = AltezzaRiga + Int(AltezzaRiga / 2)
                End If
            End If

            If nrngg >= 0 Then
                SPHERA_Main.DataGridView1.Rows(nrngg).Cells(i).Value = Left(DataRifA, 2)                'Numero giorno
                SPHERA_Main.DataGridView1.Rows(nrngg).Cells(i).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If

            If nrgstt >= 0 Then
                ' Weekday counts from Sunday as 1. Subtracting one gives Monday 1 through Saturday
                ' 6, and Sunday is mapped to 7 instead. WeekdayName is called with the system
                ' first day of week, so the names match the dates when the system week starts on
                ' Monday.
                If Weekday(DataRifA, vbSunday) = vbSunday Then
                    SPHERA_Main.DataGridView1.Rows(nrgstt).Cells(i).Value = WeekdayName(vbSaturday, False, FirstDayOfWeek.System) 'Nome giorno
                Else
                    SPHERA_Main.DataGridView1.Rows(nrgstt).Cells(i).Value = WeekdayName(Weekday(DataRifA, vbSunday) - 1, False, FirstDayOfWeek.System) 'Nome giorno
                End If
                ' Weekend colours are chosen by comparing the written name with the Italian
                ' 'domenica' and 'sabato', so they apply only when WeekdayName returns Italian
                ' names. They paint the room rows below the header, not the header itself.
                If SPHERA_Main.DataGridView1.Rows(nrgstt).Cells(i).Value = "domenica" Then
                    RsProp.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'SFDOM'")
                    If Not RsProp.NoMatch Then
                        For jd = nrowcam + 1 To j - 1
                            SPHERA_Main.DataGridView1.Rows(jd).Cells(i).Style.BackColor = Color.FromArgb(Val(RsProp.Fields("A").Value), Val(RsProp.Fields("R").Value), Val(RsProp.Fields("G").Value), Val(RsProp.Fields("B").Value))
                        Next
                    End If
                End If
                If SPHERA_Main.DataGridView1.Rows(nrgstt).Cells(i).Value = "sabato" Then
                    RsProp.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'SFSAB'")
                    If Not RsProp.NoMatch Then
                        For jd = nrowcam + 1 To j - 1
                            SPHERA_Main.DataGridView1.Rows(jd).Cells(i).Style.BackColor = Color.FromArgb(Val(RsProp.Fields("A").Value), Val(RsProp.Fields("R").Value), Val(RsProp.Fields("G").Value), Val(RsProp.Fields("B").Value))
                        Next
                    End If
                End If
                SPHERA_Main.DataGridView1.Rows(nrgstt).Cells(i).Style.WrapMode = DataGridViewTriState.True
            End If

            ' Today's column is found by comparing text with the first ten characters of
            ' Now.ToString. This matches only when both use the same dd/mm/yyyy layout. The SFOGG
            ' colour is applied after the weekend colours, so it wins when today falls on a
            ' weekend.
            If DataRifA = Left(Now.ToString, 10) Then 'data del giorno
                RsProp.FindFirst("NumeroHotel = 1 and Tipo = 'CALEN' and Utente = 'SFOGG'")
                If Not RsProp.NoMatch Then
                    For jd = nrowcam + 1 To j - 1
                        SPHERA_Main.DataGridView1.Rows(jd).Cells(i).Style.BackColor = Color.FromArgb(Val(RsProp.Fields("A").Value), Val(RsProp.Fields("R").Value), Val(RsProp.Fields("G").Value), Val(RsProp.Fields("B").Value))
                    Next
                End If
            End If

            DataRifA = DateAdd("d", 1, DataRifA)
        Next

        'CAMERE - SFONDO
        RsProp.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'SFONDO'")
        ' Room-row styles cover only the two label columns, 0 to col_sx_tot. The day cells of
        ' these rows keep the general background and any weekend or today colour.
        If Not RsProp.NoMatch Then
            For i = nrowcam + 1 To j - 1
                For i2 = 0 To col_sx_tot
                    SPHERA_Main.DataGridView1.Rows(i).Cells(i2).Style.BackColor = Color.FromArgb(Val(RsProp.Fields("A").Value), Val(RsProp.Fields("R").Value), Val(RsProp.Fields("G").Value), Val(RsProp.Fields("B").Value))
                Next
            Next
        End If

        'CAMERE - TESTO
        RsProp.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'TESTO'")
        If Not RsProp.NoMatch Then
            For i = nrowcam + 1 To j - 1
                For i2 = 0 To col_sx_tot
                    SPHERA_Main.DataGridView1.Rows(i).Cells(i2).Style.ForeColor = Color.FromArgb(Val(RsProp.Fields("A").Value), Val(RsProp.Fields("R").Value), Val(RsProp.Fields("G").Value), Val(RsProp.Fields("B").Value))
                Next
            Next
        End If

        'CAMERE - FONT
        RsProp.FindFirst("NumeroHotel = 1 and Tipo = 'CAMER' and Utente = 'FONT'")
        If Not RsProp.NoMatch Then
            For i = nrowcam + 1 To j - 1
                For i2 = 0 To col_sx_tot
                    SPHERA_Main.DataGridView1.Rows(i).Cells(i2).Style.Font = New Font(RsProp.Fields("Testo").Value.ToString, RsProp.Fields("A").Value)
                Next
            Next
        End If
        DbProp.Close()

        'Caricamento dati colonna macro e tipo camere
        '(si inseriscono dati su una colonna e poi si fanno successivamente scorrere nelle colonne disponibili x scimmiottare un foglio)

        Dim Tom_ColumnMacroDX As Integer
        Tom_ColumnMacroDX = 0
        ' Filling starts at the first row under the header block. i advances once per row written,
        ' and the loop also stops once i passes the last allotted row, j - 1.
        i = nrowcam + 1


        DbAnag = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "TipiCamere_Macro.MDB")
        RsAnag = DbAnag.OpenRecordset("Select * From TipiCamere_Macro Where " & FiltroCam & " Order by Sigla,TipoCamera;", DAO.RecordsetTypeEnum.dbOpenDynaset)
        RsAnag.FindFirst("Sigla > ''")
        ' Macro mode is used when TipiCamere_Macro has any record with a non-empty Sigla under
        ' FiltroCam. Otherwise that database is closed and the TipiCamere records of Tipologia 'C'
        ' are listed instead. The loop below keeps only records of HotelRif in either case.
        If Not RsAnag.NoMatch Then flag_macro = True Else DbAnag.Close() : flag_macro = False
        If flag_macro = False Then
            DbAnag = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "TipiCamere.MDB")
            RsAnag = DbAnag.OpenRecordset("Select * From TipiCamere Where " & FiltroCam & " and Tipologia = 'C' Order by Sigla;", DAO.RecordsetTypeEnum.dbOpenDynaset)
        End If


        RsAnag.FindFirst("NumeroHotel = " & HotelRif)
        Do While Not RsAnag.NoMatch And i <= j - 1
            If flag_macro = True Then
                ' In macro mode, a record whose Sigla equals column 0 of the row above belongs to
                ' the current group and takes one row. Its Sigla is still stored in column 0 but
                ' drawn in the background colour. It is hidden from view yet remains the group key
                ' that the sums step reads. For the first type row, the row above is the note row.
                If SPHERA_Main.DataGridView1.Rows(i - 1).Cells(Tom_ColumnMacroDX).Value = RsAnag.Fields("Sigla").Value Then
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = RsAnag.Fields("Sigla").Value
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Style.ForeColor = SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Style.BackColor
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = RsAnag.Fields("TipoCamera").Value
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                    i = i + 1
                Else
                    ' A new Sigla opens a group. It writes a header row with the visible Sigla, an
                    ' aquamarine background and a blank type cell, then the first type row of the
                    ' group. The query orders records by Sigla, which keeps each group's records
                    ' together. The blank type cell later marks this row to receive the group's
                    ' sums.
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = RsAnag.Fields("Sigla").Value
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                    For jd = 0 To SPHERA_Main.DataGridView1.ColumnCount - 1
                        SPHERA_Main.DataGridView1.Rows(i).Cells(jd).Style.BackColor = Color.Aquamarine
                    Next
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = " "
                    i = i + 1
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = RsAnag.Fields("Sigla").Value
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Style.ForeColor = SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Style.BackColor
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = RsAnag.Fields("TipoCamera").Value
                    SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                    i = i + 1
                End If
            Else
                ' Without macros, column 0 is a single space and column 1 holds the Sigla. The
                ' quantity and availability steps look that Sigla up.
                SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = " "
                SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = RsAnag.Fields("Sigla").Value
                SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                i = i + 1
            End If
            RsAnag.FindNext("NumeroHotel = " & HotelRif)
        Loop

        DbAnag.Close()

        'Totale tableaux
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = " "
        ' The totals section writes one blank row, then six rows labelled through TM with
        ' alternating background colours. The last loop matches these column-1 labels to place
        ' each total. The 'Totali' label sits beside the Libere row.
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = " "
        i = i + 1
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = TM("Totali")
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = TM("Libere")
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Style.Alignment = DataGridViewContentAlignment.MiddleLeft

        For jd = 0 To SPHERA_Main.DataGridView1.ColumnCount - 1
            SPHERA_Main.DataGridView1.Rows(i).Cells(jd).Style.BackColor = Color.BlanchedAlmond
        Next
        i = i + 1

        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = " "
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = TM("Occupate")
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        For jd = 0 To SPHERA_Main.DataGridView1.ColumnCount - 1
            SPHERA_Main.DataGridView1.Rows(i).Cells(jd).Style.BackColor = Color.Beige
        Next
        i = i + 1

        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = " "
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = TM("Confermate")
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        For jd = 0 To SPHERA_Main.DataGridView1.ColumnCount - 1
            SPHERA_Main.DataGridView1.Rows(i).Cells(jd).Style.BackColor = Color.BlanchedAlmond
        Next
        i = i + 1

        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = " "
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = TM("Attesa caparra")
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        For jd = 0 To SPHERA_Main.DataGridView1.ColumnCount - 1
            SPHERA_Main.DataGridView1.Rows(i).Cells(jd).Style.BackColor = Color.Beige
        Next
        i = i + 1

        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = " "
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = TM("Opzionate")
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        For jd = 0 To SPHERA_Main.DataGridView1.ColumnCount - 1
            SPHERA_Main.DataGridView1.Rows(i).Cells(jd).Style.BackColor = Color.BlanchedAlmond
        Next
        i = i + 1

        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX).Value = " "
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Value = TM("Allotment")
        SPHERA_Main.DataGridView1.Rows(i).Cells(Tom_ColumnMacroDX + 1).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        For jd = 0 To SPHERA_Main.DataGridView1.ColumnCount - 1
            SPHERA_Main.DataGridView1.Rows(i).Cells(jd).Style.BackColor = Color.Beige
        Next

        i = i + 1
        ' Rows counted in for types that the groups do not list stay empty, so the loops below end
        ' at the last row written.
        j = i

        'Visualizza dati su note
        DataDa = DateAdd("d", -1, DataRif)
        ' Agenda dates are stored as yyyymmdd text, so the window bounds are converted from
        ' dd/mm/yyyy by reordering the year, month and day slices. Comparing the text then sorts
        ' in date order. The window runs from DataRif minus one day to DataRif plus ngg days.
        DataDa = Mid(DataDa, 7, 4) & Mid(DataDa, 4, 2) & Mid(DataDa, 1, 2)
        DataRifTom = DateAdd("d", ngg, DataRif)
        DataRifTom = Mid(DataRifTom, 7, 4) & Mid(DataRifTom, 4, 2) & Mid(DataRifTom, 1, 2)

        ' Every day cell of the note row is reset to a space, so the marks below start from a
        ' known value.
        For jd = 0 To SPHERA_Main.DataGridView1.ColumnCount - 1 - start_col_calen
            SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + jd).Value = " "
            SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + jd).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        Next

        'Caricamento agenda generale per data
        DbAnag = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "AgendaGiorno.mdb")
        RsAnag = DbAnag.OpenRecordset("Select * From AgendaGiorno Where NumeroHotel = " & HotelRif & " and Datarif >= '" & DataDa & "' and Datarif <= '" & DataRifTom & "' Order by DataRif;", DAO.RecordsetTypeEnum.dbOpenDynaset)
        RsAnag.FindFirst("NumeroHotel = " & HotelRif)
        Do While Not RsAnag.NoMatch
            DataRifRif = RsAnag.Fields("Datarif").Value.ToString
            DataRifRif = Mid(DataRifRif, 7, 2) & "/" & Mid(DataRifRif, 5, 2) & "/" & Mid(DataRifRif, 1, 4)
            ' A date's column is start_col_calen + jd + 1, where jd is its day offset from
            ' DataRif. The day before DataRif (jd -1) lands in column 2, the first day column, and
            ' DataRif itself lands in column 3. The query's upper bound reaches past the last
            ' column, and this check drops those days.
            jd = DateDiff("d", DataRif, DataRifRif)
            If start_col_calen + jd + 1 <= SPHERA_Main.DataGridView1.ColumnCount - 1 Then
                SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + jd + 1).Value = "X"
            End If
            RsAnag.FindNext("NumeroHotel = " & HotelRif)
        Loop

        'Caricamento agenda oraria per data
        RsAnag = DbAnag.OpenRecordset("Select * From AgendaGiornoOraria Where NumeroHotel = " & HotelRif & " and Datarif >= '" & DataDa & "' and Datarif <= '" & DataRifTom & "' Order by DataRif;", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' The hourly agenda table is in the same AgendaGiorno database and is read after the daily
        ' one. A day with both kinds of entry shows X!, a day with only hourly entries shows !,
        ' and a day with only daily entries keeps X.
        RsAnag.FindFirst("NumeroHotel = " & HotelRif)
        Do While Not RsAnag.NoMatch
            DataRifRif = RsAnag.Fields("Datarif").Value.ToString()
            DataRifRif = Mid(DataRifRif, 7, 2) & "/" & Mid(DataRifRif, 5, 2) & "/" & Mid(DataRifRif, 1, 4)
            jd = DateDiff("d", DataRif, DataRifRif)
            If start_col_calen + jd + 1 <= SPHERA_Main.DataGridView1.ColumnCount - 1 Then
                If SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + jd + 1).Value = "X" Then
                    SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + jd + 1).Value = "X!"
                Else
                    SPHERA_Main.DataGridView1.Rows(nrnote).Cells(start_col_calen + jd + 1).Value = "!"
                End If
            End If
            RsAnag.FindNext("NumeroHotel = " & HotelRif)
        Loop
        DbAnag.Close()

        'Caricamento Manifestazioni
        DataDa = DateAdd("d", -1, DataRif)
        DataDa = Mid(DataDa, 7, 4) & Mid(DataDa, 4, 2) & Mid(DataDa, 1, 2)
        DataRifTom = DateAdd("d", ngg, DataRif)
        DataRifTom = Mid(DataRifTom, 7, 4) & Mid(DataRifTom, 4, 2) & Mid(DataRifTom, 1, 2)
        DbAnag = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "Manifestazioni.MDB")

        ' Events carry their date in AMC as yyyymmdd and a Livello of 0, 1 or 2, which picks
        ' header row 0, 1 or 2. Each event is coloured from Rosso, Verde and Blu at full alpha and
        ' shows DescrEstesa. A later event on the same day and level overwrites an earlier one.
        RsAnag = DbAnag.OpenRecordset("Select * From Manifestazioni Where NumeroHotel = " & HotelRif & " and AMC >= '" & DataDa & "' and AMC <= '" & DataRifTom & "' Order by AMC;", DAO.RecordsetTypeEnum.dbOpenDynaset)
        RsAnag.FindFirst("NumeroHotel = " & HotelRif)
        Do While Not RsAnag.NoMatch
            If nreven1 >= 0 And RsAnag.Fields("Livello").Value = 0 Then
                DataRifRif = RsAnag.Fields("AMC").Value.ToString
                DataRifRif = Mid(DataRifRif, 7, 2) & "/" & Mid(DataRifRif, 5, 2) & "/" & Mid(DataRifRif, 1, 4)
                jd = DateDiff("d", DataRif, DataRifRif)
                ' Level 0 events are not skipped when out of range. Instead, jd is capped at
                ' ColumnCount - 5. With 16 columns, jd 13 becomes 11 and the event lands in column
                ' 14.
                If jd + 4 > SPHERA_Main.DataGridView1.ColumnCount - 1 Then jd = SPHERA_Main.DataGridView1.ColumnCount - 1 - 4
                SPHERA_Main.DataGridView1.Rows(0).Cells(start_col_calen + jd + 1).Style.BackColor = Color.FromArgb(255, Val(RsAnag.Fields("Rosso").Value), Val(RsAnag.Fields("Verde").Value), Val(RsAnag.Fields("Blu").Value))
                SPHERA_Main.DataGridView1.Rows(0).Cells(start_col_calen + jd + 1).Value = RsAnag.Fields("DescrEstesa").Value
            End If
            If nreven2 >= 0 And RsAnag.Fields("Livello").Value = 1 Then
                DataRifRif = RsAnag.Fields("AMC").Value.ToString
                DataRifRif = Mid(DataRifRif, 7, 2) & "/" & Mid(DataRifRif, 5, 2) & "/" & Mid(DataRifRif, 1, 4)
                jd = DateDiff("d", DataRif, DataRifRif)
                If start_col_calen + jd + 1 <= SPHERA_Main.DataGridView1.ColumnCount - 1 Then
                    SPHERA_Main.DataGridView1.Rows(1).Cells(start_col_calen + jd + 1).Style.BackColor = Color.FromArgb(255, Val(RsAnag.Fields("Rosso").Value), Val(RsAnag.Fields("Verde").Value), Val(RsAnag.Fields("Blu").Value))
                    SPHERA_Main.DataGridView1.Rows(1).Cells(start_col_calen + jd + 1).Value = RsAnag.Fields("DescrEstesa").Value
                End If
            End If
            If nreven3 >= 0 And RsAnag.Fields("Livello").Value = 2 Then
                DataRifRif = RsAnag.Fields("AMC").Value.ToString
                DataRifRif = Mid(DataRifRif, 7, 2) & "/" & Mid(DataRifRif, 5, 2) & "/" & Mid(DataRifRif, 1, 4)
                jd = DateDiff("d", DataRif, DataRifRif)
                If start_col_calen + jd + 1 <= SPHERA_Main.DataGridView1.ColumnCount - 1 Then
                    SPHERA_Main.DataGridView1.Rows(2).Cells(start_col_calen + jd + 1).Style.BackColor = Color.FromArgb(255, Val(RsAnag.Fields("Rosso").Value), Val(RsAnag.Fields("Verde").Value), Val(RsAnag.Fields("Blu").Value))
                    SPHERA_Main.DataGridView1.Rows(2).Cells(start_col_calen + jd + 1).Value = RsAnag.Fields("DescrEstesa").Value
                End If
            End If
            RsAnag.FindNext("NumeroHotel = " & HotelRif)
        Loop
        DbAnag.Close()

        ' Freezing rows 0 to nrowcam keeps the header block, notes included, in view while the
        ' room rows scroll.
        For i2 = 0 To nrowcam
            SPHERA_Main.DataGridView1.Rows(i2).Frozen = True
        Next

        'Carica dati camera
        DataDa = DateAdd("d", -1, DataRif)
        DataDa = Mid(DataDa, 7, 4) & Mid(DataDa, 4, 2) & Mid(DataDa, 1, 2)
        DataRifTom = DateAdd("d", ngg, DataRif)
        DataRifTom = Mid(DataRifTom, 7, 4) & Mid(DataRifTom, 4, 2) & Mid(DataRifTom, 1, 2)

        ' Criteri filtro x Data
        Dim tab_key As String
        ' These working arrays are indexed by grid column, 0 to 200. The RowAus arrays accumulate
        ' the six totals per day. TOMCamere lists the distinct column-0 group keys in the order
        ' first seen. TOMSigle(group slot, column) sums free rooms per group and day.
        Dim TOMSigle(200, 200) As Integer   'Solo x numcol x cam
        Dim TOMCamere(200) As String
        Const numcam_max As Integer = 200
        Const tot_col_tom As Integer = 200
        Dim jj As Integer
        Dim valfield As String
        Dim CellValue1 As String
        Dim RowAus_libere(200) As Integer
        Dim RowAus_occupate(200) As Integer
        Dim RowAus_confermate(200) As Integer
        Dim RowAus_opzionate(200) As Integer
        Dim RowAus_attesa_caparra(200) As Integer
        Dim RowAus_allotment(200) As Integer
        Dim nRec_camere As Integer
        'CercaColonna secondaria x camere
        Dim nRec_Evento As Integer
        'Carica Tableau su matrice ausiliaria
        Dim varDate As String
        Dim varAnno As Integer
        Dim varMese As Integer
        Dim giorni As Integer
        Dim giorno As Integer
        Dim DgvPos As Integer
        Dim AttesaCaparra As String
        Dim CamereValue As String

        Dim i_esternor As Integer

        For i2 = 0 To numcam_max
            For i = 0 To tot_col_tom
                TOMSigle(i, i2) = 0
            Next
            TOMCamere(i2) = ""
            RowAus_attesa_caparra(i2) = 0
            RowAus_opzionate(i2) = 0
            RowAus_allotment(i2) = 0
            RowAus_confermate(i2) = 0
            RowAus_occupate(i2) = 0
            RowAus_libere(i2) = 0
        Next

        Dim Dbcamere As DAO.Database
        Dim Rscamere As DAO.Recordset
        Dbcamere = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "TipiCamere.MDB")
        ' Quantities come from TipiCamere for HotelRif only; FiltroCam is not applied here.
        Rscamere = Dbcamere.OpenRecordset("Select * From TipiCamere Where NumeroHotel = " & HotelRif & " and Tipologia = 'C' Order by Sigla;", DAO.RecordsetTypeEnum.dbOpenDynaset)

        'Caricamento Tableaux
        For i_esternor = nrowcam + 1 To j - 1
            ' Each row with text in column 1 is looked up as a Sigla, and rows with a blank column
            ' 1, such as group header rows, are skipped. A row with no match gets 0. The quantity
            ' is written into every day column and added to that column's free total. This is the
            ' starting value that the availability step then adjusts.
            tab_key = SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(1).Value.ToString.Trim
            If tab_key.Trim > "" Then
                ' Single quotes in the key are doubled, so the key stays inside the quoted DAO
                ' criterion.
                Rscamere.FindFirst("NumeroHotel = " & HotelRif & " and Sigla ='" & Replace(tab_key, "'", "''") & "'")
                If Not Rscamere.NoMatch Then
                    CamereValue = Rscamere.Fields("Quantita").Value
                Else
                    CamereValue = 0
                End If
                For jj = start_col_calen To SPHERA_Main.DataGridView1.ColumnCount - 1
                    SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(jj).Value = Val(CamereValue)
                    RowAus_libere(jj) += Val(CamereValue) 'inizializza disponibilità per Tot libere
                    SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(jj).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                Next
            End If
        Next
        Dbcamere.Close()

        'Carica Tableau x data
        DbAnag = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "Disponibilita.MDB")
        ' DisponibilitàTipi keys each record by AMT. The first six characters are yyyymm and the
        ' rest is the room-type key. The query keeps the months from DataDa's to DataRifTom's. The
        ' FindFirst and FindNext criterion below picks the records whose key part equals the row's
        ' column-1 text.
        RsAnag = DbAnag.OpenRecordset("Select * From DisponibilitàTipi Where NumeroHotel = " & HotelRif & " and left(AMT,6) >= '" & Left(DataDa, 6) _
                              & "' and left(AMT,6) <= '" & Left(DataRifTom, 6) & "' Order by AMT;", DAO.RecordsetTypeEnum.dbOpenDynaset)
        For i_esternor = nrowcam + 1 To j - 1
            tab_key = SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(1).Value.ToString.Trim
            If tab_key.Trim > "" Then
                RsAnag.FindFirst("NumeroHotel = " & HotelRif & " and right(AMT,len(AMT)-6) = '" & Replace(tab_key, "'", "''") & "'")
                Do While Not RsAnag.NoMatch
                    ' Each per-day field is fixed-width text with five characters per day. Day n
                    ' sits at characters 5 * (n - 1) + 1 to 5 * n, so day 3 is characters 11 to
                    ' 15.
                    CellValue = RsAnag.Fields("Libere").Value
                    valfield = RsAnag.Fields("Occupate").Value
                    CellValue1 = RsAnag.Fields("Confermate").Value
                    CamereValue = RsAnag.Fields("Opzionate").Value
                    ' A null AttesaCaparra becomes 155 spaces, five for each of 31 days. Its
                    ' slices are then blank and Val gives 0.
                    If IsDBNull(RsAnag.Fields("AttesaCaparra").Value) Then
                        AttesaCaparra = Space(155)
                    Else
                        AttesaCaparra = RsAnag.Fields("AttesaCaparra").Value
                    End If
                    DataRifRif = RsAnag.Fields("Allotment").Value


                    ' Only records with a non-blank Libere field are read, and within them only
                    ' days whose Libere slice is not blank. A skipped day keeps the TipiCamere
                    ' quantity and adds nothing to the other totals.
                    If CellValue.Trim > "" Then
                        'Mese/anno dagli indici
                        varAnno = Val(Mid(RsAnag.Fields("AMT").Value.ToString.Trim, 1, 4))
                        varMese = Val(Mid(RsAnag.Fields("AMT").Value.ToString.Trim, 5, 2))
                        ' The month length comes from the AMT year and month, so day 31 is never
                        ' read in a 30-day month.
                        giorni = DateTime.DaysInMonth(varAnno, varMese)
                        For giorno = 1 To giorni
                            If Mid(CellValue, 5 * (giorno - 1) + 1, 5).Trim > "" Then
                                varDate = Format(giorno, "00") & "/" & Mid(RsAnag.Fields("AMT").Value.ToString.Trim, 5, 2) & "/" & Mid(RsAnag.Fields("AMT").Value.ToString.Trim, 1, 4)
                                DgvPos = DateDiff("d", DataRif, varDate)
                                ' DgvPos ranges from -1 to col - start_col_calen - 2, which maps
                                ' to columns start_col_calen through col - 1. With 14 days, that
                                ' is offsets -1 to 12 and columns 2 to 15. Days outside the shown
                                ' range are skipped.
                                If DgvPos >= -1 And DgvPos <= col - start_col_calen - 2 Then
                                    ' Day columns sit at start_col_calen + DgvPos + 1 because the
                                    ' first day column shows DataRif minus one day.
                                    ' The free total holds the quantities of the types, so a day with a row changes it by
                                    ' the difference from the quantity the cell showed.
                                    RowAus_libere(DgvPos + start_col_calen + 1) += Val(Mid(CellValue, (5 * (giorno - 1) + 1), 5)) - Val(SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(DgvPos + start_col_calen + 1).Value)
                                    SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(DgvPos + start_col_calen + 1).Value = Val(Mid(CellValue, (5 * (giorno - 1) + 1), 5))
                                    ' Occupied, confirmed, awaiting-deposit, optioned and
                                    ' allotment counts are plain sums across the types, starting
                                    ' from zero with no base quantity.
                                    RowAus_occupate(DgvPos + start_col_calen + 1) += Val(Mid(valfield, (5 * (giorno - 1) + 1), 5))
                                    RowAus_confermate(DgvPos + start_col_calen + 1) += Val(Mid(CellValue1, (5 * (giorno - 1) + 1), 5))
                                    RowAus_attesa_caparra(DgvPos + start_col_calen + 1) += Val(Mid(AttesaCaparra, (5 * (giorno - 1) + 1), 5))
                                    RowAus_opzionate(DgvPos + start_col_calen + 1) += Val(Mid(CamereValue, (5 * (giorno - 1) + 1), 5))
                                    RowAus_allotment(DgvPos + start_col_calen + 1) += Val(Mid(DataRifRif, (5 * (giorno - 1) + 1), 5))
                                    'Cerca colonna macro
                                    nRec_Evento = 0
                                    ' This is a linear search over TOMCamere for the row's
                                    ' column-0 key. Either a matching slot or the first empty slot
                                    ' (which then takes the key) gets the day's free count added
                                    ' at this column. Setting nRec_Evento to 200 ends the search.
                                    ' In non-macro mode every key is a single space, so all types
                                    ' share slot 0.
                                    Do While nRec_Evento < 200
                                        If TOMCamere(nRec_Evento) = SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(0).Value Then
                                            TOMSigle(nRec_Evento, DgvPos + start_col_calen + 1) += Val(Mid(CellValue, (5 * (giorno - 1) + 1), 5))
                                            nRec_Evento = 200
                                        Else
                                            If TOMCamere(nRec_Evento) = "" Then
                                                TOMCamere(nRec_Evento) = SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(0).Value
                                                TOMSigle(nRec_Evento, DgvPos + start_col_calen + 1) += Val(Mid(CellValue, (5 * (giorno - 1) + 1), 5))
                                                nRec_Evento = 200
                                            Else
                                                nRec_Evento = nRec_Evento + 1
                                            End If
                                        End If
                                    Loop
                                End If
                            End If
                        Next
                    End If
                    RsAnag.FindNext("NumeroHotel = " & HotelRif & " and right(AMT,len(AMT)-6) = '" & Replace(tab_key, "'", "''") & "'")
                Loop
            End If
        Next
        DbAnag.Close()


        'Carica colonna camere secondaria su matrice
        nRec_camere = 0
        ' Group sums go to rows whose trimmed column 0 equals a slot key and whose column 1 is
        ' blank, which are the aquamarine group header rows. Slots fill in order, so the loop
        ' stops one past the last key. Only days with availability data contribute, since TOMSigle
        ' starts at zero. A single-space key never equals a trimmed cell, so in non-macro mode
        ' nothing is written.
        Do While TOMCamere(nRec_camere) > ""
            For i_esternor = nrowcam + 1 To j - 1
                tab_key = SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(0).Value.ToString.Trim
                If tab_key.Trim = TOMCamere(nRec_camere) And SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(1).Value.ToString.Trim = "" Then
                    For jj = start_col_calen To SPHERA_Main.DataGridView1.ColumnCount - 1
                        SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(jj).Value = Val(TOMSigle(nRec_camere, jj))
                        SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(jj).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    Next
                End If
            Next
            nRec_camere = nRec_camere + 1
        Loop

        ' Each total row is found by comparing its column-1 label with the same TM text used when
        ' the row was created. It then receives its accumulated array across all day columns.
        For i_esternor = nrowcam + 1 To j - 1
            tab_key = SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(1).Value.ToString.Trim
            If tab_key.Trim = TM("Libere") Then
                For jj = start_col_calen To SPHERA_Main.DataGridView1.ColumnCount - 1
                    SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(jj).Value = Val(RowAus_libere(jj))
                Next
            End If
            If tab_key.Trim = TM("Occupate") Then
                For jj = start_col_calen To SPHERA_Main.DataGridView1.ColumnCount - 1
                    SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(jj).Value = Val(RowAus_occupate(jj))
                Next
            End If
            If tab_key.Trim = TM("Confermate") Then
                For jj = start_col_calen To SPHERA_Main.DataGridView1.ColumnCount - 1
                    SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(jj).Value = Val(RowAus_confermate(jj))
                Next
            End If
            If tab_key.Trim = TM("Attesa caparra") Then
                For jj = start_col_calen To SPHERA_Main.DataGridView1.ColumnCount - 1
                    SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(jj).Value = Val(RowAus_attesa_caparra(jj))
                Next
            End If
            If tab_key.Trim = TM("Opzionate") Then
                For jj = start_col_calen To SPHERA_Main.DataGridView1.ColumnCount - 1
                    SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(jj).Value = Val(RowAus_opzionate(jj))
                Next
            End If
            If tab_key.Trim = TM("Allotment") Then
                For jj = start_col_calen To SPHERA_Main.DataGridView1.ColumnCount - 1
                    SPHERA_Main.DataGridView1.Rows(i_esternor).Cells(jj).Value = Val(RowAus_allotment(jj))
                Next
            End If
        Next

        ' The grid is shown only after every row, style and value is in place.
        SPHERA_Main.DataGridView1.Visible = True

    End Sub

End Module
