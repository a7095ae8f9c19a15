' Rebuilds the monitor rows and the availability rows for the hotel in HotelRif from every active
' booking that departs after Oggi. Each qualifying booking header from Scheda_Prenotazione is read
' in turn. Its rooms from Camere_Prenotazione are first painted day by day into the monthly
' Monitor strings (status letter, booking code, three name characters and an RGB color). The same
' rooms are then counted into the monthly DisponibilitàTipi strings, where free rooms go down and
' the confirmed, optioned or allotment counter goes up. Both passes rely on module-level state
' such as HotelRif, the DMon/RMon/RDis handles, GiorniMese and ParamGenerali, and both keep one
' fixed-width slot per day of the month. When every booking is done the databases are closed and
' RipristinoDisponibilita1 is called with the same date.
Partial Module SPHERA_Routine

    ''' <summary>
    ''' Oggi is compared as text against DataPartenza, so it must use the same yyyymmdd layout as
    ''' the stored dates. For example "20240310" keeps a stay departing "20240311" and drops one
    ''' departing "20240310".
    ''' </summary>
    Public Sub RipristinoDisponibilita(ByVal Oggi As String)

        Dim DBT As DAO.Database
        Dim RST As DAO.Recordset
        Dim DBP, DBF, DBA As DAO.Database
        Dim RSP, RS, RSN, RSAlt, RSAlt1 As DAO.Recordset

        Dim GIni, MIni, AIni, GFin, MFin, AFin As Integer
        ' DV is 1 here and nothing in this routine changes it, so every "If DV = 1" below takes
        ' the branch that subtracts from Libere and adds to the booking counters.
        Dim DV As Integer = 1
        Dim RC, LI, OC, CO, AL, Inc1 As String
        Dim Rossomc, Verdemc, Bluemc As Integer
        Dim TC, TP, ROSSO, VERDE, BLUE As String
        Dim DispCam As Integer, Qta As Integer, Dmc As Integer
        Dim I, Inc, GC, GG As Integer
        ' With CVuoti at 1 the monitor loops write the booking's data into each day slot; the
        ' branch for 0 writes blanks and "00000" instead.
        Dim CVuoti As Integer = 1
        Dim DataA As String, DataP As String, Indice As String
        Dim TOCC As String, CodicePren As String, AM1 As String, CaNum As String, TC12 As String
        Dim GiornoA, MeseA, AnnoA, QuantitaTipo, HotelRif1 As Integer

        Dim Svuota As String

        ' TipiCamere supplies the total number of rooms of each type (Quantita), which seeds every
        ' day of Libere when a month/type row has to be created.
        DBA = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "TipiCamere.mdb")
        RSN = DBA.OpenRecordset("TipiCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' DMon, RMon and RDis are module-level. Monitor is searched by hotel plus AMC (month and
        ' room), and DisponibilitàTipi by hotel plus AMT (month and room type).
        DMon = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Disponibilita.mdb")
        RMon = DMon.OpenRecordset("Monitor", DAO.RecordsetTypeEnum.dbOpenDynaset)
        RDis = DMon.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' Svuota stays "S" for the whole restore pass, so the blocks guarded by Svuota <> "S",
        ' which adjust the Allotment counter for type D bookings, do not run in this routine.
        Svuota = "S"

        ' Two recordsets on the same Riserva table keep separate cursors. RSAlt searches the
        ' booking's own allotment rows and RSAlt1 searches the allotment named by CodiceAllotment,
        ' so a search on one never moves the other's current record.
        DBAlt = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Allotments.mdb")
        RSAlt = DBAlt.OpenRecordset("Riserva", DAO.RecordsetTypeEnum.dbOpenDynaset)
        RSAlt1 = DBAlt.OpenRecordset("Riserva", DAO.RecordsetTypeEnum.dbOpenDynaset)

        DBF = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
        ' RSP holds the hotel's rooms that have at least one person and depart after Oggi, ordered
        ' by booking number. Quotes in Oggi are doubled so they stay inside the SQL literal.
        RSP = DBF.OpenRecordset("SELECT * FROM Camere_Prenotazione " &
                                                     "WHERE NumeroHotel = " & HotelRif & " and NumeroPersone > 0" &
                                                     " and DataPartenza > '" & Replace(Oggi, "'", "''") & "' ORDER BY NumeroPrenotazione;", DAO.RecordsetTypeEnum.dbOpenDynaset)

        DBP = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Prenotazione.mdb")
        ' The IN subquery reads Camere_Prenotazione.mdb through Jet's IN 'file' clause, so only
        ' booking headers with at least one room matching the RSP filter are loaded.
        RST = DBP.OpenRecordset("SELECT * FROM Scheda_Prenotazione " &
                                                       "WHERE NumeroHotel = " & HotelRif &
                                                        " and NumeroPrenotazione In " &
                                                        "(SELECT NumeroPrenotazione FROM Camere_Prenotazione In '" & Environ("SHDATI") & "Camere_Prenotazione.mdb' " &
                                                        "WHERE NumeroHotel = " & HotelRif & " and NumeroPersone > 0" &
                                                        " and DataPartenza > '" & Replace(Oggi, "'", "''") &
                                                        "')", DAO.RecordsetTypeEnum.dbOpenDynaset)
        DBT = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "ListaClienti_Prenotazione.mdb")
        ' RS holds the guest lists for the same set of bookings; it is searched per room to find
        ' the guest assigned to that room number.
        RS = DBT.OpenRecordset("SELECT * FROM ListaClienti_Prenotazione " &
                                                    "WHERE NumeroHotel = " & HotelRif &
                                                        " and NumeroPrenotazione In " &
                                                        "(SELECT NumeroPrenotazione FROM Camere_Prenotazione In '" & Environ("SHDATI") & "Camere_Prenotazione.mdb' " &
                                                        "WHERE NumeroHotel = " & HotelRif & " and NumeroPersone > 0" &
                                                        " and DataPartenza > '" & Replace(Oggi, "'", "''") &
                                                        "')", DAO.RecordsetTypeEnum.dbOpenDynaset)


        DBCMC = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Colori.mdb")
        RSCMC = DBCMC.OpenRecordset("Colori", DAO.RecordsetTypeEnum.dbOpenDynaset)
        '-------Ciclo per leggere TUTTE le Schede Prenotazione abbinate all'hotel in questione
        RST.FindFirst("NumeroHotel = " & HotelRif)
        ' FindFirst and FindNext with the same criterion walk every header in RST; NoMatch turns
        ' True after the last one and ends the loop.
        Do Until RST.NoMatch

            ' Only types R, C, O, D and T are processed. Any other header is skipped entirely, so
            ' it neither paints the monitor nor changes availability.
            If RST.Fields("TipoPrenotazione").Value = "R" Or
               RST.Fields("TipoPrenotazione").Value = "C" Or
               RST.Fields("TipoPrenotazione").Value = "O" Or
               RST.Fields("TipoPrenotazione").Value = "D" Or
               RST.Fields("TipoPrenotazione").Value = "T" Then

                ' The booking number is right-aligned in five characters to fill one Codice slot
                ' of the monitor: 123 becomes "  123".
                CodicePren = Space(5 - Len(Trim(RST.Fields("NumeroPrenotazione").Value.ToString))) & Trim(RST.Fields("NumeroPrenotazione").Value.ToString)
                TC12 = ""

                AM1 = RST.Fields("TipoPrenotazione").Value
                ' AM1 becomes the one-letter monitor status (C and D give "C", O and T give "P", R
                ' gives "R") while the base color is requested. Verdemc, Rossomc and Bluemc are
                ' the last three arguments of every CercaColore call and are the values later
                ' written into Red, Green and Blue.
                Select Case AM1

                    Case "C", "D"

                        AM1 = "C"
                        CercaColore(AM1, " ", "CONFE", " ", 0, 0, Verdemc, Rossomc, Bluemc)

                    Case "O"

                        AM1 = "P"
                        CercaColore(AM1, " ", "OPZIO", " ", 0, 0, Verdemc, Rossomc, Bluemc)

                    Case "T"

                        AM1 = "P"
                        CercaColore(AM1, " ", "ATTES", " ", 0, 0, Verdemc, Rossomc, Bluemc)

                    Case "R"

                        AM1 = "R"
                        CercaColore(AM1, " ", "ALLOT", " ", 0, 0, Verdemc, Rossomc, Bluemc)

                    Case Else

                        AM1 = "Z"
                        Rossomc = 255 : Verdemc = 255 : Bluemc = 255

                End Select

                ' AM1 is reset to the raw type before each override block, because the previous
                ' Select replaced it with the status letter.
                AM1 = RST.Fields("TipoPrenotazione").Value
                ' When the booking has an agency code, the color is requested again with the
                ' A-prefixed keys and the code itself. TC12 is still empty here, because the
                ' comment-based type is only computed further down.
                If RST.Fields("CodiceAgenzia").Value > 0 Then
                    Select Case AM1
                        Case "C", "D"
                            AM1 = "C"
                            CercaColore(AM1, TC12, "ACONFE", "A", 6, RST.Fields("CodiceAgenzia").Value, Verdemc, Rossomc, Bluemc)

                        Case "O"
                            AM1 = "P"
                            CercaColore(AM1, TC12, "AOPZIO", "A", 6, RST.Fields("CodiceAgenzia").Value, Verdemc, Rossomc, Bluemc)

                        Case "T"
                            AM1 = "P"
                            CercaColore(AM1, TC12, "AATTES", "A", 6, RST.Fields("CodiceAgenzia").Value, Verdemc, Rossomc, Bluemc)

                        Case "R"
                            AM1 = "R"
                            CercaColore(AM1, TC12, "AALLOT", "A", 6, RST.Fields("CodiceAgenzia").Value, Verdemc, Rossomc, Bluemc)

                        Case Else
                            AM1 = "Z"
                            Rossomc = 255 : Verdemc = 255 : Bluemc = 255

                    End Select
                End If

                AM1 = RST.Fields("TipoPrenotazione").Value
                ' A company code gets the same treatment with the D-prefixed keys. This block runs
                ' after the agency block, so when both codes are set the company lookup is the
                ' later of the two calls.
                If RST.Fields("CodiceDitta").Value > 0 Then
                    Select Case AM1
                        Case "C", "D"
                            AM1 = "C"
                            CercaColore(AM1, TC12, "DCONFE", "D", 6, RST.Fields("CodiceDitta").Value, Verdemc, Rossomc, Bluemc)

                        Case "O"
                            AM1 = "P"
                            CercaColore(AM1, TC12, "DOPZIO", "D", 6, RST.Fields("CodiceDitta").Value, Verdemc, Rossomc, Bluemc)

                        Case "T"
                            AM1 = "P"
                            CercaColore(AM1, TC12, "DATTES", "D", 6, RST.Fields("CodiceDitta").Value, Verdemc, Rossomc, Bluemc)

                        Case "R"
                            AM1 = "R"
                            CercaColore(AM1, TC12, "DALLOT", "D", 6, RST.Fields("CodiceDitta").Value, Verdemc, Rossomc, Bluemc)

                        Case Else
                            AM1 = "Z"
                            Rossomc = 255 : Verdemc = 255 : Bluemc = 255

                    End Select
                End If


                AM1 = RST.Fields("TipoPrenotazione").Value
                ' CercaTipoColore derives a color type from the booking's Commento. Only when it
                ' returns non-blank text is the color requested once more with the T-prefixed
                ' keys, and this is the last lookup for the booking.
                TC12 = Trim(CercaTipoColore(RST.Fields("Commento").Value))
                If Trim(TC12) > "" Then
                    Select Case AM1
                        Case "C", "D"
                            AM1 = "C"
                            CercaColore(AM1, TC12, "TCONFE", " ", 0, 0, Verdemc, Rossomc, Bluemc)

                        Case "O"
                            AM1 = "P"
                            CercaColore(AM1, TC12, "TOPZIO", " ", 0, 0, Verdemc, Rossomc, Bluemc)

                        Case "T"
                            AM1 = "P"
                            CercaColore(AM1, TC12, "TATTES", " ", 0, 0, Verdemc, Rossomc, Bluemc)

                        Case "R"
                            AM1 = "R"
                            CercaColore(AM1, TC12, "TALLOT", " ", 0, 0, Verdemc, Rossomc, Bluemc)

                        Case "1"
                            AM1 = "1"
                            CercaColore(AM1, TC12, "TOCCUP", " ", 0, 0, Verdemc, Rossomc, Bluemc)

                        Case Else
                            AM1 = "Z"
                            Rossomc = 255 : Verdemc = 255 : Bluemc = 255

                    End Select
                End If
                ' If no override block ran, AM1 still holds the raw type from the last reset, so O
                ' and T are folded into "P" here and D into "C". For example, a type T booking
                ' with an empty Commento reaches this point as "T" and is painted as "P".
                If AM1 = "O" Or AM1 = "T" Then AM1 = "P"
                If AM1 = "D" Then AM1 = "C"
                '-------Ciclo per leggere tutte le camere facenti parte della Prenotazione
                If AM1 <> "Z" Then
                    ' Visits every room of the current booking that has people in it; the
                    ' criterion repeats the hotel and booking number taken from RST.
                    RSP.FindFirst("NumeroHotel = " & RST.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & RST.Fields("NumeroPrenotazione").Value & " and NumeroPersone > 0")

                    Do Until RSP.NoMatch
                        '-------Individuare proprietario della prenotazione con i clienti assegnati ad una data camera

                        RS.FindFirst("NumeroHotel = " & RST.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & RST.Fields("NumeroPrenotazione").Value & " and NumeroCamera = '" & RSP.Fields("NumeroCamera").Value & "'")
                        ' The room's own guest from ListaClienti is shown only when one is found
                        ' and parameter 52 is "N"; otherwise the header's NomeCliente is used. A
                        ' leading space is kept so the name starts one character into the first
                        ' day cell.
                        If Not RS.NoMatch And ParamGenerali(52) = "N" Then
                            RC = " " & Trim(RS.Fields("NomeCliente").Value)
                        Else
                            RC = " " & Trim(RST.Fields("NomeCliente").Value)
                        End If
                        ' Each digit present in ActivePwd applies a different preference order
                        ' among Ditta, Agenzia and NomeCliente, falling back when a field is
                        ' blank. The checks run from 1 to 6, so when several digits are present
                        ' the highest one decides: with "13", the Agenzia-first rule of 3 wins.
                        If InStr(ActivePwd, "1") > 0 Then
                            If Trim(RST.Fields("Ditta").Value) > "" Then
                                RC = " " & Trim(RST.Fields("Ditta").Value)
                            Else
                                If Trim(RST.Fields("Agenzia").Value) > "" Then
                                    RC = " " & Trim(RST.Fields("Agenzia").Value)
                                Else
                                    RC = " " & Trim(RST.Fields("NomeCliente").Value)
                                End If
                            End If
                        End If
                        If InStr(ActivePwd, "2") > 0 Then
                            If Trim(RST.Fields("Ditta").Value) > "" Then
                                RC = " " & Trim(RST.Fields("Ditta").Value)
                            Else
                                If Trim(RST.Fields("NomeCliente").Value) > "" Then
                                    RC = " " & Trim(RST.Fields("NomeCliente").Value)
                                Else
                                    RC = " " & Trim(RST.Fields("Agenzia").Value)
                                End If
                            End If
                        End If
                        If InStr(ActivePwd, "3") > 0 Then
                            If Trim(RST.Fields("Agenzia").Value) > "" Then
                                RC = " " & Trim(RST.Fields("Agenzia").Value)
                            Else
                                If Trim(RST.Fields("Ditta").Value) > "" Then
                                    RC = " " & Trim(RST.Fields("Ditta").Value)
                                Else
                                    RC = " " & Trim(RST.Fields("NomeCliente").Value)
                                End If
                            End If
                        End If
                        If InStr(ActivePwd, "4") > 0 Then
                            If Trim(RST.Fields("Agenzia").Value) > "" Then
                                RC = " " & Trim(RST.Fields("Agenzia").Value)
                            Else
                                If Trim(RST.Fields("NomeCliente").Value) > "" Then
                                    RC = " " & Trim(RST.Fields("NomeCliente").Value)
                                Else
                                    RC = " " & Trim(RST.Fields("Ditta").Value)
                                End If
                            End If
                        End If
                        ' Digit 5 prefers the person's name and, like the default, uses the
                        ' per-room guest when parameter 52 allows it.
                        If InStr(ActivePwd, "5") > 0 Then
                            If Trim(RST.Fields("NomeCliente").Value) > "" Then
                                If Not RS.NoMatch And ParamGenerali(52) = "N" Then
                                    RC = " " & Trim(RS.Fields("NomeCliente").Value)
                                Else
                                    RC = " " & Trim(RST.Fields("NomeCliente").Value)
                                End If
                            Else
                                If Trim(RST.Fields("Ditta").Value) > "" Then
                                    RC = " " & Trim(RST.Fields("Ditta").Value)
                                Else
                                    RC = " " & Trim(RST.Fields("Agenzia").Value)
                                End If
                            End If
                        End If
                        If InStr(ActivePwd, "6") > 0 Then
                            If Trim(RST.Fields("Agenzia").Value) > "" Then
                                RC = " " & Trim(RST.Fields("Agenzia").Value)
                            Else
                                If Trim(RST.Fields("NomeCliente").Value) > "" Then
                                    RC = " " & Trim(RST.Fields("NomeCliente").Value)
                                Else
                                    RC = " " & Trim(RST.Fields("Ditta").Value)
                                End If
                            End If
                        End If
                        ' GG is the 1-based position in RC of the next three characters to write;
                        ' it restarts at 1 for every room.
                        GG = 1
                        'Scrive il rooming sul monitor
                        DataA = RSP.Fields("DataArrivo").Value
                        DataP = RSP.Fields("DataPartenza").Value
                        ' Dates are stored as yyyymmdd text and rebuilt as dd/mm/yyyy for the
                        ' checks: "20240315" becomes "15/03/2024". If either check returns 0, a
                        ' message is shown and the whole routine exits, so later bookings are not
                        ' processed and RipristinoDisponibilita1 is not called.
                        If ControllaData(Mid(DataA, 7, 2) & "/" & Mid(DataA, 5, 2) & "/" & Mid(DataA, 1, 4)) = 0 Or ControllaData(Mid(DataP, 7, 2) & "/" & Mid(DataP, 5, 2) & "/" & Mid(DataP, 1, 4)) = 0 Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n. ") & RSP.Fields("NumeroPrenotazione").Value, vbOKOnly, TM("Errore"))
                            Exit Sub
                        End If
                        If ControllaDate(Mid(DataA, 7, 2) & "/" & Mid(DataA, 5, 2) & "/" & Mid(DataA, 1, 4), Mid(DataP, 7, 2) & "/" & Mid(DataP, 5, 2) & "/" & Mid(DataP, 1, 4)) = 0 Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n. ") & RSP.Fields("NumeroPrenotazione").Value, vbOKOnly, TM("Errore"))
                            Exit Sub
                        End If
                        ' Day, month and year are cut from the yyyymmdd text and converted to
                        ' Integer on assignment.
                        GIni = Right(DataA, 2)
                        MIni = Mid(DataA, 5, 2)
                        AIni = Left(DataA, 4)
                        GFin = Right(DataP, 2)
                        MFin = Mid(DataP, 5, 2)
                        AFin = Left(DataP, 4)

                        ' Each pass handles one month row. The loop ends when the start date
                        ' reaches the departure date, so the departure day is never painted, and a
                        ' stay with equal arrival and departure paints nothing.
                        Do Until AIni = AFin And MIni = MFin And GIni = GFin
                            ' AMC is the year, the two-digit month and the room number: 2024,
                            ' month 3 and room "12" give "20240312".
                            RMon.FindFirst("NumeroHotel = " & RST.Fields("NumeroHotel").Value & " and AMC = '" & AIni & Format(MIni, "00") & Trim(RSP.Fields("NumeroCamera").Value) & "'")
                            If Not RMon.NoMatch Then
                                RMon.Edit()
                            Else
                                ' A missing month row is created with blank strings sized for 31
                                ' days: one character per day in Uso, five in Codice, and three in
                                ' Cliente and in each color.
                                RMon.AddNew()
                                RMon.Fields("NumeroHotel").Value = RST.Fields("NumeroHotel").Value
                                RMon.Fields("AMC").Value = AIni & CreaStringa(2 - Len(MIni.ToString.Trim), "0") & MIni.ToString.Trim & Trim(RSP.Fields("NumeroCamera").Value)
                                RMon.Fields("Uso").Value = Space(31)
                                RMon.Fields("Codice").Value = Space(155)
                                RMon.Fields("Cliente").Value = Space(93)
                                RMon.Fields("Red").Value = Space(93)
                                RMon.Fields("Green").Value = Space(93)
                                RMon.Fields("Blue").Value = Space(93)
                                RMon.Update()
                                ' After Update the new row is found again and opened for editing,
                                ' so the code below always works on an edited current record,
                                ' whether the row existed or not.
                                RMon.FindFirst("NumeroHotel = " & RST.Fields("NumeroHotel").Value & " and AMC = '" & AIni & Format(MIni, "00") & Trim(RSP.Fields("NumeroCamera").Value) & "'")
                                RMon.Edit()
                            End If
                            'Legge le righe del mese per la camera
                            TC = RMon.Fields("Uso").Value
                            ' The whole month is loaded so that only the stay's day slots change;
                            ' days of other bookings in the same row keep their stored values.
                            TP = RMon.Fields("Codice").Value
                            OC = RMon.Fields("Cliente").Value
                            ROSSO = RMon.Fields("Red").Value
                            VERDE = RMon.Fields("Green").Value
                            BLUE = RMon.Fields("Blue").Value

                            '-------Ciclo per automaticamente incrementare la data
                            If AIni = AFin And MIni = MFin Then
                                ' The stay ends in this month, so the days from GIni up to the day
                                ' before departure are written.
                                For I = GIni To GFin - 1
                                    If CVuoti = 0 Then
                                        TC = Left(TC, I - 1) & " " & Right(TC, 31 - I)
                                        TP = Left(TP, (I - 1) * 5) & "00000" & Right(TP, (31 - I) * 5)
                                        OC = Left(OC, (I - 1) * 3) & "   " & Right(OC, (31 - I) * 3)
                                        ROSSO = Left(ROSSO, (I - 1) * 3) & "   " & Right(ROSSO, (31 - I) * 3)
                                        VERDE = Left(VERDE, (I - 1) * 3) & "   " & Right(VERDE, (31 - I) * 3)
                                        BLUE = Left(BLUE, (I - 1) * 3) & "   " & Right(BLUE, (31 - I) * 3)
                                    Else
                                        ' Each splice keeps the length fixed. For day I=5, Left
                                        ' gives 4 characters of Uso, the letter adds 1 and
                                        ' Right(TC, 26) the rest, 31 in all. Codice uses
                                        ' 5-character slots and the other strings 3-character
                                        ' slots.
                                        TC = Left(TC, I - 1) & AM1 & Right(TC, 31 - I)
                                        TP = Left(TP, (I - 1) * 5) & CodicePren & Right(TP, (31 - I) * 5)
                                        ' The name is spread three characters per day, and RC is
                                        ' padded with two spaces so the last slice is always three
                                        ' long. With RC " ROSSI", day 1 gets " RO" and day 2
                                        ' "SSI". GG is then 7, past Len(RC) of 6, so RC is rebuilt
                                        ' and GG restarts at 1.
                                        OC = Left(OC, (I - 1) * 3) & Mid(RC & "  ", GG, 3) & Right(OC, (31 - I) * 3)
                                        ' Colors are stored as three-digit numbers: 255 stays
                                        ' "255" and 7 becomes "007".
                                        ROSSO = Left(ROSSO, (I - 1) * 3) & Format(Rossomc, "000") & Right(ROSSO, (31 - I) * 3)
                                        VERDE = Left(VERDE, (I - 1) * 3) & Format(Verdemc, "000") & Right(VERDE, (31 - I) * 3)
                                        BLUE = Left(BLUE, (I - 1) * 3) & Format(Bluemc, "000") & Right(BLUE, (31 - I) * 3)
                                    End If
                                    GG = GG + 3
                                    ' Once the name has been shown in full it restarts from the
                                    ' guest or header NomeCliente, not from the ActivePwd choice.
                                    If GG > Len(RC) Then
                                        '-------Per gestire i tipi camere con letti aggiunti
                                        If Not RS.NoMatch And ParamGenerali(52) = "N" Then
                                            RC = " " & Trim(RS.Fields("NomeCliente").Value)
                                        Else
                                            RC = " " & Trim(RST.Fields("NomeCliente").Value)
                                        End If
                                        GG = 1
                                    End If
                                Next I
                                ' Setting GIni to GFin makes the Do Until condition true, which
                                ' ends the walk for this room.
                                GIni = GFin
                            Else
                                ' GiorniMese is a shared table, so February is set to 29 or 28
                                ' from Bisestile before the month's last day is read from it.
                                If Bisestile(AIni) And MIni = 2 Then GiorniMese(2) = 29 Else GiorniMese(2) = 28
                                ' The stay crosses this month's end, so every day from GIni to the
                                ' month's last day is filled.
                                For I = GIni To GiorniMese(MIni)
                                    If CVuoti = 0 Then
                                        TC = Left(TC, I - 1) & " " & Right(TC, 31 - I)
                                        TP = Left(TP, (I - 1) * 5) & "00000" & Right(TP, (31 - I) * 5)
                                        OC = Left(OC, (I - 1) * 3) & "   " & Right(OC, (31 - I) * 3)
                                        ROSSO = Left(ROSSO, (I - 1) * 3) & "   " & Right(ROSSO, (31 - I) * 3)
                                        VERDE = Left(VERDE, (I - 1) * 3) & "   " & Right(VERDE, (31 - I) * 3)
                                        BLUE = Left(BLUE, (I - 1) * 3) & "   " & Right(BLUE, (31 - I) * 3)
                                    Else
                                        TC = Left(TC, I - 1) & AM1 & Right(TC, 31 - I)
                                        TP = Left(TP, (I - 1) * 5) & CodicePren & Right(TP, (31 - I) * 5)
                                        OC = Left(OC, (I - 1) * 3) & Mid(RC & "  ", GG, 3) & Right(OC, (31 - I) * 3)
                                        ROSSO = Left(ROSSO, (I - 1) * 3) & Format(Rossomc, "000") & Right(ROSSO, (31 - I) * 3)
                                        VERDE = Left(VERDE, (I - 1) * 3) & Format(Verdemc, "000") & Right(VERDE, (31 - I) * 3)
                                        BLUE = Left(BLUE, (I - 1) * 3) & Format(Bluemc, "000") & Right(BLUE, (31 - I) * 3)
                                    End If
                                    GG = GG + 3
                                    If GG > Len(RC) Then
                                        '-------Per gestire i tipi camere con letti aggiunti
                                        If Not RS.NoMatch And ParamGenerali(52) = "N" Then
                                            RC = " " & Trim(RS.Fields("NomeCliente").Value)
                                        Else
                                            RC = " " & Trim(RST.Fields("NomeCliente").Value)
                                        End If
                                        GG = 1
                                    End If
                                Next I
                                ' Moves to day 1 of the next month, wrapping December to January
                                ' of the next year, so the next pass opens the following AMC row.
                                GIni = 1
                                MIni = MIni + 1
                                If MIni > 12 Then
                                    MIni = 1
                                    AIni = AIni + 1
                                End If
                            End If
                            ' The edited month strings are saved on every pass, before the next
                            ' month's row is searched.
                            RMon.Fields("Uso").Value = TC
                            RMon.Fields("Codice").Value = TP
                            RMon.Fields("Cliente").Value = OC
                            RMon.Fields("Red").Value = ROSSO
                            RMon.Fields("Green").Value = VERDE
                            RMon.Fields("Blue").Value = BLUE
                            RMon.Update()
                        Loop

                        ' Next room of the same booking.
                        RSP.FindNext("NumeroHotel = " & RST.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & RST.Fields("NumeroPrenotazione").Value & " and NumeroPersone > 0")
                    Loop
                End If


                '------------------------------RIPRISTINO DISPONIBILITA'----------------------------------
                TOCC = RST.Fields("TipoPrenotazione").Value

                ' The restore pass walks the same rooms again, matching on HotelRif instead of the
                ' header's hotel. It runs even when the monitor pass was skipped.
                RSP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RST.Fields("NumeroPrenotazione").Value & " and NumeroPersone > 0")

                Do Until RSP.NoMatch

                    HotelRif1 = RSP.Fields("NumeroHotel").Value

                    'Esclude le camere in overbooking dal ripristino
                    If RSP.Fields("TipoPrenotazione").Value = "D" Then

                    End If

                    '-----------'Per gli allotment con data di scadenza valida successiva all'arrivo
                    '-viene considerata come data iniziale la data di scadenza
                    If (TOCC = "R" And Trim(RST.Fields("DataScadenza").Value) > "") And RST.Fields("DataScadenza").Value > RSP.Fields("DataArrivo").Value And ControllaData(Mid(RST.Fields("DataScadenza").Value, 7, 2) & "/" & Mid(RST.Fields("DataScadenza").Value, 5, 2) & "/" & Mid(RST.Fields("DataScadenza").Value, 1, 4)) = 1 Then
                        ' For an allotment (TOCC "R") whose expiry date is valid and later than
                        ' arrival, counting starts at the expiry date. Arrival "20240301" with
                        ' DataScadenza "20240305" counts from 5 March.
                        DataA = RST.Fields("DataScadenza").Value
                    Else
                        DataA = RSP.Fields("DataArrivo").Value
                    End If

                    DataP = RSP.Fields("DataPartenza").Value

                    ' Unlike the monitor pass, bad dates stop the routine only for non-allotment
                    ' bookings. An allotment continues with whatever Val extracts from the text
                    ' below.
                    If ControllaData(Mid(DataA, 7, 2) & "/" & Mid(DataA, 5, 2) & "/" & Mid(DataA, 1, 4)) = 0 Or ControllaData(Mid(DataP, 7, 2) & "/" & Mid(DataP, 5, 2) & "/" & Mid(DataP, 1, 4)) = 0 Then
                        If TOCC <> "R" Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n. ") & RSP.Fields("NumeroPrenotazione").Value, vbOKOnly, TM("Errore"))
                            Exit Sub
                        End If
                    End If
                    If ControllaDate(Mid(DataA, 7, 2) & "/" & Mid(DataA, 5, 2) & "/" & Mid(DataA, 1, 4), Mid(DataP, 7, 2) & "/" & Mid(DataP, 5, 2) & "/" & Mid(DataP, 1, 4)) = 0 Then
                        If TOCC <> "R" Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n. ") & RSP.Fields("NumeroPrenotazione").Value, vbOKOnly, TM("Errore"))
                            Exit Sub
                        End If
                    End If
                    ' Val returns 0 for non-numeric text instead of failing, which matters for
                    ' allotments that continue past bad dates.
                    GIni = Val(Right(DataA, 2))
                    MIni = Val(Mid(DataA, 5, 2))
                    AIni = Val(Left(DataA, 4))

                    GFin = Val(Right(DataP, 2))
                    MFin = Val(Mid(DataP, 5, 2))
                    AFin = Val(Left(DataP, 4))

                    'Data Partenza viene trattata a parte (ultimo giorno = giorno precedente la partenza)
                    GFin = GFin - 1
                    ' The departure night is not counted, so GFin moves back one day and borrows
                    ' from the previous month when it reaches 0. Departure "20240301" gives 29
                    ' February 2024 when Bisestile(2024) is true, and departure "20240101" gives
                    ' 31 December 2023.
                    If GFin = 0 Then
                        MFin = MFin - 1
                        If MFin = 0 Then
                            MFin = 12
                            AFin = AFin - 1
                        End If

                        If Bisestile(AFin) And MFin = 2 Then GiorniMese(2) = 29 Else GiorniMese(2) = 28

                        GFin = GiorniMese(MFin)
                    End If

                    'Salva le date correnti
                    GiornoA = GIni
                    ' GiornoA, MeseA and AnnoA keep the start date so it can be put back after the
                    ' month loop has advanced GIni, MIni and AIni.
                    MeseA = MIni
                    AnnoA = AIni

                    'finds the room type
                    RSN.FindFirst("NumeroHotel = " & HotelRif & " and Sigla = '" & Trim(RSP.Fields("TipoCamera").Value) & "'")
                    ' From here on, AM1 holds the room type code (the Sigla searched in
                    ' TipiCamere), not the monitor status letter, and it becomes part of the
                    ' availability key.
                    AM1 = Trim(RSP.Fields("TipoCamera").Value)
                    CaNum = Trim(RSP.Fields("NumeroCamera").Value)

                    'stores the amount of room blocks
                    Qta = RSP.Fields("QuantitàCamere").Value
                    ' Dmc, the allotment total, starts at 0. Qta starts as the booked quantity
                    ' and, for allotments, is replaced day by day from Riserva.
                    Dmc = 0
                    'total rooms of the type
                    QuantitaTipo = RSN.Fields("Quantita").Value

                    '-------Ciclo per leggere le prenotazioni
                    Do While AIni < AFin Or AIni = AFin And MIni < MFin Or AIni = AFin And MIni = MFin And GIni < GFin Or AIni = AFin And MIni = MFin And GIni = GFin

                        ' The loop runs while the start date is on or before the adjusted end
                        ' date, one month per pass. AL first carries the key prefix yyyymm: 2024
                        ' and 3 give "202403".
                        AL = Trim(Str(AIni))
                        If MIni < 10 Then
                            AL = AL & "0" & Trim(Str(MIni))
                        Else
                            AL = AL & Trim(Str(MIni))
                        End If

                        ' AMT joins the month and the room type: "202403" and type "A" give
                        ' "202403A".
                        RDis.FindFirst("NumeroHotel = " & HotelRif & " and AMT = '" & AL & AM1 & "'")
                        If RDis.NoMatch Then
                            ' A missing month/type row starts with every day's Libere equal to the
                            ' type's total and every counter at 0. From here on, AL is reused as
                            ' the Allotment string after serving as the key above.
                            RDis.AddNew()
                            RDis.Fields("NumeroHotel").Value = HotelRif
                            RDis.Fields("AMT").Value = AL & AM1
                            LI = Space(155)
                            OC = Space(155)
                            CO = Space(155)
                            Inc1 = Space(155)
                            AL = Space(155)

                            For Inc = 1 To 31
                                ' Values are right-aligned in five characters: a total of 12
                                ' becomes "   12".
                                LI = Left(LI, (Inc - 1) * 5) & Space(5 - Len(Trim(Str(QuantitaTipo)))) & Trim(Str(QuantitaTipo)) & Right(LI, (31 - Inc) * 5)
                                CO = Left(CO, (Inc - 1) * 5) & "    0" & Right(CO, (31 - Inc) * 5)
                                OC = Left(OC, (Inc - 1) * 5) & "    0" & Right(OC, (31 - Inc) * 5)
                                Inc1 = Left(Inc1, (Inc - 1) * 5) & "    0" & Right(Inc1, (31 - Inc) * 5)
                                AL = Left(AL, (Inc - 1) * 5) & "    0" & Right(AL, (31 - Inc) * 5)
                            Next Inc
                            RDis.Fields("Libere").Value = LI
                            RDis.Fields("Occupate").Value = CO
                            RDis.Fields("Confermate").Value = OC
                            RDis.Fields("Opzionate").Value = Inc1
                            RDis.Fields("Allotment").Value = AL
                        Else
                            ' An existing row is opened for editing and its five strings are
                            ' loaded. Occupate (CO) is not written back below, so only the other
                            ' four strings change on an existing row.
                            RDis.Edit()

                            LI = RDis.Fields("Libere").Value
                            CO = RDis.Fields("Occupate").Value
                            OC = RDis.Fields("Confermate").Value
                            Inc1 = RDis.Fields("Opzionate").Value
                            AL = RDis.Fields("Allotment").Value
                        End If

                        ' This is the final month of the range, so days GIni to GFin inclusive are
                        ' counted; GFin is already the last night.
                        If AIni = AFin And MIni = MFin Then

                            For GC = GIni To GFin
                                ' Indice is the day as yyyymmdd, matching DataAllotments in
                                ' Riserva: 2024, 3 and day 5 give "20240305".
                                Indice = AIni
                                If MIni < 10 Then
                                    Indice = Indice & "0" & Trim(Str(MIni))
                                Else
                                    Indice = Indice & Trim(Str(MIni))
                                End If
                                If GC < 10 Then
                                    Indice = Indice & "0" & Trim(Str(GC))
                                Else
                                    Indice = Indice & Trim(Str(GC))
                                End If

                                'Allotment: camere non utilizzate e totale camere del giorno
                                If TOCC = "R" Then
                                    ' The room-specific allotment row is tried first, then the row
                                    ' for the type alone. If neither is found, Qta and Dmc keep
                                    ' the room's previous day: QuantitàCamere and 0 before the
                                    ' first match, as in AggDispoMon.
                                    RSAlt.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RST.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & Indice & "' and TipoCamere = '" & AM1 & "' and NumeroCamera = '" & CaNum & "'")

                                    If Not RSAlt.NoMatch Then
                                        ' Negative unused counts become 0: CamereNonUtilizzate of
                                        ' -2 gives Qta 0, while Dmc takes TotaleCamere as stored.
                                        Qta = IIf(RSAlt.Fields("CamereNonUtilizzate").Value > 0, RSAlt.Fields("CamereNonUtilizzate").Value, 0)
                                        Dmc = RSAlt.Fields("TotaleCamere").Value
                                    Else
                                        RSAlt.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RST.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & Indice & "' and TipoCamere = '" & AM1 & "'")

                                        If Not RSAlt.NoMatch Then
                                            Qta = IIf(RSAlt.Fields("CamereNonUtilizzate").Value > 0, RSAlt.Fields("CamereNonUtilizzate").Value, 0)
                                            Dmc = RSAlt.Fields("TotaleCamere").Value
                                        End If
                                    End If
                                End If

                                ' Reads the day's five-character Libere slot; Val of "   12" is
                                ' 12.
                                DispCam = Val(Mid(LI, 1 + ((GC - 1) * 5), 5))

                                ' Free rooms drop by the allotment total for R and by the booked
                                ' quantity for C, O and T; D is handled below. Libere 12 with a C
                                ' booking of Qta 2 leaves 10, and an R day with TotaleCamere 5
                                ' leaves 7.
                                If TOCC <> "D" Then
                                    If TOCC = "R" Then
                                        If DV = 1 Then
                                            DispCam = DispCam - Dmc
                                        Else
                                            DispCam = DispCam + Dmc
                                        End If
                                    Else
                                        If DV = 1 Then
                                            DispCam = DispCam - Qta
                                        Else
                                            DispCam = DispCam + Qta
                                        End If
                                    End If
                                End If

                                ' The allotment is found through CodiceAllotment rather than the
                                ' booking's own number, and its day row is matched on
                                ' DataAllotments alone, without room type or room number.
                                If (TOCC = "D") Then
                                    RSAlt1.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RST.Fields("CodiceAllotment").Value & " and DataAllotments = '" & Indice & "'")


                                    If Not RSAlt1.NoMatch Then
                                        'Disponível em allotment: diminui só se o allotment está vencido
                                        If RSAlt1.Fields("Scaduto").Value = "S" Then
                                            If DV = 1 Then
                                                DispCam = DispCam - Qta
                                            Else
                                                DispCam = DispCam + Qta
                                            End If
                                        End If
                                    Else
                                        'Não tem disponível em allotment, apenas disallotment, diminui disponibilidade
                                        If DV = 1 Then
                                            DispCam = DispCam - Qta
                                        Else
                                            DispCam = DispCam + Qta
                                        End If

                                    End If
                                End If

                                ' Writes the new value back into the same slot, which keeps the
                                ' string at 155 characters.
                                LI = Left(LI, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(LI, (31 - GC) * 5)

                                ' One counter then grows by Qta: Confermate for C and D, Opzionate
                                ' for O and T, and Allotment for R.
                                If TOCC <> "C" Then
                                    If TOCC = "D" Then
                                        DispCam = Val(Mid(OC, 1 + ((GC - 1) * 5), 5))

                                        If DV = 1 Then
                                            DispCam = DispCam + Qta
                                        Else
                                            DispCam = DispCam - Qta
                                        End If

                                        OC = Left(OC, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(OC, (31 - GC) * 5)

                                        'habilita esta rotina de acordo com REGRA do Monitor
                                        If Svuota <> "S" Then
                                            ' This block is skipped while Svuota is "S". When it
                                            ' runs, an unexpired referenced allotment has its
                                            ' Allotment slot lowered by Qta.
                                            DispCam = Val(Mid(AL, 1 + ((GC - 1) * 5), 5))

                                            RSAlt1.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RST.Fields("CodiceAllotment").Value & " and DataAllotments = '" & Indice & "'")

                                            If Not RSAlt1.NoMatch Then
                                                If RSAlt1.Fields("Scaduto").Value <> "S" Then
                                                    If DV = 1 Then
                                                        DispCam = DispCam - Qta
                                                    Else
                                                        DispCam = DispCam + Qta
                                                    End If
                                                End If
                                            End If

                                            AL = Left(AL, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(AL, (31 - GC) * 5)

                                        End If

                                    ElseIf TOCC = "O" Or TOCC = "T" Then
                                        DispCam = Val(Mid(Inc1, 1 + ((GC - 1) * 5), 5))

                                        If DV = 1 Then
                                            DispCam = DispCam + Qta
                                        Else
                                            DispCam = DispCam - Qta
                                        End If

                                        Inc1 = Left(Inc1, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(Inc1, (31 - GC) * 5)

                                    ElseIf TOCC = "R" Then
                                        ' For R, Qta is the unused rooms of the day. With
                                        ' TotaleCamere 5 and 3 unused, Libere falls by 5 above
                                        ' while Allotment rises by 3.
                                        DispCam = Val(Mid(AL, 1 + ((GC - 1) * 5), 5))

                                        If DV = 1 Then
                                            DispCam = DispCam + Qta
                                        Else
                                            DispCam = DispCam - Qta
                                        End If

                                        AL = Left(AL, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(AL, (31 - GC) * 5)

                                    End If


                                Else
                                    DispCam = Val(Mid(OC, 1 + ((GC - 1) * 5), 5))

                                    If DV = 1 Then
                                        DispCam = DispCam + Qta
                                    Else
                                        DispCam = DispCam - Qta
                                    End If
                                    OC = Left(OC, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(OC, (31 - GC) * 5)
                                End If
                            Next GC

                            ' GFin + 1 moves the start past the end date, so the Do While
                            ' condition fails after this row is saved.
                            GIni = GFin + 1

                        End If

                        ' Any earlier month: its days from GIni to the month's last day are
                        ' counted with the same rules as the final-month block.
                        If AIni = AFin And MIni < MFin Or AIni < AFin Then

                            If Bisestile(AIni) And MIni = 2 Then GiorniMese(2) = 29 Else GiorniMese(2) = 28

                            ' The upper bound comes from GiorniMese, with February adjusted just
                            ' above for the year being counted.
                            For GC = GIni To GiorniMese(MIni)
                                Indice = AIni
                                If MIni < 10 Then
                                    Indice = Indice & "0" & Trim(Str(MIni))
                                Else
                                    Indice = Indice & Trim(Str(MIni))
                                End If
                                If GC < 10 Then
                                    Indice = Indice & "0" & Trim(Str(GC))
                                Else
                                    Indice = Indice & Trim(Str(GC))
                                End If

                                ' Qta and Dmc are refreshed from Riserva for this exact day, the
                                ' room's row first and then the type's row.
                                If TOCC = "R" Then
                                    RSAlt.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RST.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & Indice & "' and TipoCamere = '" & AM1 & "' and NumeroCamera = '" & CaNum & "'")
                                    If Not RSAlt.NoMatch Then
                                        Qta = IIf(RSAlt.Fields("CamereNonUtilizzate").Value > 0, RSAlt.Fields("CamereNonUtilizzate").Value, 0)
                                        Dmc = RSAlt.Fields("TotaleCamere").Value
                                    Else
                                        RSAlt.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RST.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & Indice & "' and TipoCamere = '" & AM1 & "'")

                                        If Not RSAlt.NoMatch Then
                                            Qta = IIf(RSAlt.Fields("CamereNonUtilizzate").Value > 0, RSAlt.Fields("CamereNonUtilizzate").Value, 0)
                                            Dmc = RSAlt.Fields("TotaleCamere").Value
                                        End If
                                    End If
                                End If

                                ' From here to the end of the day loop, Libere and the counters
                                ' are updated exactly as in the final-month block.
                                DispCam = Val(Mid(LI, 1 + ((GC - 1) * 5), 5))

                                If TOCC <> "D" Then
                                    If TOCC = "R" Then
                                        If DV = 1 Then
                                            DispCam = DispCam - Dmc
                                        Else
                                            DispCam = DispCam + Dmc
                                        End If
                                    Else
                                        If DV = 1 Then
                                            DispCam = DispCam - Qta
                                        Else
                                            DispCam = DispCam + Qta
                                        End If
                                    End If
                                End If

                                If (TOCC = "D") Then
                                    RSAlt1.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RST.Fields("CodiceAllotment").Value & " and DataAllotments = '" & Indice & "'")

                                    If Not RSAlt1.NoMatch Then
                                        'Disponível em allotment: diminui só se o allotment está vencido
                                        If RSAlt1.Fields("Scaduto").Value = "S" Then
                                            If DV = 1 Then
                                                DispCam = DispCam - Qta
                                            Else
                                                DispCam = DispCam + Qta
                                            End If
                                        End If
                                    Else
                                        'Há apenas Disallotment
                                        If DV = 1 Then
                                            DispCam = DispCam - Qta
                                        Else
                                            DispCam = DispCam + Qta
                                        End If
                                    End If
                                End If

                                LI = Left(LI, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(LI, (31 - GC) * 5)

                                If TOCC <> "C" Then
                                    If TOCC = "D" Then
                                        DispCam = Val(Mid(OC, 1 + ((GC - 1) * 5), 5))

                                        If DV = 1 Then
                                            DispCam = DispCam + Qta
                                        Else
                                            DispCam = DispCam - Qta
                                        End If

                                        OC = Left(OC, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(OC, (31 - GC) * 5)

                                        'habilita esta rotina de acordo com REGRA do Monitor
                                        If Svuota <> "S" Then
                                            DispCam = Val(Mid(AL, 1 + ((GC - 1) * 5), 5))

                                            RSAlt1.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RST.Fields("CodiceAllotment").Value & " and DataAllotments = '" & Indice & "'")

                                            If Not RSAlt1.NoMatch Then
                                                If RSAlt1.Fields("Scaduto").Value <> "S" Then
                                                    If DV = 1 Then
                                                        DispCam = DispCam - Qta
                                                    Else
                                                        DispCam = DispCam + Qta
                                                    End If
                                                End If
                                            End If

                                            AL = Left(AL, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(AL, (31 - GC) * 5)

                                        End If

                                    ElseIf TOCC = "O" Or TOCC = "T" Then
                                        DispCam = Val(Mid(Inc1, 1 + ((GC - 1) * 5), 5))

                                        If DV = 1 Then
                                            DispCam = DispCam + Qta
                                        Else
                                            DispCam = DispCam - Qta
                                        End If

                                        Inc1 = Left(Inc1, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(Inc1, (31 - GC) * 5)

                                    ElseIf TOCC = "R" Then
                                        DispCam = Val(Mid(AL, 1 + ((GC - 1) * 5), 5))

                                        If DV = 1 Then
                                            DispCam = DispCam + Qta
                                        Else
                                            DispCam = DispCam - Qta
                                        End If

                                        AL = Left(AL, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(AL, (31 - GC) * 5)

                                    End If


                                Else
                                    DispCam = Val(Mid(OC, 1 + ((GC - 1) * 5), 5))

                                    If DV = 1 Then
                                        DispCam = DispCam + Qta
                                    Else
                                        DispCam = DispCam - Qta
                                    End If
                                    OC = Left(OC, (GC - 1) * 5) & Space(5 - Len(Trim(Str(DispCam)))) & Trim(Str(DispCam)) & Right(OC, (31 - GC) * 5)
                                End If
                            Next GC
                            ' Advances to day 1 of the next month, wrapping to January of the next
                            ' year; the Do While condition then decides whether another month
                            ' remains.
                            GIni = 1
                            MIni = MIni + 1
                            If MIni > 12 Then
                                MIni = 1
                                AIni = AIni + 1
                            End If
                        End If

                        ' The month row is saved once per pass, after all its days, before the
                        ' next month's row is searched.
                        RDis.Fields("Libere").Value = LI
                        RDis.Fields("Confermate").Value = OC
                        RDis.Fields("Opzionate").Value = Inc1
                        RDis.Fields("Allotment").Value = AL
                        RDis.Update()

                    Loop

                    ' Restores the start date saved before the month loop.
                    GIni = GiornoA
                    MIni = MeseA
                    AIni = AnnoA

                    ' Next room of the booking, using the same criterion as the FindFirst above.
                    RSP.FindNext("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RST.Fields("NumeroPrenotazione").Value & " and NumeroPersone > 0")
                Loop

            End If

            ' Next booking header for the hotel.
            RST.FindNext("NumeroHotel = " & HotelRif)
        Loop

        ' The databases are closed before RipristinoDisponibilita1 runs, so it works on the rows
        ' as saved above.
        DBA.Close()
        DBT.Close()
        DBAlt.Close()
        DBP.Close()
        DBF.Close()
        DMon.Close()
        Svuota = "N"

        ' Called with the same Oggi once every booking has been processed.
        RipristinoDisponibilita1(Oggi)

    End Sub

End Module
