' Paints the in-house guests of hotel HotelRif onto the room-occupancy grid and updates the free
' and occupied room counts per room type. It walks Scheda_Cliente in room order and renumbers
' NumeroComponente within each room. For each record that paints, it picks a background colour
' through a chain of RSCMC lookups. It then writes day cells into Monitor rows, keyed by year,
' month and room with 31 day slots each, and moves nights from Libere to Occupate in
' DisponibilitàTipi rows, keyed by year, month and room type. RSCMC must already be open when this
' is called, because it is searched here and DBCMC is closed at the end but neither is opened
' here. Dates are read as yyyyMMdd strings.
Partial Module SPHERA_Routine

    Public Sub RipristinoDisponibilita1(ByVal Oggi As String)

        Dim DBDIT As DAO.Database
        Dim DBSC As DAO.Database
        Dim DBNumeri As DAO.Database
        Dim DBTIPICAM As DAO.Database
        Dim RSSC As DAO.Recordset
        Dim RSDIT As DAO.Recordset
        Dim rsNumeroCamera As DAO.Recordset
        Dim RSTIPICAM As DAO.Recordset
        ' WD, WM and WY hold the day being walked, starting at arrival. DD, DM and DY hold the
        ' departure, and later the last occupied night. ND chooses whether nights are taken from
        ' Libere or given back to it.
        Dim WD, WM, DD, DM, WY, DY, ND As Integer
        Dim DataArrivoCliente, DataPartenzaCliente As String
        Dim AppUsoIn, AppCodIn, AppClIn, StatoMonitor, NomeClientecentrato, StringaProgressivo As String
        Dim Red, Green, Blue As String
        Dim PuntaNomeClientecentrato As Integer
        Dim R_Appcnfin, G_Appcnfin, B_Appcnfin As Integer
        Dim TipoColoreStringa1 As String
        ' IndiceAlloggio numbers the records inside one room. VerificaMovimenti chooses between
        ' painting a cell and blanking it. N1 is the day slot, from 1 to 31.
        Dim IndiceAlloggio, N1, VerificaMovimenti As Integer
        Dim VecchioNumeroCamera As String
        ' SalvaWD, SalvaWM and SalvaWY keep the arrival date across the availability walk.
        ' UltimoMese flags that the final month has just been processed.
        Dim SalvaWD, SalvaWM, SalvaWY, UltimoMese As Integer
        Dim LibereGiorno, OccupateGiorno, NumeroComponenti, QuantitaTipo, NumeroHotelCliente As Integer
        Dim AnnoMese, Libere As String
        ' These four strings keep their content from one record to the next. When an availability
        ' row already exists they are reloaded from it before use.
        Dim Confermate As String = ""
        Dim Opzionate As String = ""
        Dim Occupate As String = ""
        Dim Allotment As String = ""
        '
        DBTIPICAM = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") & "TipiCamere.mdb")
        ' Gives the Quantita of each room type, found by its Sigla.
        RSTIPICAM = DBTIPICAM.OpenRecordset("TipiCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)
        DBNumeri = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") & "NumeriCamere.mdb")
        ' Maps each room number to its TipoCamera, which is used below to find the availability
        ' row and the quantity.
        rsNumeroCamera = DBNumeri.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' DMon, RMon and RDis are module-level and are closed only at the end, so they are still
        ' open while RipristinoDisponibilita2 and RipristinoDisponibilita3 run.
        DMon = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") & "Disponibilita.mdb")
        RMon = DMon.OpenRecordset("Monitor", DAO.RecordsetTypeEnum.dbOpenDynaset)
        RDis = DMon.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)
        '
        ND = 1
        ' Set to 1, which takes the painting branch of every cell write below instead of the
        ' blanking branch.
        VerificaMovimenti = 1
        ' Empty, so the first record found always counts as a new room and restarts
        ' IndiceAlloggio.
        VecchioNumeroCamera = ""
        IndiceAlloggio = 1

        DBSC = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") & "Scheda_Cliente.mdb") '     Apre l'archivio
        'costruisco il recs per poter arrivare piu veloce alla fine del lavoro
        If InStr(ActivePwd, "|") > 0 Then
            ' When ActivePwd holds "|", rooms are walked from the highest NumeroProgressivo down.
            ' Every record paints in that case, so on overlapping days the record processed last
            ' overwrites the cells, and in this order that is the lowest NumeroProgressivo.
            RSSC = DBSC.OpenRecordset("SELECT * FROM Scheda_Cliente ORDER BY NumeroCamera, NumeroProgressivo DESC", DAO.RecordsetTypeEnum.dbOpenDynaset)
        Else
            RSSC = DBSC.OpenRecordset("SELECT * FROM Scheda_Cliente ORDER BY NumeroCamera, NumeroProgressivo ASC", DAO.RecordsetTypeEnum.dbOpenDynaset)
        End If

        DBDIT = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") & "Ditta_Intestataria.mdb") '     Apre l'archivio
        ' Searched below by CodiceCliente equal to the guest's NumeroProgressivo, to find the
        ' company the stay is billed to.
        RSDIT = DBDIT.OpenRecordset("Ditta_Intestataria", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' Scatta il loop solo sui dati degli occupanti
        RSSC.FindFirst("NumeroHotel = " & HotelRif & " and NumeroProgressivo > 0 and Partito = 'N'")
        ' FindFirst and FindNext use the same criteria, so each hotel record still in house is
        ' visited once in sort order. Records that have left, or that belong to another hotel, are
        ' skipped and are neither renumbered nor counted.
        While Not RSSC.NoMatch
            ' Trim keeps trailing spaces from splitting one room into two. Only the records that
            ' match the search are counted, so the first in-house record of a room gets 1.
            If VecchioNumeroCamera <> Trim(RSSC.Fields("NumeroCamera").Value) Then
                'se cambia camera, parte il contatore degli alloggi
                IndiceAlloggio = 1
                VecchioNumeroCamera = Trim(RSSC.Fields("NumeroCamera").Value)
            End If
            ' The Edit opened here is committed by the Update at the end of the loop body for
            ' every visited record, including records that do not paint.
            RSSC.Edit()
            RSSC.Fields("NumeroComponente").Value = IndiceAlloggio
            IndiceAlloggio = IndiceAlloggio + 1
            ' Only component 1 of each room paints the grid, unless ActivePwd holds "|", in which
            ' case every record does. Only records whose Partito is "N" are numbered and painted.
            If (RSSC.Fields("NumeroComponente").Value = 1 Or InStr(ActivePwd, "|") > 0) And RSSC.Fields("Partito").Value = "N" Then
                ' =========================================================
                'Trova il colore dell'agenzia/ditta o del tipo di cliente
                ' =========================================================
                RSDIT.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RSSC.Fields("NumeroProgressivo").Value)

                ' The colour search is a fallback chain that stops at the first hit. It tries the
                ' company's DOCCUP colour, then the agency's AOCCUP colour, then a TOCCUP colour
                ' for the client type, then the general OCCUP colour, and finally white. For
                ' example, a billed stay whose company has no DOCCUP row but whose agency has an
                ' AOCCUP row takes the agency colour.
                If Not RSDIT.NoMatch Then
                    ' Ditta intestataria

                    RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'DOCCUP' and Utente = 'SFONDO' and Codice = " & RSDIT.Fields("CodiceDittaAbituale").Value)

                    If Not RSCMC.NoMatch Then
                        R_Appcnfin = RSCMC.Fields("R").Value
                        G_Appcnfin = RSCMC.Fields("G").Value
                        B_Appcnfin = RSCMC.Fields("B").Value
                    Else
                        RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'AOCCUP' and Utente = 'SFONDO' and Codice = " & RSSC.Fields("CodiceAgenzia").Value)
                        If Not RSCMC.NoMatch Then
                            R_Appcnfin = RSCMC.Fields("R").Value
                            G_Appcnfin = RSCMC.Fields("G").Value
                            B_Appcnfin = RSCMC.Fields("B").Value
                        Else
                            ' Apostrophes are doubled so that a client type containing one stays a
                            ' valid string literal in the DAO criteria. For TOCCUP rows the type
                            ' is matched in Utente and Codice is 0.
                            RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'TOCCUP' and Utente = '" & Replace(RSSC.Fields("TipoCliente").Value, "'", "''") & "' and Codice = 0")
                            If Not RSCMC.NoMatch Then
                                R_Appcnfin = RSCMC.Fields("R").Value
                                G_Appcnfin = RSCMC.Fields("G").Value
                                B_Appcnfin = RSCMC.Fields("B").Value
                            Else
                                RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'OCCUP' and Utente = 'SFONDO' and Codice = 0")
                                If Not RSCMC.NoMatch Then
                                    R_Appcnfin = RSCMC.Fields("R").Value
                                    G_Appcnfin = RSCMC.Fields("G").Value
                                    B_Appcnfin = RSCMC.Fields("B").Value
                                Else
                                    ' White is used when no colour row of any kind exists for this
                                    ' hotel.
                                    R_Appcnfin = 255
                                    G_Appcnfin = 255
                                    B_Appcnfin = 255
                                End If
                            End If
                        End If
                    End If

                Else
                    ' Without a billing company, the chain starts from the agency colour and then
                    ' falls back in the same order as above.
                    RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'AOCCUP' and Utente = 'SFONDO' and Codice = " & RSSC.Fields("CodiceAgenzia").Value)
                    If Not RSCMC.NoMatch Then
                        R_Appcnfin = RSCMC.Fields("R").Value
                        G_Appcnfin = RSCMC.Fields("G").Value
                        B_Appcnfin = RSCMC.Fields("B").Value
                    Else
                        RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'TOCCUP' and Utente = '" & Replace(RSSC.Fields("TipoCliente").Value, "'", "''") & "' and Codice = 0")
                        If Not RSCMC.NoMatch Then
                            R_Appcnfin = RSCMC.Fields("R").Value
                            G_Appcnfin = RSCMC.Fields("G").Value
                            B_Appcnfin = RSCMC.Fields("B").Value
                        Else
                            RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'OCCUP' and Utente = 'SFONDO' and Codice = 0")
                            If Not RSCMC.NoMatch Then
                                R_Appcnfin = RSCMC.Fields("R").Value
                                G_Appcnfin = RSCMC.Fields("G").Value
                                B_Appcnfin = RSCMC.Fields("B").Value
                            Else
                                R_Appcnfin = 255
                                G_Appcnfin = 255
                                B_Appcnfin = 255
                            End If
                        End If
                    End If
                End If
                '
                StringaProgressivo = Space(5 - Len(Trim(Str(RSSC.Fields("NumeroProgressivo").Value)))) & Trim(Str(RSSC.Fields("NumeroProgressivo").Value))
                ' A non-blank value that CercaTipoColore derives from Commento is looked up as a
                ' TOCCUP Utente. If it is found, it replaces whatever colour the chain above
                ' chose.
                TipoColoreStringa1 = Trim(CercaTipoColore(RSSC.Fields("Commento").Value))
                If Trim(TipoColoreStringa1) > "" Then
                    RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'TOCCUP' and Utente = '" & Replace(TipoColoreStringa1, "'", "''") & "' and Codice = 0")
                    If Not RSCMC.NoMatch Then
                        R_Appcnfin = RSCMC.Fields("R").Value
                        G_Appcnfin = RSCMC.Fields("G").Value
                        B_Appcnfin = RSCMC.Fields("B").Value
                    End If
                End If
                ' The leading space separates the name from the previous guest's cells. The name
                ' is then cut into 3-character pieces, one per day, and repeats across a long
                ' stay.
                NomeClientecentrato = " " & Trim(RSSC.Fields("NomeCliente").Value)
                ' Padded to whole 3-character slots: a shorter last slot shortened Cliente and moved
                ' the days after it.
                NomeClientecentrato = NomeClientecentrato & Space((3 - Len(NomeClientecentrato) Mod 3) Mod 3)
                ' The pointer moves 3 characters per painted day and wraps back to 1 past the end.
                ' For example, " Bianchi" is padded to 9 characters and shows " Bi", "anc", "hi ",
                ' then " Bi" again.
                PuntaNomeClientecentrato = 1
                '
                ' calcola le date da trattare
                DataArrivoCliente = RSSC.Fields("DataArrivo").Value
                DataPartenzaCliente = RSSC.Fields("DataPartenza").Value
                ' Dates are yyyyMMdd, so for example 20240315 gives WY 2024, WM 3 and WD 15 (the
                ' month is characters 5 and 6).
                WD = CInt(Right(DataArrivoCliente, 2))
                WM = CInt(Mid$(DataArrivoCliente, 5, 2))
                WY = CInt(Left(DataArrivoCliente, 4))
                DD = CInt(Right(DataPartenzaCliente, 2))
                DM = CInt(Mid$(DataPartenzaCliente, 5, 2))
                DY = CInt(Left(DataPartenzaCliente, 4))
                '
                StatoMonitor = "O"
                ' ==========================================================================
                '   Write the room statuses
                ' ==========================================================================
                If WY = DY And WM = DM And WD = DD Then
                    ' A stay that arrives and departs on the same day gets only its arrival cell
                    ' painted here, because the Do Until loop below exits at once when the dates
                    ' are equal.
                    RMon.FindFirst("NumeroHotel = " & RSSC.Fields("NumeroHotel").Value & " and AMC = '" & WY & Format(WM, "00") & Replace(Trim(RSSC.Fields("NumeroCamera").Value), "'", "''") & "'")
                    If Not RMon.NoMatch Then
                        RMon.Edit()
                    Else
                        ' A new row is blank and fixed-width: Uso has 1 character per day, Codice
                        ' 5, and Cliente and each colour 3, for 31 days. The splices below rely on
                        ' these exact lengths.
                        RMon.AddNew()
                        RMon.Fields("NumeroHotel").Value = RSSC.Fields("NumeroHotel").Value
                        RMon.Fields("AMC").Value = WY & CreaStringa(2 - Len(WM.ToString.Trim), "0") & WM.ToString.Trim & Trim(RSSC.Fields("NumeroCamera").Value)
                        RMon.Fields("Uso").Value = Space(31)
                        RMon.Fields("Codice").Value = Space(31 * 5) 'gestione codici doppi
                        RMon.Fields("Cliente").Value = Space(31 * 3) 'gestione nomi lunghi
                        RMon.Fields("Red").Value = Space(3 * 31)
                        RMon.Fields("Green").Value = Space(3 * 31)
                        RMon.Fields("Blue").Value = Space(3 * 31)
                        ' In DAO, after AddNew and Update the current record is not the new row,
                        ' so the row is searched again and then opened with Edit.
                        RMon.Update(1, 0)
                        RMon.FindFirst("NumeroHotel = " & RSSC.Fields("NumeroHotel").Value & " and AMC = '" & WY & Format(WM, "00") & Replace(Trim(RSSC.Fields("NumeroCamera").Value), "'", "''") & "'")
                        RMon.Edit()
                    End If

                    AppUsoIn = RMon.Fields("Uso").Value
                    AppCodIn = RMon.Fields("Codice").Value
                    AppClIn = RMon.Fields("Cliente").Value
                    Red = RMon.Fields("Red").Value
                    Green = RMon.Fields("Green").Value
                    Blue = RMon.Fields("Blue").Value

                    N1 = WD ' N1 = posizione nella camera del giorno di inizio permanenza
                    ' With VerificaMovimenti at 0 the day's cells are blanked, with Codice set to
                    ' "00000". Otherwise they are painted with this guest's data.
                    If VerificaMovimenti = 0 Then
                        ' Each write replaces exactly one slot: the part before the slot, the new
                        ' piece, and the part after it. For N1 = 15 in Codice that is 70 + 5 + 80
                        ' = 155 characters, so the row length holds only while every inserted
                        ' piece has the slot's width.
                        AppUsoIn = Left(AppUsoIn, N1 - 1) & " " & Right(AppUsoIn, 31 - N1)
                        AppCodIn = Left(AppCodIn, (N1 - 1) * 5) & "00000" & Right(AppCodIn, (31 - N1) * 5)
                        AppClIn = Left(AppClIn, (N1 - 1) * 3) & "   " & Right(AppClIn, (31 - N1) * 3)
                        Red = Left(Red, (N1 - 1) * 3) & "   " & Right(Red, (31 - N1) * 3)
                        Green = Left(Green, (N1 - 1) * 3) & "   " & Right(Green, (31 - N1) * 3)
                        Blue = Left(Blue, (N1 - 1) * 3) & "   " & Right(Blue, (31 - N1) * 3)
                    Else
                        AppUsoIn = Left(AppUsoIn, N1 - 1) & StatoMonitor & Right(AppUsoIn, 31 - N1)
                        ' StringaProgressivo is NumeroProgressivo right-aligned in 5 characters,
                        ' for example 42 becomes "   42". The number must fit in five characters
                        ' to keep Codice at 155.
                        AppCodIn = Left(AppCodIn, (N1 - 1) * 5) & StringaProgressivo & Right(AppCodIn, (31 - N1) * 5)
                        AppClIn = Left(AppClIn, (N1 - 1) * 3) & Mid$(NomeClientecentrato, PuntaNomeClientecentrato, 3) & Right(AppClIn, (31 - N1) * 3)
                        ' Format "000" pads each colour component to its 3-character slot, for
                        ' example 7 becomes "007".
                        Red = Left(Red, (N1 - 1) * 3) & Format(R_Appcnfin, "000") & Right(Red, (31 - N1) * 3)
                        Green = Left(Green, (N1 - 1) * 3) & Format(G_Appcnfin, "000") & Right(Green, (31 - N1) * 3)
                        Blue = Left(Blue, (N1 - 1) * 3) & Format(B_Appcnfin, "000") & Right(Blue, (31 - N1) * 3)
                    End If
                    RMon.Fields("Uso").Value = AppUsoIn
                    RMon.Fields("Codice").Value = AppCodIn
                    RMon.Fields("Cliente").Value = AppClIn
                    RMon.Fields("Red").Value = Red
                    RMon.Fields("Green").Value = Green
                    RMon.Fields("Blue").Value = Blue
                    RMon.Update(1, 0)
                End If
                ' Each pass edits one Monitor row, which is one month, and the departure day
                ' itself is never painted. The loop ends only when the walk reaches the departure
                ' date, so the departure must not come before the arrival.
                Do Until (WY = DY And WM = DM And WD = DD)
                    RMon.FindFirst("NumeroHotel = " & RSSC.Fields("NumeroHotel").Value & " and AMC = '" & WY & Format(WM, "00") & Replace(Trim(RSSC.Fields("NumeroCamera").Value), "'", "''") & "'")
                    If Not RMon.NoMatch Then
                        RMon.Edit()
                    Else
                        RMon.AddNew()
                        RMon.Fields("NumeroHotel").Value = RSSC.Fields("NumeroHotel").Value
                        RMon.Fields("AMC").Value = WY & CreaStringa(2 - Len(WM.ToString.Trim), "0") & WM.ToString.Trim & Trim(RSSC.Fields("NumeroCamera").Value)
                        RMon.Fields("Uso").Value = Space(31)
                        RMon.Fields("Codice").Value = Space(31 * 5)
                        RMon.Fields("Cliente").Value = Space(31 * 3)
                        RMon.Fields("Red").Value = Space(3 * 31)
                        RMon.Fields("Green").Value = Space(3 * 31)
                        RMon.Fields("Blue").Value = Space(3 * 31)
                        RMon.Update(1, 0)
                        RMon.FindFirst("NumeroHotel = " & RSSC.Fields("NumeroHotel").Value & " and AMC = '" & WY & Format(WM, "00") & Replace(Trim(RSSC.Fields("NumeroCamera").Value), "'", "''") & "'")
                        RMon.Edit()
                    End If

                    AppUsoIn = RMon.Fields("Uso").Value
                    AppCodIn = RMon.Fields("Codice").Value
                    AppClIn = RMon.Fields("Cliente").Value
                    Red = RMon.Fields("Red").Value
                    Green = RMon.Fields("Green").Value
                    Blue = RMon.Fields("Blue").Value
                    'whenever the month period is not completely filled
                    If WY = DY And WM = DM Then
                        ' In the departure month, days WD to DD-1 are painted. For example, a stay
                        ' from 20240128 to 20240203 paints Jan 28–31 in the first pass and Feb 1–2
                        ' in this pass.
                        For N1 = WD To DD - 1
                            If VerificaMovimenti = 0 Then
                                AppUsoIn = Left(AppUsoIn, N1 - 1) & " " & Right(AppUsoIn, 31 - N1)
                                AppCodIn = Left(AppCodIn, (N1 - 1) * 5) & "00000" & Right(AppCodIn, (31 - N1) * 5)
                                AppClIn = Left(AppClIn, (N1 - 1) * 3) & "   " & Right(AppClIn, (31 - N1) * 3)
                                Red = Left(Red, (N1 - 1) * 3) & "   " & Right(Red, (31 - N1) * 3)
                                Green = Left(Green, (N1 - 1) * 3) & "   " & Right(Green, (31 - N1) * 3)
                                Blue = Left(Blue, (N1 - 1) * 3) & "   " & Right(Blue, (31 - N1) * 3)
                            Else
                                AppUsoIn = Left(AppUsoIn, N1 - 1) & StatoMonitor & Right(AppUsoIn, 31 - N1)
                                AppCodIn = Left(AppCodIn, (N1 - 1) * 5) & StringaProgressivo & Right(AppCodIn, (31 - N1) * 5)
                                AppClIn = Left(AppClIn, (N1 - 1) * 3) & Mid$(NomeClientecentrato, PuntaNomeClientecentrato, 3) & Right(AppClIn, (31 - N1) * 3)
                                Red = Left(Red, (N1 - 1) * 3) & Format(R_Appcnfin, "000") & Right(Red, (31 - N1) * 3)
                                Green = Left(Green, (N1 - 1) * 3) & Format(G_Appcnfin, "000") & Right(Green, (31 - N1) * 3)
                                Blue = Left(Blue, (N1 - 1) * 3) & Format(B_Appcnfin, "000") & Right(Blue, (31 - N1) * 3)
                            End If
                            ' The name pointer is not reset per month, so the name pieces continue
                            ' smoothly across a month boundary.
                            PuntaNomeClientecentrato = PuntaNomeClientecentrato + 3
                            If PuntaNomeClientecentrato > Len(NomeClientecentrato) Then PuntaNomeClientecentrato = 1
                        Next
                        ' Setting WD to DD makes the Do Until condition true, which ends the walk
                        ' after this row is written.
                        WD = DD
                        'month is fully filled
                    Else
                        ' GiorniMese is shared, and its February entry is set for the year being
                        ' walked before it is used as the month's last day.
                        If Bisestile(WY) And WM = 2 Then GiorniMese(2) = 29 Else GiorniMese(2) = 28

                        For N1 = WD To GiorniMese(WM)
                            If VerificaMovimenti = 0 Then
                                AppUsoIn = Left(AppUsoIn, N1 - 1) & " " & Right(AppUsoIn, 31 - N1)
                                AppCodIn = Left(AppCodIn, (N1 - 1) * 5) & "00000" & Right(AppCodIn, (31 - N1) * 5)
                                AppClIn = Left(AppClIn, (N1 - 1) * 3) & "   " & Right(AppClIn, (31 - N1) * 3)
                                Red = Left(Red, (N1 - 1) * 3) & "   " & Right(Red, (31 - N1) * 3)
                                Green = Left(Green, (N1 - 1) * 3) & "   " & Right(Green, (31 - N1) * 3)
                                Blue = Left(Blue, (N1 - 1) * 3) & "   " & Right(Blue, (31 - N1) * 3)
                            Else
                                AppUsoIn = Left(AppUsoIn, N1 - 1) & StatoMonitor & Right(AppUsoIn, 31 - N1)
                                AppCodIn = Left(AppCodIn, (N1 - 1) * 5) & StringaProgressivo & Right(AppCodIn, (31 - N1) * 5)
                                AppClIn = Left(AppClIn, (N1 - 1) * 3) & Mid$(NomeClientecentrato, PuntaNomeClientecentrato, 3) & Right(AppClIn, (31 - N1) * 3)
                                Red = Left(Red, (N1 - 1) * 3) & Format(R_Appcnfin, "000") & Right(Red, (31 - N1) * 3)
                                Green = Left(Green, (N1 - 1) * 3) & Format(G_Appcnfin, "000") & Right(Green, (31 - N1) * 3)
                                Blue = Left(Blue, (N1 - 1) * 3) & Format(B_Appcnfin, "000") & Right(Blue, (31 - N1) * 3)
                            End If
                            PuntaNomeClientecentrato = PuntaNomeClientecentrato + 3
                            If PuntaNomeClientecentrato > Len(NomeClientecentrato) Then PuntaNomeClientecentrato = 1
                        Next
                        'after filling, changes the next month. 
                        'if the last month has been reached, change the next year
                        WD = 1
                        ' The walk moves on to day 1 of the next month, and December rolls over
                        ' into January of the following year.
                        WM = WM + 1
                        If WM > 12 Then
                            WM = 1
                            WY = WY + 1
                        End If
                    End If
                    '
                    RMon.Fields("Uso").Value = AppUsoIn
                    ' The row edited in this pass is written back before WY, WM and WD point to
                    ' the next month's row.
                    RMon.Fields("Codice").Value = AppCodIn
                    RMon.Fields("Cliente").Value = AppClIn
                    RMon.Fields("Red").Value = Red
                    RMon.Fields("Green").Value = Green
                    RMon.Fields("Blue").Value = Blue
                    RMon.Update(1, 0)
                    '
                Loop
                ' ==========================================================================
                '   Aggiorna la disponibilità per tipo di camera
                ' ==========================================================================
                NumeroHotelCliente = RSSC.Fields("NumeroHotel").Value
                ' The dates are parsed again because the painting walk has already moved WD, WM
                ' and WY to the departure date.
                WD = Val(Right(RSSC.Fields("DataArrivo").Value, 2))
                WM = Val(Mid$(RSSC.Fields("DataArrivo").Value, 5, 2))
                WY = Val(Left(RSSC.Fields("DataArrivo").Value, 4))
                DD = Val(Right(RSSC.Fields("DataPartenza").Value, 2))
                DM = Val(Mid$(RSSC.Fields("DataPartenza").Value, 5, 2))
                DY = Val(Left(RSSC.Fields("DataPartenza").Value, 4))
                ' l'ultimo giorno occupato è quello prima della partenza
                DD = DD - 1
                ' When the last night falls at the end of the previous month, the walk steps back
                ' a month. For example, departure 20240301 gives DD 0, then DM 2, and 2024 is a
                ' leap year so DD is 29. January steps back to December of the previous year.
                If DD = 0 Then
                    DM = DM - 1
                    If DM = 0 Then
                        DM = 12
                        DY = DY - 1
                    End If
                    If Bisestile(DY) And DM = 2 Then GiorniMese(2) = 29 Else GiorniMese(2) = 28
                    DD = GiorniMese(DM)
                End If
                ' The arrival is saved so it can be restored after the availability walk moves WD,
                ' WM and WY.
                SalvaWD = WD
                SalvaWM = WM
                SalvaWY = WY
                UltimoMese = DD
                ' The room's type comes from NumeriCamere, and its quantity from TipiCamere by
                ' that type's Sigla. Both searches are expected to find a record.
                rsNumeroCamera.FindFirst("NumeroHotel = " & NumeroHotelCliente & " and NumeroCamera = '" & Replace(Trim(RSSC.Fields("NumeroCamera").Value), "'", "''") & "'")
                RSTIPICAM.FindFirst("NumeroHotel = " & NumeroHotelCliente & " and Sigla = '" & Replace(Trim(rsNumeroCamera.Fields("TipoCamera").Value), "'", "''") & "'")
                ' StatoMonitor is reused here to hold the room type code, which forms the end of
                ' the AMT key.
                StatoMonitor = Trim(rsNumeroCamera.Fields("TipoCamera").Value)
                ' One room is counted per record that reaches this point. When ActivePwd holds
                ' "|", every record in a room reaches it, so each occupant is counted.
                NumeroComponenti = 1
                QuantitaTipo = RSTIPICAM.Fields("Quantita").Value
                ' And binds tighter than Or, so the walk continues while (WY, WM, WD) is on or
                ' before (DY, DM, DD). A same-day stay has its last night before its arrival and
                ' never enters the loop.
                While WY < DY Or WY = DY And WM < DM Or WY = DY And WM = DM And WD < DD Or WY = DY And WM = DM And WD = DD
                    ' AnnoMese is the year plus a two-digit month, for example 2024 and 3 give
                    ' "202403".
                    AnnoMese = Trim(Str(WY))
                    If WM < 10 Then
                        AnnoMese = AnnoMese & "0" & Trim(Str(WM))
                    Else
                        AnnoMese = AnnoMese & Trim(Str(WM))
                    End If
                    ' Availability rows are keyed by AnnoMese followed by the room type code.
                    RDis.FindFirst("NumeroHotel = " & NumeroHotelCliente & " and AMT = '" & AnnoMese & Replace(StatoMonitor, "'", "''") & "'")
                    If RDis.NoMatch Then
                        RDis.AddNew()
                        RDis.Fields("NumeroHotel").Value = NumeroHotelCliente
                        RDis.Fields("AMT").Value = AnnoMese & StatoMonitor
                        ' Libere starts as 155 spaces so that each 5-character day slot can be
                        ' spliced in. Every day gets the type's Quantita right-aligned, for
                        ' example 12 becomes "   12". The other counters are written as "    0"
                        ' slot by slot.
                        Libere = Space(155)
                        For N1 = 1 To 31
                            Libere = Left(Libere, (N1 - 1) * 5) & Space(5 - Len(Trim(Str(QuantitaTipo)))) & Trim(Str(QuantitaTipo)) & Right(Libere, (31 - N1) * 5)
                            Occupate = Left(Occupate, (N1 - 1) * 5) & "    0" & Right(Occupate, (31 - N1) * 5)
                            Confermate = Left(Confermate, (N1 - 1) * 5) & "    0" & Right(Confermate, (31 - N1) * 5)
                            Opzionate = Left(Opzionate, (N1 - 1) * 5) & "    0" & Right(Opzionate, (31 - N1) * 5)
                            Allotment = Left(Allotment, (N1 - 1) * 5) & "    0" & Right(Allotment, (31 - N1) * 5)
                        Next
                        RDis.Fields("Libere").Value = Libere
                        RDis.Fields("Occupate").Value = Occupate
                        RDis.Fields("Confermate").Value = Confermate
                        RDis.Fields("Opzionate").Value = Opzionate
                        RDis.Fields("Allotment").Value = Allotment
                    Else
                        RDis.Edit()
                        ' For an existing row, all five counters are loaded so that the ones not
                        ' changed here are written back as they were.
                        Libere = RDis.Fields("Libere").Value
                        Occupate = RDis.Fields("Occupate").Value
                        Confermate = RDis.Fields("Confermate").Value
                        Opzionate = RDis.Fields("Opzionate").Value
                        Allotment = RDis.Fields("Allotment").Value
                    End If
                    ' ultimo mese della permanenza
                    If WY = DY And WM = DM Then
                        ' The final month covers WD to DD inclusive, because DD already holds the
                        ' last occupied night.
                        For N1 = WD To DD
                            ' Slot N1 starts at character 1 + (N1-1)*5. For example, day 3 is read
                            ' with Mid$ from character 11 for 5 characters.
                            LibereGiorno = Val(Mid$(Libere, 1 + (N1 - 1) * 5, 5))
                            OccupateGiorno = Val(Mid$(Occupate, 1 + (N1 - 1) * 5, 5))
                            ' ND at 1 books the room by subtracting from Libere and adding to
                            ' Occupate. Any other value gives it back.
                            If ND = 1 Then
                                LibereGiorno = LibereGiorno - NumeroComponenti
                                OccupateGiorno = OccupateGiorno + NumeroComponenti
                            Else
                                LibereGiorno = LibereGiorno + NumeroComponenti
                                OccupateGiorno = OccupateGiorno - NumeroComponenti
                            End If
                            ' The count is written back right-aligned in its slot. A negative
                            ' count, such as "-1", still fits in the 5 characters.
                            Libere = Left(Libere, (N1 - 1) * 5) & Space(5 - Len(Trim(Str(LibereGiorno)))) & Trim(Str(LibereGiorno)) & Right(Libere, (31 - N1) * 5)
                            Occupate = Left(Occupate, (N1 - 1) * 5) & Space(5 - Len(Trim(Str(OccupateGiorno)))) & Trim(Str(OccupateGiorno)) & Right(Occupate, (31 - N1) * 5)
                        Next
                        UltimoMese = 1
                        WD = DD
                    End If
                    ' mesi interi fino alla fine del mese
                    If WY = DY And WM < DM Or WY < DY Then
                        ' This block covers the months before the final one, each processed from
                        ' WD to its last day. It runs only when the final-month block above did
                        ' not run in this pass.
                        If Bisestile(WY) And WM = 2 Then GiorniMese(2) = 29 Else GiorniMese(2) = 28
                        For N1 = WD To GiorniMese(WM)
                            LibereGiorno = Val(Mid$(Libere, 1 + (N1 - 1) * 5, 5))
                            OccupateGiorno = Val(Mid$(Occupate, 1 + (N1 - 1) * 5, 5))
                            If ND = 1 Then
                                LibereGiorno = LibereGiorno - NumeroComponenti
                                OccupateGiorno = OccupateGiorno + NumeroComponenti
                            Else
                                LibereGiorno = LibereGiorno + NumeroComponenti
                                OccupateGiorno = OccupateGiorno - NumeroComponenti
                            End If
                            Libere = Left(Libere, (N1 - 1) * 5) & Space(5 - Len(Trim(Str(LibereGiorno)))) & Trim(Str(LibereGiorno)) & Right(Libere, (31 - N1) * 5)
                            Occupate = Left(Occupate, (N1 - 1) * 5) & Space(5 - Len(Trim(Str(OccupateGiorno)))) & Trim(Str(OccupateGiorno)) & Right(Occupate, (31 - N1) * 5)
                        Next
                        ' Cleared so that reaching day 1 of the final month is not mistaken for
                        ' having finished it.
                        UltimoMese = 0
                        WD = 1
                        WM = WM + 1
                        If WM > 12 Then
                            WM = 1
                            WY = WY + 1
                        End If
                    End If
                    ' Confermate, Opzionate and Allotment are written back unchanged, either as
                    ' read from the row or as built for a new row.
                    RDis.Fields("Libere").Value = Libere
                    RDis.Fields("Occupate").Value = Occupate
                    RDis.Fields("Confermate").Value = Confermate
                    RDis.Fields("Opzionate").Value = Opzionate
                    RDis.Fields("Allotment").Value = Allotment
                    RDis.Update(1, 0)
                    ' This stops the walk once the final month is done by making DD smaller than
                    ' WD. The flag is needed because in a stay from 20240130 to 20240202 (DD 1),
                    ' after January the dates also equal (1, 2, 2024) while UltimoMese is 0, and
                    ' February must still be counted.
                    If WD = DD And WM = DM And WY = DY And UltimoMese = 1 Then DD = WD - 1
                End While
                ' The arrival date is restored after the availability walk.
                WD = SalvaWD
                WM = SalvaWM
                WY = SalvaWY
            End If
            ' Commits the NumeroComponente renumbering, and any other change made to the record,
            ' for every record visited.
            RSSC.Update(1, 0)
            ' Continues from the current record with the same criteria, so the room ordering and
            ' the numbering above stay in step.
            RSSC.FindNext("NumeroHotel = " & HotelRif & " and NumeroProgressivo > 0 and Partito = 'N'")
        End While
        ' Only Scheda_Cliente is closed here. The other databases stay open for the calls that
        ' follow.
        DBSC.Close()
        ' RipristinoDisponibilita2 and RipristinoDisponibilita3 run only when the setting is "S".
        ' They receive Oggi and run while DMon, RMon and RDis are still open.
        If ParamGenerali(TM("Mantiene le camere partite")) = "S" Then
            Call RipristinoDisponibilita2(Oggi)
            Call RipristinoDisponibilita3(Oggi)
        End If
        DBDIT.Close()
        DBTIPICAM.Close()
        DBNumeri.Close()
        ' DBCMC is closed here even though it is not opened in this routine, so the caller's
        ' colour database does not stay open after the call.
        DBCMC.Close()
        DMon.Close()

    End Sub

End Module
