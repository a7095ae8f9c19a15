' Rebuilds, for guests of hotel HotelRif with Partito = 'S' and a DataPartenzaReale after Oggi,
' both the monthly room chart held in RMon and the monthly per-room-type availability counters
' held in RDis. The routine walks the matching Scheda_Cliente records in arrival, room and
' progressive order and renumbers NumeroComponente within each run of matches in one room. For the
' first record of each run it paints the stay day by day into RMon, then takes one room per night
' from Libere and adds it to Occupate in RDis. Both tables keep one row per month as fixed-width
' strings with one slot per day, so day d sits at offset (d - 1) times the slot width and every
' edit splices a slot in without changing the length. RMon, RDis, RSCMC, HotelRif and GiorniMese
' are used as they stand and must be ready before the call.
Partial Module SPHERA_Routine

    ''' <summary>
    ''' Oggi is compared as text with DataPartenzaReale, so it must use the same format as that
    ''' field for the "after today" test to order correctly; its quotes are doubled before it goes
    ''' into the criteria.
    ''' </summary>
    Sub RipristinoDisponibilita2(ByVal Oggi As String)

        'RICOSTRUZIONE DEL FILE "RIEPILOGO PER MESE" DEL RED PER LE DATE PASSATE
        Dim GRDite As DAO.Database
        Dim GRDit As DAO.Database
        Dim RSspo As DAO.Recordset
        ' The wGG/wM/wAG variables are the day, month and year of a moving cursor and the wNuovo
        ' ones the end date; they are Integers filled from the text dates by implicit conversion.
        Dim wGiornoOccupato As Integer, wAGOccupato As Integer, wMOccupato As Integer, wGGOccupato As Integer
        Dim wNuovoMOccupato As Integer, wNuovoAGOccupato As Integer, wNuovoGGOccupato As Integer
        Dim wCognome As String, wGiornoArrivo As String, wGiornoPartenza As String, wUsoAttuale As String, wCodiceAttuale As String, wClienteAttuale As String, wUsoSettimana As String
        Dim wUsoGiorno As String, wCodiceGiorno As String, wClienteGiorno As Integer, wRedAtt As String, wGreenAtt As String, wBlueAtt As String
        Dim Comodo As Integer, wComodo8 As Integer, wOccupateGiorno As Integer, wRedGiorno As Integer, wGreenGiorno As Integer, wBlueGiorno As Integer
        Dim IndiceAlloggio As Integer
        Dim Comodo9 As Integer
        Dim wOccupateLinea As String, wConfermateLinea As String, wAllotmentLinea As String, wLibereLinea As String, wOptionLinea As String
        Dim wAMT As String
        Dim wNumeroHotel As Integer, wNuovoGiornoArrivo As Integer, wNuovoMArrivo As Integer, wNuovoAGArrivo As Integer
        Dim wFineRaggiunta As Integer
        Dim wLibereGiorno As Integer, wQuantita As Integer
        Dim GRCli As DAO.Database
        Dim RSldc As DAO.Recordset
        Dim RSct As DAO.Recordset
        Dim VecchioNumeroCamera As String
        Dim Scelta As Integer
        Dim Grp As DAO.Database
        Dim RSGrp As DAO.Recordset

        ' These four day lines start empty and are only given content when a missing RDis row is
        ' created; otherwise they carry over the lines of the last RDis row read.
        wConfermateLinea = ""
        wOptionLinea = ""
        wOccupateLinea = ""
        wAllotmentLinea = ""

        ' TipiCamere supplies the Quantita of each room type and NumeriCamere maps a room number
        ' to its TipoCamera; both are needed for the availability pass.
        GRDite = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") + "TipiCamere.mdb")
        RSct = GRDite.OpenRecordset("TipiCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        GRDit = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") + "NumeriCamere.mdb")
        RSldc = GRDit.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' Comodo9 = 1 selects the branch that takes rooms from Libere and adds them to Occupate,
        ' and Scelta = 1 selects painting the chart rather than blanking it.
        Comodo9 = 1
        Scelta = 1
        VecchioNumeroCamera = ""
        ' IndiceAlloggio is the next NumeroComponente to hand out inside the current room run.
        IndiceAlloggio = 1
        GRCli = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") + "Scheda_Cliente.mdb")
        ' The arrival-first sort decides which matches are adjacent, and therefore which records
        ' share a room run and which one of them is painted.
        RSspo = GRCli.OpenRecordset("SELECT * FROM Scheda_Cliente ORDER BY DataArrivo, NumeroCamera, NumeroProgressivo ASC", DAO.RecordsetTypeEnum.dbOpenDynaset)

        Grp = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") + "Ditta_Intestataria.mdb")
        RSGrp = Grp.OpenRecordset("Ditta_Intestataria", DAO.RecordsetTypeEnum.dbOpenDynaset)

        'ricostruzione delle disponibilità prec 
        RSspo.FindFirst("NumeroHotel = " & HotelRif & " and Partito = 'S' and DataPartenzaReale > '" & Replace(Oggi, "'", "''") & "'")
        ' FindFirst and FindNext use the same criteria, so NoMatch ends the loop once the last
        ' qualifying record has been handled.
        While Not RSspo.NoMatch
            ' A change of room from the previous match starts a new run, restarting the numbering
            ' at 1.
            If VecchioNumeroCamera <> Trim(RSspo.Fields("NumeroCamera").Value) Then
                IndiceAlloggio = 1
                VecchioNumeroCamera = Trim(RSspo.Fields("NumeroCamera").Value)
            End If
            ' Every match is edited, not only the painted one; the Update at the end of the loop
            ' saves the new NumeroComponente.
            RSspo.Edit()
            RSspo.Fields("NumeroComponente").Value = IndiceAlloggio
            IndiceAlloggio += 1
            ' IndiceAlloggio was just incremented, so 2 means this record got NumeroComponente 1.
            ' Only the first record of each run of matches in one room is painted and counted; the
            ' others are only renumbered.
            If IndiceAlloggio = 2 And RSspo.Fields("Partito").Value = "S" Then
                ' The chart colour comes from the PARTE/SFONDO entry with Codice 0; without one
                ' the days are painted white (255, 255, 255).
                RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'PARTE' and Utente = 'SFONDO' and Codice = 0")
                If Not RSCMC.NoMatch Then
                    wRedGiorno = RSCMC.Fields("R").Value
                    wGreenGiorno = RSCMC.Fields("G").Value
                    wBlueGiorno = RSCMC.Fields("B").Value
                Else
                    wRedGiorno = 255
                    wGreenGiorno = 255
                    wBlueGiorno = 255
                End If
                ' NumeroProgressivo right-aligned in a 5-character slot: 42 becomes "   42".
                wCodiceGiorno = Space(5 - Len(Trim(Str(RSspo.Fields("NumeroProgressivo").Value)))) & Trim(Str(RSspo.Fields("NumeroProgressivo").Value))
                wUsoSettimana = Trim(CercaTipoColore(RSspo.Fields("Commento").Value))
                wCognome = " " & Trim(RSspo.Fields("NomeCliente").Value)
                ' Padded to whole 3-character slots: a shorter last slot shortened Cliente and moved
                ' the days after it.
                wCognome = wCognome & Space((3 - Len(wCognome) Mod 3) Mod 3)
                ' wClienteGiorno is the 1-based position of the next 3-character piece of wCognome
                ' to write into a day's Cliente slot.
                wClienteGiorno = 1

                ' Dates are read as yyyyMMdd text: the year is the first 4 characters, the month
                ' characters 5-6 and the day the last 2.
                wGiornoArrivo = RSspo.Fields("DataArrivo").Value
                wGiornoPartenza = RSspo.Fields("DataPartenza").Value
                wGGOccupato = Right(wGiornoArrivo, 2)
                wMOccupato = Mid(wGiornoArrivo, 5, 2)
                wAGOccupato = Left(wGiornoArrivo, 4)
                wNuovoGGOccupato = Right(wGiornoPartenza, 2)
                wNuovoMOccupato = Mid(wGiornoPartenza, 5, 2)
                wNuovoAGOccupato = Left(wGiornoPartenza, 4)
                ' "O" is written into each painted day's Uso slot.
                wUsoGiorno = "O"
                ' An arrival and departure on the same day still gets its single day painted,
                ' because the month loop below does not run when the two dates are equal.
                If wAGOccupato = wNuovoAGOccupato And wMOccupato = wNuovoMOccupato And wGGOccupato = wNuovoGGOccupato Then
                    ' The AMC key is year, 2-digit month and trimmed room number, so each room has
                    ' one chart row per month.
                    RMon.FindFirst("NumeroHotel = " & RSspo.Fields("NumeroHotel").Value & " and AMC = '" & wAGOccupato & Format(wMOccupato, "00") & Trim(RSspo.Fields("NumeroCamera").Value) & "'")
                    If Not RMon.NoMatch Then
                        RMon.Edit()
                    Else
                        ' A missing month row is created blank at full width: 31 one-character Uso
                        ' slots, 31 five-character Codice slots and 31 three-character Cliente,
                        ' Red, Green and Blue slots.
                        RMon.AddNew()
                        RMon.Fields("NumeroHotel").Value = RSspo.Fields("NumeroHotel").Value
                        RMon.Fields("AMC").Value = wAGOccupato & CreaStringa((2 - Len(wMOccupato.ToString.Trim)), "0") & wMOccupato.ToString.Trim & Trim(RSspo.Fields("NumeroCamera").Value)
                        RMon.Fields("Uso").Value = Space(31)
                        RMon.Fields("Codice").Value = Space(155)
                        RMon.Fields("Cliente").Value = Space(93)

                        RMon.Fields("Red").Value = Space(93)
                        RMon.Fields("Green").Value = Space(93)
                        RMon.Fields("Blue").Value = Space(93)

                        ' After AddNew and Update, DAO keeps the record that was current before
                        ' AddNew, so the new row is found again before Edit.
                        RMon.Update(1, False)
                        RMon.FindFirst("NumeroHotel = " & RSspo.Fields("NumeroHotel").Value & " and AMC = '" & wAGOccupato & Format(wMOccupato, "00") & Trim(RSspo.Fields("NumeroCamera").Value) & "'")
                        RMon.Edit()
                    End If
                    wUsoAttuale = RMon.Fields("Uso").Value
                    wCodiceAttuale = RMon.Fields("Codice").Value
                    wClienteAttuale = RMon.Fields("Cliente").Value
                    wRedAtt = RMon.Fields("Red").Value
                    wGreenAtt = RMon.Fields("Green").Value
                    wBlueAtt = RMon.Fields("Blue").Value

                    ' For day 5 the Uso slot is character 5, the Codice slot characters 21-25 and
                    ' the 3-character slots characters 13-15; Left keeps 4, 20 or 12 characters
                    ' and Right keeps 26, 130 or 78, so the lengths stay 31, 155 and 93.
                    wGiornoOccupato = wGGOccupato
                    ' Scelta = 0 blanks the day: a space in Uso, "00000" in Codice and spaces in
                    ' the other slots. Any other value writes the guest's code, name piece and
                    ' colour, with each colour as three digits.
                    If Scelta = 0 Then
                        wUsoAttuale = Left(wUsoAttuale, wGiornoOccupato - 1) & " " & Right(wUsoAttuale, 31 - wGiornoOccupato)
                        wCodiceAttuale = Left(wCodiceAttuale, (wGiornoOccupato - 1) * 5) & "00000" & Right(wCodiceAttuale, (31 - wGiornoOccupato) * 5)
                        wClienteAttuale = Left(wClienteAttuale, (wGiornoOccupato - 1) * 3) & "   " & Right(wClienteAttuale, (31 - wGiornoOccupato) * 3)

                        wRedAtt = Left(wRedAtt, (wGiornoOccupato - 1) * 3) & "   " & Right(wRedAtt, (31 - wGiornoOccupato) * 3)
                        wGreenAtt = Left(wGreenAtt, (wGiornoOccupato - 1) * 3) & "   " & Right(wGreenAtt, (31 - wGiornoOccupato) * 3)
                        wBlueAtt = Left(wBlueAtt, (wGiornoOccupato - 1) * 3) & "   " & Right(wBlueAtt, (31 - wGiornoOccupato) * 3)
                    Else
                        wUsoAttuale = Left(wUsoAttuale, wGiornoOccupato - 1) & wUsoGiorno & Right(wUsoAttuale, 31 - wGiornoOccupato)
                        wCodiceAttuale = Left(wCodiceAttuale, (wGiornoOccupato - 1) * 5) & wCodiceGiorno & Right(wCodiceAttuale, (31 - wGiornoOccupato) * 5)
                        wClienteAttuale = Left(wClienteAttuale, (wGiornoOccupato - 1) * 3) & Mid(wCognome, wClienteGiorno, 3) & Right(wClienteAttuale, (31 - wGiornoOccupato) * 3)

                        wRedAtt = Left(wRedAtt, (wGiornoOccupato - 1) * 3) & Format(wRedGiorno, "000") & Right(wRedAtt, (31 - wGiornoOccupato) * 3)
                        wGreenAtt = Left(wGreenAtt, (wGiornoOccupato - 1) * 3) & Format(wGreenGiorno, "000") & Right(wGreenAtt, (31 - wGiornoOccupato) * 3)
                        wBlueAtt = Left(wBlueAtt, (wGiornoOccupato - 1) * 3) & Format(wBlueGiorno, "000") & Right(wBlueAtt, (31 - wGiornoOccupato) * 3)

                    End If
                    RMon.Fields("Uso").Value = wUsoAttuale
                    RMon.Fields("Codice").Value = wCodiceAttuale
                    RMon.Fields("Cliente").Value = wClienteAttuale
                    RMon.Fields("Red").Value = wRedAtt
                    RMon.Fields("Green").Value = wGreenAtt
                    RMon.Fields("Blue").Value = wBlueAtt
                    RMon.Update(1, False)
                End If

                ' One pass per calendar month from arrival to departure, with each pass editing
                ' that month's chart row.
                While Not ((wAGOccupato = wNuovoAGOccupato And wMOccupato = wNuovoMOccupato And wGGOccupato = wNuovoGGOccupato))
                    RMon.FindFirst("NumeroHotel = " & RSspo.Fields("NumeroHotel").Value & " and AMC = '" & wAGOccupato & Format(wMOccupato, "00") & Trim(RSspo.Fields("NumeroCamera").Value) & "'")
                    If Not RMon.NoMatch Then
                        RMon.Edit()
                    Else
                        RMon.AddNew()
                        RMon.Fields("NumeroHotel").Value = RSspo.Fields("NumeroHotel").Value
                        RMon.Fields("AMC").Value = wAGOccupato & CreaStringa((2 - Len(wMOccupato.ToString.Trim)), "0") & wMOccupato.ToString.Trim & Trim(RSspo.Fields("NumeroCamera").Value)
                        RMon.Fields("Uso").Value = Space(31)
                        RMon.Fields("Codice").Value = Space(155)
                        RMon.Fields("Cliente").Value = Space(93)
                        RMon.Fields("Red").Value = Space(93)
                        RMon.Fields("Green").Value = Space(93)
                        RMon.Fields("Blue").Value = Space(93)
                        RMon.Update(1, False)
                        RMon.FindFirst("NumeroHotel = " & RSspo.Fields("NumeroHotel").Value & " and AMC = '" & wAGOccupato & Format(wMOccupato, "00") & Trim(RSspo.Fields("NumeroCamera").Value) & "'")
                        RMon.Edit()
                    End If
                    wUsoAttuale = RMon.Fields("Uso").Value
                    wCodiceAttuale = RMon.Fields("Codice").Value
                    wClienteAttuale = RMon.Fields("Cliente").Value
                    wRedAtt = RMon.Fields("Red").Value
                    wGreenAtt = RMon.Fields("Green").Value
                    wBlueAtt = RMon.Fields("Blue").Value

                    ' In the departure month, days are painted up to the day before departure.
                    ' Setting the cursor day to the departure day then makes the dates equal and
                    ' ends the loop.
                    If wAGOccupato = wNuovoAGOccupato And wMOccupato = wNuovoMOccupato Then
                        For Comodo = wGGOccupato To wNuovoGGOccupato - 1
                            If Scelta = 0 Then
                                wUsoAttuale = Left(wUsoAttuale, Comodo - 1) & " " & Right(wUsoAttuale, 31 - Comodo)
                                wCodiceAttuale = Left(wCodiceAttuale, (Comodo - 1) * 5) & "00000" & Right(wCodiceAttuale, (31 - Comodo) * 5)
                                wClienteAttuale = Left(wClienteAttuale, (Comodo - 1) * 3) & "   " & Right(wClienteAttuale, (31 - Comodo) * 3)

                                wRedAtt = Left(wRedAtt, (Comodo - 1) * 3) & "   " & Right(wRedAtt, (31 - Comodo) * 3)
                                wGreenAtt = Left(wGreenAtt, (Comodo - 1) * 3) & "   " & Right(wGreenAtt, (31 - Comodo) * 3)
                                wBlueAtt = Left(wBlueAtt, (Comodo - 1) * 3) & "   " & Right(wBlueAtt, (31 - Comodo) * 3)
                            Else
                                wUsoAttuale = Left(wUsoAttuale, Comodo - 1) & wUsoGiorno & Right(wUsoAttuale, 31 - Comodo)
                                wCodiceAttuale = Left(wCodiceAttuale, (Comodo - 1) * 5) & wCodiceGiorno & Right(wCodiceAttuale, (31 - Comodo) * 5)
                                wClienteAttuale = Left(wClienteAttuale, (Comodo - 1) * 3) & Mid(wCognome, wClienteGiorno, 3) & Right(wClienteAttuale, (31 - Comodo) * 3)

                                wRedAtt = Left(wRedAtt, (Comodo - 1) * 3) & Format(wRedGiorno, "000") & Right(wRedAtt, (31 - Comodo) * 3)
                                wGreenAtt = Left(wGreenAtt, (Comodo - 1) * 3) & Format(wGreenGiorno, "000") & Right(wGreenAtt, (31 - Comodo) * 3)
                                wBlueAtt = Left(wBlueAtt, (Comodo - 1) * 3) & Format(wBlueGiorno, "000") & Right(wBlueAtt, (31 - Comodo) * 3)

                            End If
                            ' The name is spread over consecutive days 3 characters at a time and
                            ' starts again when it runs out: " Bianchi " gives " Bi", "anc", "hi
                            ' ", then " Bi" again.
                            wClienteGiorno = wClienteGiorno + 3
                            If wClienteGiorno > Len(wCognome) Then
                                wClienteGiorno = 1
                            End If
                        Next
                        wGGOccupato = wNuovoGGOccupato
                    Else
                        ' The shared GiorniMese table is adjusted for February in a leap year
                        ' before its length is used as the month's last day.
                        If Bisestile(wAGOccupato) And wMOccupato = 2 Then
                            GiorniMese(2) = 29
                        Else
                            GiorniMese(2) = 28
                        End If
                        ' In an earlier month the stay is painted from the cursor day to the
                        ' month's end, and the cursor then moves to day 1 of the next month,
                        ' rolling the year after December.
                        For Comodo = wGGOccupato To GiorniMese(wMOccupato)
                            If Scelta = 0 Then
                                wUsoAttuale = Left(wUsoAttuale, Comodo - 1) & " " & Right(wUsoAttuale, 31 - Comodo)
                                wCodiceAttuale = Left(wCodiceAttuale, (Comodo - 1) * 5) & "00000" & Right(wCodiceAttuale, (31 - Comodo) * 5)
                                wClienteAttuale = Left(wClienteAttuale, (Comodo - 1) * 3) & "   " & Right(wClienteAttuale, (31 - Comodo) * 3)

                                wRedAtt = Left(wRedAtt, (Comodo - 1) * 3) & "   " & Right(wRedAtt, (31 - Comodo) * 3)
                                wGreenAtt = Left(wGreenAtt, (Comodo - 1) * 3) & "   " & Right(wGreenAtt, (31 - Comodo) * 3)
                                wBlueAtt = Left(wBlueAtt, (Comodo - 1) * 3) & "   " & Right(wBlueAtt, (31 - Comodo) * 3)

                            Else
                                wUsoAttuale = Left(wUsoAttuale, Comodo - 1) & wUsoGiorno & Right(wUsoAttuale, 31 - Comodo)
                                wCodiceAttuale = Left(wCodiceAttuale, (Comodo - 1) * 5) & wCodiceGiorno & Right(wCodiceAttuale, (31 - Comodo) * 5)
                                wClienteAttuale = Left(wClienteAttuale, (Comodo - 1) * 3) & Mid(wCognome, wClienteGiorno, 3) & Right(wClienteAttuale, (31 - Comodo) * 3)

                                wRedAtt = Left(wRedAtt, (Comodo - 1) * 3) & Format(wRedGiorno, "000") & Right(wRedAtt, (31 - Comodo) * 3)
                                wGreenAtt = Left(wGreenAtt, (Comodo - 1) * 3) & Format(wGreenGiorno, "000") & Right(wGreenAtt, (31 - Comodo) * 3)
                                wBlueAtt = Left(wBlueAtt, (Comodo - 1) * 3) & Format(wBlueGiorno, "000") & Right(wBlueAtt, (31 - Comodo) * 3)

                            End If
                            wClienteGiorno = wClienteGiorno + 3
                            If wClienteGiorno > Len(wCognome) Then
                                wClienteGiorno = 1
                            End If
                        Next
                        ' wMOccupato and wGGOccupato are Integer: the lookups add the leading zero
                        ' with Format(..., "00").
                        wGGOccupato = 1
                        wMOccupato = wMOccupato + 1
                        If wMOccupato > 12 Then
                            wMOccupato = 1
                            wAGOccupato = wAGOccupato + 1
                        End If
                    End If

                    ' Each month's row is saved before the cursor moves on, since the next pass
                    ' may find or create a different row.
                    RMon.Fields("Uso").Value = wUsoAttuale
                    RMon.Fields("Codice").Value = wCodiceAttuale
                    RMon.Fields("Cliente").Value = wClienteAttuale
                    RMon.Fields("Red").Value = wRedAtt
                    RMon.Fields("Green").Value = wGreenAtt
                    RMon.Fields("Blue").Value = wBlueAtt
                    RMon.Update(1, False)
                End While

                ' The availability pass runs over the nights of the stay, from arrival through the
                ' day before departure.
                wNumeroHotel = RSspo.Fields("NumeroHotel").Value
                wGGOccupato = Val(Right(RSspo.Fields("DataArrivo").Value, 2))       'non suelto
                wMOccupato = Val(Mid(RSspo.Fields("DataArrivo").Value, 5, 2))       'non suelto
                wAGOccupato = Val(Left(RSspo.Fields("DataArrivo").Value, 4))       'non suelto
                wNuovoGGOccupato = Val(Right(RSspo.Fields("DataPartenza").Value, 2))    'non suelto
                wNuovoMOccupato = Val(Mid(RSspo.Fields("DataPartenza").Value, 5, 2))    'non suelto
                wNuovoAGOccupato = Val(Left(RSspo.Fields("DataPartenza").Value, 4))     'non suelto
                ' The last night is the day before departure, borrowing from the previous month
                ' when needed: 20240301 gives 29 February 2024, and 20250101 gives 31 December
                ' 2024.
                wNuovoGGOccupato = wNuovoGGOccupato - 1     'non suelto
                If wNuovoGGOccupato = 0 Then
                    wNuovoMOccupato = wNuovoMOccupato - 1
                    If wNuovoMOccupato = 0 Then
                        wNuovoMOccupato = 12
                        wNuovoAGOccupato = wNuovoAGOccupato - 1
                    End If
                    If Bisestile(wNuovoAGOccupato) And wNuovoMOccupato = 2 Then
                        GiorniMese(2) = 29
                    Else
                        GiorniMese(2) = 28
                    End If
                    wNuovoGGOccupato = GiorniMese(wNuovoMOccupato)
                End If
                ' The arrival date is saved here because the cursor variables are consumed by the
                ' loop; it is copied back after the loop.
                wNuovoGiornoArrivo = wGGOccupato        'non suelto
                wNuovoMArrivo = wMOccupato              'non suelto
                wNuovoAGArrivo = wAGOccupato          'non suelto
                wFineRaggiunta = wNuovoGGOccupato     'non suelto
                ' The room's type comes from NumeriCamere, and that type's Quantita from
                ' TipiCamere. From here on, wUsoGiorno holds the type code, not "O".
                RSldc.FindFirst("NumeroHotel = " & wNumeroHotel & " and NumeroCamera = '" & Trim(RSspo.Fields("NumeroCamera").Value) & "'")
                RSct.FindFirst("NumeroHotel = " & wNumeroHotel & " and Sigla = '" & Trim(RSldc.Fields("TipoCamera").Value) & "'")
                wUsoGiorno = Trim(RSldc.Fields("TipoCamera").Value)
                ' wComodo8 is the number of rooms moved per night, which is one for each painted
                ' record.
                wComodo8 = 1
                wQuantita = RSct.Fields("Quantita").Value
                ' The loop runs while the cursor is on or before the last night. For a same-day
                ' stay the last night falls before arrival, so no counters change.
                While wAGOccupato < wNuovoAGOccupato Or (wAGOccupato = wNuovoAGOccupato And wMOccupato < wNuovoMOccupato) Or (wAGOccupato = wNuovoAGOccupato And wMOccupato = wNuovoMOccupato And wGGOccupato < wNuovoGGOccupato) Or (wAGOccupato = wNuovoAGOccupato And wMOccupato = wNuovoMOccupato And wGGOccupato = wNuovoGGOccupato)
                    ' wAMT is the year followed by a 2-digit month: 2024 and 3 give "202403".
                    wAMT = Trim(Str(wAGOccupato))
                    If wMOccupato < 10 Then
                        wAMT = wAMT & "0" & Trim(Str(wMOccupato))
                    Else
                        wAMT = wAMT & Trim(Str(wMOccupato))
                    End If
                    ' Each RDis row holds one month for one room type, keyed by hotel and wAMT
                    ' followed by the type code.
                    RDis.FindFirst("NumeroHotel = " & wNumeroHotel & " and AMT = '" & wAMT & wUsoGiorno & "'")
                    If RDis.NoMatch Then
                        ' A new month row starts with every day's Libere set to the type's
                        ' Quantita, right-aligned in 5 characters, and zeros in the other lines.
                        RDis.AddNew()
                        RDis.Fields("NumeroHotel").Value = wNumeroHotel
                        RDis.Fields("AMT").Value = wAMT & wUsoGiorno
                        wLibereLinea = Space(155)
                        For Comodo = 1 To 31
                            wLibereLinea = Left(wLibereLinea, (Comodo - 1) * 5) & Space(5 - Len(Trim(Str(wQuantita)))) & Trim(Str(wQuantita)) & Right(wLibereLinea, (31 - Comodo) * 5)
                            ' Each of the 31 slots is overwritten with "    0". Lines that start
                            ' empty still end at 155 characters, because Right returns the whole
                            ' string when asked for more than it holds.
                            wOptionLinea = Left(wOptionLinea, (Comodo - 1) * 5) & "    0" & Right(wOptionLinea, (31 - Comodo) * 5)
                            wOccupateLinea = Left(wOccupateLinea, (Comodo - 1) * 5) & "    0" & Right(wOccupateLinea, (31 - Comodo) * 5)
                            wConfermateLinea = Left(wConfermateLinea, (Comodo - 1) * 5) & "    0" & Right(wConfermateLinea, (31 - Comodo) * 5)
                            wAllotmentLinea = Left(wAllotmentLinea, (Comodo - 1) * 5) & "    0" & Right(wAllotmentLinea, (31 - Comodo) * 5)
                        Next
                        RDis.Fields("Libere").Value = wLibereLinea
                        RDis.Fields("Occupate").Value = wOccupateLinea
                        RDis.Fields("Confermate").Value = wConfermateLinea
                        RDis.Fields("Opzionate").Value = wOptionLinea
                        RDis.Fields("Allotment").Value = wAllotmentLinea
                    Else
                        RDis.Edit()
                        ' An existing row's lines are edited in place, so counts already
                        ' subtracted by earlier guests are kept.
                        wLibereLinea = RDis.Fields("Libere").Value
                        wOccupateLinea = RDis.Fields("Occupate").Value
                        wConfermateLinea = RDis.Fields("Confermate").Value
                        wOptionLinea = RDis.Fields("Opzionate").Value
                        wAllotmentLinea = RDis.Fields("Allotment").Value
                    End If

                    ' In the last-night month, days from the cursor through the last night
                    ' inclusive are adjusted.
                    If wAGOccupato = wNuovoAGOccupato And wMOccupato = wNuovoMOccupato Then
                        For Comodo = wGGOccupato To wNuovoGGOccupato
                            ' Val reads each 5-character slot; the leading spaces of the padding
                            ' are ignored.
                            wLibereGiorno = Val(Mid(wLibereLinea, 1 + ((Comodo - 1) * 5), 5))
                            wOccupateGiorno = Val(Mid(wOccupateLinea, 1 + ((Comodo - 1) * 5), 5))
                            ' With Comodo9 = 1 one room leaves Libere and joins Occupate for the
                            ' night; the other branch undoes that.
                            If Comodo9 = 1 Then
                                wLibereGiorno = wLibereGiorno + (-wComodo8) 'wComodo8 qty
                                wOccupateGiorno = wOccupateGiorno + wComodo8 'wComodo8 qty
                            Else
                                wLibereGiorno = wLibereGiorno + wComodo8 'wComodo8 qty
                                wOccupateGiorno = wOccupateGiorno + (-wComodo8) 'wComodo8 qty
                            End If
                            ' The new count is written back right-aligned in 5 characters, so the
                            ' other slots keep their offsets.
                            wLibereLinea = Left(wLibereLinea, (Comodo - 1) * 5) & Space(5 - Len(Trim(Str(wLibereGiorno)))) & Trim(Str(wLibereGiorno)) & Right(wLibereLinea, (31 - Comodo) * 5)
                            wOccupateLinea = Left(wOccupateLinea, (Comodo - 1) * 5) & Space(5 - Len(Trim(Str(wOccupateGiorno)))) & Trim(Str(wOccupateGiorno)) & Right(wOccupateLinea, (31 - Comodo) * 5)
                        Next
                        ' wFineRaggiunta = 1 records that the last night has been processed; the
                        ' test after Update uses it to stop the loop.
                        wFineRaggiunta = 1
                        wGGOccupato = wNuovoGGOccupato
                    End If

                    ' For a month before the last-night month, days through the month's end are
                    ' adjusted, then the cursor moves to the 1st of the next month.
                    If (wAGOccupato = wNuovoAGOccupato And wMOccupato < wNuovoMOccupato) Or wAGOccupato < wNuovoAGOccupato Then
                        If Bisestile(wAGOccupato) And wMOccupato = 2 Then
                            GiorniMese(2) = 29
                        Else
                            GiorniMese(2) = 28
                        End If
                        For Comodo = wGGOccupato To GiorniMese(wMOccupato)
                            wLibereGiorno = Val(Mid(wLibereLinea, 1 + ((Comodo - 1) * 5), 5))
                            wOccupateGiorno = Val(Mid(wOccupateLinea, 1 + ((Comodo - 1) * 5), 5))
                            If Comodo9 = 1 Then
                                wLibereGiorno = wLibereGiorno + (-wComodo8) 'wComodo8 qty
                                wOccupateGiorno = wOccupateGiorno + wComodo8 'wComodo8 qty
                            Else
                                wLibereGiorno = wLibereGiorno + wComodo8 'wComodo8 qty
                                wOccupateGiorno = wOccupateGiorno + (-wComodo8) 'wComodo8 qty
                            End If
                            wLibereLinea = Left(wLibereLinea, (Comodo - 1) * 5) & Space(5 - Len(Trim(Str(wLibereGiorno)))) & Trim(Str(wLibereGiorno)) & Right(wLibereLinea, (31 - Comodo) * 5)
                            wOccupateLinea = Left(wOccupateLinea, (Comodo - 1) * 5) & Space(5 - Len(Trim(Str(wOccupateGiorno)))) & Trim(Str(wOccupateGiorno)) & Right(wOccupateLinea, (31 - Comodo) * 5)
                        Next
                        wFineRaggiunta = 0
                        wGGOccupato = 1
                        wMOccupato = wMOccupato + 1
                        If wMOccupato > 12 Then
                            wMOccupato = 1
                            wAGOccupato = wAGOccupato + 1
                        End If
                    End If

                    RDis.Fields("Libere").Value = wLibereLinea
                    RDis.Fields("Occupate").Value = wOccupateLinea
                    RDis.Fields("Confermate").Value = wConfermateLinea
                    RDis.Fields("Opzionate").Value = wOptionLinea
                    RDis.Fields("Allotment").Value = wAllotmentLinea
                    RDis.Update(1, False)
                    ' The loop test accepts equality, so without lowering the end date here the
                    ' loop would run again on the last-night month and adjust the same days once
                    ' more. Example: arrival 20240130 and departure 20240202 adjust 30-31 January,
                    ' then 1 February, then stop.
                    If wGGOccupato = wNuovoGGOccupato And wMOccupato = wNuovoMOccupato And wAGOccupato = wNuovoAGOccupato And wFineRaggiunta = 1 Then
                        wNuovoGGOccupato = wGGOccupato - 1
                    End If
                End While
                ' The cursor is reset to the arrival date held before the loop.
                wGGOccupato = wNuovoGiornoArrivo
                wMOccupato = wNuovoMArrivo
                wAGOccupato = wNuovoAGArrivo
            End If
            ' Saves the edit opened at the top of the loop for every match, whether or not it was
            ' painted.
            RSspo.Update(1, False)
            RSspo.FindNext("NumeroHotel = " & HotelRif & " and Partito = 'S' and DataPartenzaReale > '" & Replace(Oggi, "'", "''") & "'")
        End While

        ' Only the four databases opened here are closed; RMon, RDis and RSCMC, which the routine
        ' uses without opening, are left as they are.
        GRCli.Close()
        GRDite.Close()
        GRDit.Close()
        Grp.Close()

    End Sub

End Module
