' Keeps two day-by-day pictures of a hotel in step with one booking, both in Disponibilita.mdb:
' the Monitor table, one row per hotel, month and room, and the DisponibilitàTipi table, one row
' per hotel, month and room type. Each row packs the 31 days of its month into fixed-width
' strings, so every update reads a string, replaces one slot per day and writes the string back.
' AggDispoMon reads the booking header first. It then makes one pass over the booking's room rows
' to paint the monitor, and a second pass to move room counts between the free, confirmed,
' optioned and allotment counters, consulting the Riserva table for allotment days. It relies on
' module-level state: HotelRif for the current hotel, ParamGenerali and ActivePwd for display
' choices, the GiorniMese month-length array (which it rewrites for February) and the DBAlt
' database variable.
Partial Module SPHERA_Routine

    ''' <summary>
    ''' Applies one booking (Codice) to the room-occupancy monitor and to the daily counts per room
    ''' type. In the monitor, FlagCA = 0 clears the booking's cells and any other value writes them.
    ''' In the counts, FlagCA = 1 takes rooms and any other value gives them back. Only PC = "P"
    ''' does any work; guests in house ("O") go through AggDispoMonO.
    ''' </summary>
    Public Sub AggDispoMon(PC As String, Codice As Long, FlagCA As Integer)
        ' Total rooms of the allotment day, read from Riserva for type R bookings and used instead
        ' of the booked quantity to move the free count. It is not reset per day, so when no
        ' Riserva row matches, the last value found (0 at first) is applied again.
        Dim TotalCamere As Integer
        ' Colour of this booking's monitor cells, each component 0 to 255 and written as three
        ' digits. They stay 0 when no colour row matches, and are 255 for an unrecognised booking
        ' type, which is then not drawn.
        Dim RedM0 As Integer
        Dim GreenM0 As Integer
        Dim BlueM0 As Integer

        Dim DbClienti As DAO.Database
        Dim RsClienti As DAO.Recordset
        Dim DbRifAllot As DAO.Database
        Dim RsRifAllot As DAO.Recordset
        Dim DbDisp As DAO.Database
        Dim RecManTipi As DAO.Recordset
        Dim DbScheda As DAO.Database
        Dim RsScheda As DAO.Recordset
        Dim DbCamere As DAO.Database
        Dim RsCamere As DAO.Recordset
        Dim DbColori As DAO.Database
        Dim RcColori As DAO.Recordset
        Dim DbDisponibilita As DAO.Database
        Dim RsMon As DAO.Recordset
        ' ManTipi and Tb_QtaCamere are separate cursors on the same DisponibilitàTipi table, so
        ' the allotment type's row and the booked type's row can each stay current while the other
        ' is searched.
        Dim ManTipi As DAO.Recordset
        Dim Tb_QtaCamere As DAO.Recordset
        ' RecRis1 and RecManRis are two cursors on Riserva: the first is searched by this
        ' booking's own number and room type, the second by the booking's CodiceAllotment, so the
        ' two lookups inside one day loop do not move each other.
        Dim RecRis1 As DAO.Recordset
        Dim RecManRis As DAO.Recordset

        Dim GiorA As Integer
        Dim MeseA As Integer
        Dim GiorP As Integer
        Dim MeseP As Integer
        ' Room type whose allotment counter a type D room affects; it equals the booked room type
        ' unless RifAllot_Prenotazione names a different one.
        Dim StringaOld As String
        Dim AnnoA As Integer
        Dim AnnoP As Integer
        ' Code of the colour owner: the agency or company code, or 0 when the owner is a comment
        ' colour or the SFONDO default.
        Dim CodUt As Long

        Dim DataA As String
        Dim StrDataP As String
        Dim CurrData As String
        Dim Utente As String

        Dim GiorA1 As Integer
        Dim MeseA1 As Integer
        Dim AnnoA1 As Integer
        Dim CameraNA As Integer
        Dim QuantCamere As Integer
        Dim QuantCameraT As Integer
        Dim HotelCam As Integer
        Dim Var As Integer

        ' Year and month as yyyyMM; with a room type appended it forms the AMT key of a
        ' DisponibilitàTipi row.
        Dim Amt As String
        ' Holds the monitor use letter during the first pass and is then reused for the booked
        ' room type code in the second pass.
        Dim TipoPrenotazione As String
        ' Colour category such as CONFE or AOPZIO; together with Utente and CodUt it selects a row
        ' in Colori.
        Dim TipoOCC As String = ""

        ' Counter strings of the booked room type's month row: 31 slots of 5 characters, each a
        ' right-aligned number. The Ris strings below hold the same counters for the allotment
        ' room type's row.
        Dim LibereDS As String
        Dim ConfDs As String
        Dim OpzDs As String
        Dim OccDs As String
        Dim AllotDs As String
        ' The booking type exactly as stored, unlike TipoPrenotazione, which is remapped; every
        ' counting rule in the second pass branches on it.
        Dim StringBk As String

        Dim LibereRIS As String = ""
        Dim ConfRis As String = ""
        Dim OpzRis As String = ""
        Dim OccRis As String
        Dim AllotRis As String = ""

        Dim StringaUso As String
        Dim StringaCodice As String
        Dim StringaClienti As String
        Dim StringaClientiUS As String
        Dim StrCodice As String
        Dim StringaRed As String
        Dim StringaGreen As String
        Dim StringaBlue As String
        ' 1-based position of the next 3-character name piece within StringaClientiUS.
        Dim Offset As String
        Dim Colore As String

        ' SHDATI is prepended with no separator, so the variable must name the data folder
        ' including its trailing separator. These two databases are opened for every PC value and
        ' closed at the end.
        DbDisp = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "TipiCamere.mdb")

        RecManTipi = DbDisp.OpenRecordset("TipiCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)
        DbDisponibilita = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Disponibilita.mdb")
        ManTipi = DbDisponibilita.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)
        Tb_QtaCamere = DbDisponibilita.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' For any PC other than P the routine only opens and closes the two databases above and
        ' changes nothing.
        If PC = "P" Then
            DbScheda = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Prenotazione.mdb")
            DbClienti = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "ListaClienti_Prenotazione.mdb")
            DbCamere = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
            DbRifAllot = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "RifAllot_Prenotazione.mdb")

            RsScheda = DbScheda.OpenRecordset("SELECT * FROM Scheda_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsClienti = DbClienti.OpenRecordset("SELECT * FROM ListaClienti_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsCamere = DbCamere.OpenRecordset("SELECT * FROM Camere_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsRifAllot = DbRifAllot.OpenRecordset("SELECT * FROM RifAllot_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)

            DbColori = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Colori.mdb")
            RcColori = DbColori.OpenRecordset("Colori", DAO.RecordsetTypeEnum.dbOpenDynaset)
            ' DBAlt is a module-level database variable; it is reassigned here and closed before
            ' the P branch ends.
            DBAlt = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Allotments.mdb")
            RecRis1 = DBAlt.OpenRecordset("Riserva", DAO.RecordsetTypeEnum.dbOpenDynaset)
            RecManRis = DBAlt.OpenRecordset("Riserva", DAO.RecordsetTypeEnum.dbOpenDynaset)

            ' Default owner for the colour lookup: SFONDO with code 0 names the fallback colour
            ' rows, used when the booking has no agency, company or comment colour.
            Utente = "SFONDO"
            CodUt = 0

            ' Booking number right-aligned in 5 characters to fill one Codice slot of the monitor;
            ' 123, for example, gives two spaces then 123. A number longer than 5 digits gives
            ' Space a negative count, which raises an error.
            StrCodice = Space(5 - Len(Codice.ToString.Trim)) & Codice.ToString.Trim


            ' The search is repeated with HotelRif, so a booking number that belongs to another
            ' hotel finds nothing and leaves both tables untouched.
            RsScheda.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice)

            If RsScheda.NoMatch = False Then


                ' The stored type is read here before remapping; StringBk reads the same field
                ' again later for the counting rules.
                TipoPrenotazione = RsScheda.Fields("TipoPrenotazione").Value

                ' CercaTipoColore derives a colour from the booking comment. A non-empty result
                ' gives the category a T prefix and, when there is no company, becomes the colour
                ' owner.
                Colore = CercaTipoColore(RsScheda.Fields("Commento").Value.ToString.Trim)
                ' Owner precedence: an agency is taken first, a company overrides it, and with no
                ' company a comment colour overrides the agency. For example, agency 12 with no
                ' company and a colour found makes Utente the colour and CodUt 0, so the agency's
                ' colours are not used.
                If RsScheda.Fields("CodiceAgenzia").Value > 0 Then
                    CodUt = RsScheda.Fields("CodiceAgenzia").Value
                    Utente = "A"
                End If
                If RsScheda.Fields("CodiceDitta").Value > 0 Then
                    CodUt = RsScheda.Fields("CodiceDitta").Value
                    Utente = "D"
                Else
                    If Colore > "" Then
                        Utente = Colore
                        CodUt = 0
                    End If
                End If

                ' Maps the stored type to the monitor use letter and a colour category. C and D
                ' both show as C, O and T both as P, and R and 1 keep their letter. The category
                ' gets a T prefix for a comment colour, replaced by D or A when the owner is a
                ' company or an agency; a type O booking through an agency, for example, looks up
                ' AOPZIO.
                Select Case TipoPrenotazione
                    Case "C"
                        TipoOCC = "CONFE"
                        If Colore > "" Then
                            TipoOCC = "TCONFE"
                        End If
                        Select Case Utente
                            Case "D"
                                TipoOCC = "DCONFE"
                            Case "A"
                                TipoOCC = "ACONFE"
                        End Select
                    Case "D"
                        TipoPrenotazione = "C"
                        TipoOCC = "CONFE"
                        If Colore > "" Then
                            TipoOCC = "TCONFE"
                        End If
                        Select Case Utente
                            Case "D"
                                TipoOCC = "DCONFE"
                            Case "A"
                                TipoOCC = "ACONFE"
                        End Select
                    Case "O"
                        TipoPrenotazione = "P"
                        TipoOCC = "OPZIO"
                        If Colore > "" Then
                            TipoOCC = "TOPZIO"
                        End If
                        Select Case Utente
                            Case "D"
                                TipoOCC = "DOPZIO"
                            Case "A"
                                TipoOCC = "AOPZIO"
                        End Select
                    Case "T"
                        TipoPrenotazione = "P"
                        TipoOCC = "ATTES"
                        If Colore > "" Then
                            TipoOCC = "TATTES"
                        End If
                        Select Case Utente
                            Case "D"
                                TipoOCC = "DATTES"
                            Case "A"
                                TipoOCC = "AATTES"
                        End Select
                    Case "R"
                        TipoOCC = "ALLOT"
                        If Colore > "" Then
                            TipoOCC = "TALLOT"
                        End If
                        Select Case Utente
                            Case "D"
                                TipoOCC = "DALLOT"
                            Case "A"
                                TipoOCC = "AALLOT"
                        End Select
                    Case "1"
                        TipoOCC = "OCCUP"
                        If Colore > "" Then
                            TipoOCC = "TOCCUP"
                        End If
                        Select Case Utente
                            Case "D"
                                TipoOCC = "DOCCUP"
                            Case "A"
                                TipoOCC = "AOCCUP"
                        End Select
                    ' An unrecognised type skips the colour lookup and the monitor pass, but the
                    ' counting pass further down still runs on the stored type.
                    Case Else                      ' qualcosa non corrisponde
                        TipoPrenotazione = "Z"
                        RedM0 = 255
                        GreenM0 = 255
                        BlueM0 = 255
                End Select

                If TipoPrenotazione <> "Z" Then
                    'VERIFICA COLORE
                    RcColori.FindFirst("Tipo = '" & TipoOCC & "' and Utente = '" & Utente & "' and Codice = " & CodUt)
                    If RcColori.NoMatch = False Then
                        RedM0 = RcColori.Fields("R").Value
                        GreenM0 = RcColori.Fields("G").Value
                        BlueM0 = RcColori.Fields("B").Value
                    Else
                        RcColori.FindFirst("Tipo = '" & TipoOCC & "' and Utente = 'SFONDO' and Codice = 0")
                        If RcColori.NoMatch = False Then
                            RedM0 = RcColori.Fields("R").Value
                            GreenM0 = RcColori.Fields("G").Value
                            BlueM0 = RcColori.Fields("B").Value
                        End If
                    End If
                    'LOOP 
                    RsCamere.FindFirst("NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")

                    Do While RsCamere.NoMatch = False
                        ' The room's own guest name is shown only when ParamGenerali(52) is N and
                        ' a guest row exists for that room; otherwise the booking header's name is
                        ' used.
                        RsClienti.FindFirst("NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & Codice & " and NumeroCamera = '" & RsCamere.Fields("NumeroCamera").Value & "'")
                        If RsClienti.NoMatch = False And ParamGenerali(52) = "N" Then
                            StringaClientiUS = " " & RsClienti.Fields("NomeCliente").Value.ToString.Trim
                        Else
                            StringaClientiUS = " " & RsScheda.Fields("NomeCliente").Value.ToString.Trim
                        End If

                        ' An ActivePwd containing 1 shows the company instead of the guest, and
                        ' one containing 2 shows the agency. The agency test runs last, so with
                        ' both flags and both names set the agency wins. An empty company or
                        ' agency keeps the earlier name.
                        If InStr(ActivePwd, "1") > 0 Then
                            If RsScheda.Fields("Ditta").Value.ToString.Trim > "" Then
                                StringaClientiUS = " " & RsScheda.Fields("Ditta").Value.ToString.Trim
                            End If
                        End If
                        If InStr(ActivePwd, "2") > 0 Then
                            If RsScheda.Fields("Agenzia").Value.ToString.Trim > "" Then
                                StringaClientiUS = " " & RsScheda.Fields("Agenzia").Value.ToString.Trim
                            End If
                        End If
                        ' The name is laid out 3 characters per night after a leading space, so it
                        ' reads across consecutive days: " ABCDE" gives " AB", then "CDE", and
                        ' then starts again. A shorter last piece is padded to 3 characters.
                        Offset = 1
                        ' Dates are stored as yyyyMMdd strings and are rearranged to dd/mm/yyyy
                        ' for the checks below.
                        DataA = RsCamere.Fields("DataArrivo").Value
                        StrDataP = RsCamere.Fields("DataPartenza").Value

                        ' If ControllaData returns 0 for either date, an error naming the booking
                        ' is shown and the whole routine ends. Monitor rows written for earlier
                        ' rooms stay written, and the counting pass does not run.
                        If ControllaData(Mid(DataA, 7, 2) & "/" & Mid(DataA, 5, 2) & "/" & Mid(DataA, 1, 4)) = 0 Or ControllaData(Mid(StrDataP, 7, 2) & "/" & Mid(StrDataP, 5, 2) & "/" & Mid(StrDataP, 1, 4)) = 0 Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n.") & " " & RsCamere.Fields("NumeroPrenotazione").Value, vbOKOnly, TM("Errore"))
                            Exit Sub
                        End If
                        ' ControllaDate checks the two dates as a pair; a 0 result ends the
                        ' routine the same way.
                        If ControllaDate(Mid(DataA, 7, 2) & "/" & Mid(DataA, 5, 2) & "/" & Mid(DataA, 1, 4), Mid(StrDataP, 7, 2) & "/" & Mid(StrDataP, 5, 2) & "/" & Mid(StrDataP, 1, 4)) = 0 Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n.") & " " & RsCamere.Fields("NumeroPrenotazione").Value, vbOKOnly, TM("Errore"))
                            Exit Sub
                        End If
                        ' The integer parts are taken by implicit string conversion, so both dates
                        ' must already have passed the checks above.
                        GiorA = Right(DataA, 2) 'giorno arrivo
                        MeseA = Mid(DataA, 5, 2) 'mese arrivo
                        AnnoA = Left(DataA, 4) 'anno arrivo
                        GiorP = Right(StrDataP, 2) 'giorno partenza
                        MeseP = Mid(StrDataP, 5, 2) 'mese partenza
                        AnnoP = Left(StrDataP, 4) 'anno partenza

                        ' One iteration per month until the arrival pointer reaches the departure
                        ' date. For arrival 20240130 and departure 20240202, the first iteration
                        ' marks 30 and 31 January and moves to 1 February. The second, now in the
                        ' departure month, marks the 1st and sets the day to 2, which ends the
                        ' loop. Equal arrival and departure dates mark nothing.
                        Do While (Not (AnnoA = AnnoP And MeseA = MeseP And GiorA = GiorP))

                            ' The AMC key is the year, the two-digit month and the trimmed room
                            ' number; 2024, 01 and 105 give 202401105. The query is reopened for
                            ' each month, and the same condition is then searched to position on
                            ' the row.
                            RsMon = DbDisponibilita.OpenRecordset("Select * From Monitor Where NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and AMC = '" & AnnoA & CreaStringa(2 - Len(MeseA.ToString.Trim), "0") & MeseA.ToString.Trim & RsCamere.Fields("NumeroCamera").Value.ToString.Trim & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
                            RsMon.Requery()

                            RsMon.FindFirst("NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and AMC = '" & AnnoA & CreaStringa(2 - Len(MeseA.ToString.Trim), "0") & MeseA.ToString.Trim & RsCamere.Fields("NumeroCamera").Value.ToString.Trim & "'")

                            If RsMon.NoMatch = False Then
                                RsMon.Edit()
                            Else
                                ' A missing month row is created blank: Uso holds 1 character per
                                ' day (31), Codice 5 (155), and the name and colour fields 3 each
                                ' (93). The row is saved, found again and put in edit, so the code
                                ' below treats new and existing rows alike.
                                RsMon.AddNew()
                                RsMon.Fields("NumeroHotel").Value = RsScheda.Fields("NumeroHotel").Value
                                RsMon.Fields("AMC").Value = AnnoA & CreaStringa(2 - Len(MeseA.ToString.Trim), "0") & MeseA.ToString.Trim & RsCamere.Fields("NumeroCamera").Value.ToString.Trim
                                RsMon.Fields("Uso").Value = Space(31)
                                RsMon.Fields("Codice").Value = Space(155)
                                RsMon.Fields("Cliente").Value = Space(93)
                                RsMon.Fields("Red").Value = Space(93)
                                RsMon.Fields("Green").Value = Space(93)
                                RsMon.Fields("Blue").Value = Space(93)
                                RsMon.Update(1, False)
                                RsMon.FindFirst("NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and AMC = '" & AnnoA & Format(MeseA, "00") & RsCamere.Fields("NumeroCamera").Value.ToString.Trim & "'")
                                RsMon.Edit()
                            End If

                            ' The six month strings are edited in memory for the whole month and
                            ' written back together further down.
                            StringaUso = RsMon.Fields("Uso").Value
                            StringaCodice = RsMon.Fields("Codice").Value
                            StringaClienti = RsMon.Fields("Cliente").Value
                            StringaRed = RsMon.Fields("Red").Value
                            StringaGreen = RsMon.Fields("Green").Value
                            StringaBlue = RsMon.Fields("Blue").Value

                            ' Same month as departure: the fill runs from the arrival day to the
                            ' day before departure, so the departure night is excluded.
                            If AnnoA = AnnoP And MeseA = MeseP Then
                                For Var = GiorA To GiorP - 1
                                    If FlagCA = 0 Then
                                        ' Each field is rebuilt as prefix, new slot and suffix.
                                        ' Day Var is character Var of Uso, and characters
                                        ' (Var-1)*w+1 to Var*w of a w-wide field. For Var 3 in
                                        ' Codice, 10 characters are kept, 5 written and the last
                                        ' 140 kept, total 155. The length holds only if the stored
                                        ' string has its full width. Clearing writes 00000 as the
                                        ' code and spaces in the other fields.
                                        StringaUso = Left(StringaUso, Var - 1) & " " & Right(StringaUso, 31 - Var)
                                        StringaCodice = Left(StringaCodice, (Var - 1) * 5) & "00000" & Right(StringaCodice, (31 - Var) * 5)
                                        StringaClienti = Left(StringaClienti, (Var - 1) * 3) & "   " & Right(StringaClienti, (31 - Var) * 3)
                                        StringaRed = Left(StringaRed, (Var - 1) * 3) & "   " & Right(StringaRed, (31 - Var) * 3)
                                        StringaGreen = Left(StringaGreen, (Var - 1) * 3) & "   " & Right(StringaGreen, (31 - Var) * 3)
                                        StringaBlue = Left(StringaBlue, (Var - 1) * 3) & "   " & Right(StringaBlue, (31 - Var) * 3)
                                    Else
                                        ' Writing puts in the use letter, the 5-character booking
                                        ' number, the current 3-character name piece and each
                                        ' colour as three digits (red 64 becomes 064).
                                        StringaUso = Left(StringaUso, Var - 1) & TipoPrenotazione & Right(StringaUso, 31 - Var)
                                        StringaCodice = Left(StringaCodice, (Var - 1) * 5) & StrCodice & Right(StringaCodice, (31 - Var) * 5)
                                        StringaClienti = Left(StringaClienti, (Var - 1) * 3) & Mid(StringaClientiUS & "  ", Offset, 3) & Right(StringaClienti, (31 - Var) * 3)
                                        StringaRed = Left(StringaRed, (Var - 1) * 3) & Format(RedM0, "000") & Right(StringaRed, (31 - Var) * 3)
                                        StringaGreen = Left(StringaGreen, (Var - 1) * 3) & Format(GreenM0, "000") & Right(StringaGreen, (31 - Var) * 3)
                                        StringaBlue = Left(StringaBlue, (Var - 1) * 3) & Format(BlueM0, "000") & Right(StringaBlue, (31 - Var) * 3)
                                    End If
                                    ' When the pointer passes the end of the name, it restarts at
                                    ' 1 and the name is read again from the guest or header row.
                                    ' This reload does not repeat the company or agency
                                    ' substitution, so later cycles show the guest or header name.
                                    Offset = Offset + 3
                                    If Offset > Len(StringaClientiUS) Then
                                        If RsClienti.NoMatch = False And ParamGenerali(52) = "N" Then
                                            StringaClientiUS = " " & RsClienti.Fields("NomeCliente").Value.ToString.Trim
                                        Else
                                            StringaClientiUS = " " & RsScheda.Fields("NomeCliente").Value.ToString.Trim
                                        End If
                                        Offset = 1
                                    End If
                                Next
                                ' Setting the day to the departure day meets the month loop's end
                                ' condition.
                                GiorA = GiorP
                            Else
                                ' GiorniMese is shared, so February is set to 29 or 28 each time
                                ' before a month end is needed.
                                If Bisestile(AnnoA) And MeseA = 2 Then GiorniMese(2) = 29 Else GiorniMese(2) = 28
                                ' Earlier month: the fill runs through the month's last day
                                ' inclusive, then continues from the 1st of the next month,
                                ' rolling into January of the next year after December.
                                For Var = GiorA To GiorniMese(MeseA)
                                    If FlagCA = 0 Then
                                        StringaUso = Left(StringaUso, Var - 1) & " " & Right(StringaUso, 31 - Var)
                                        StringaCodice = Left(StringaCodice, (Var - 1) * 5) & "00000" & Right(StringaCodice, (31 - Var) * 5)
                                        StringaClienti = Left(StringaClienti, (Var - 1) * 3) & "   " & Right(StringaClienti, (31 - Var) * 3)
                                        StringaRed = Left(StringaRed, (Var - 1) * 3) & "   " & Right(StringaRed, (31 - Var) * 3)
                                        StringaGreen = Left(StringaGreen, (Var - 1) * 3) & "   " & Right(StringaGreen, (31 - Var) * 3)
                                        StringaBlue = Left(StringaBlue, (Var - 1) * 3) & "   " & Right(StringaBlue, (31 - Var) * 3)
                                    Else
                                        StringaUso = Left(StringaUso, Var - 1) & TipoPrenotazione & Right(StringaUso, 31 - Var)
                                        StringaCodice = Left(StringaCodice, (Var - 1) * 5) & StrCodice & Right(StringaCodice, (31 - Var) * 5)
                                        StringaClienti = Left(StringaClienti, (Var - 1) * 3) & Mid(StringaClientiUS & "  ", Offset, 3) & Right(StringaClienti, (31 - Var) * 3)
                                        StringaRed = Left(StringaRed, (Var - 1) * 3) & Format(RedM0, "000") & Right(StringaRed, (31 - Var) * 3)
                                        StringaGreen = Left(StringaGreen, (Var - 1) * 3) & Format(GreenM0, "000") & Right(StringaGreen, (31 - Var) * 3)
                                        StringaBlue = Left(StringaBlue, (Var - 1) * 3) & Format(BlueM0, "000") & Right(StringaBlue, (31 - Var) * 3)
                                    End If
                                    Offset = Offset + 3
                                    If Offset > Len(StringaClientiUS) Then
                                        If RsClienti.NoMatch = False And ParamGenerali(52) = "N" Then
                                            StringaClientiUS = " " & RsClienti.Fields("NomeCliente").Value.ToString.Trim
                                        Else
                                            StringaClientiUS = " " & RsScheda.Fields("NomeCliente").Value.ToString.Trim
                                        End If
                                        Offset = 1
                                    End If
                                Next
                                GiorA = 1
                                MeseA = MeseA + 1
                                If MeseA > 12 Then
                                    MeseA = 1
                                    AnnoA = AnnoA + 1
                                End If
                            End If
                            ' Each month row is saved before the loop moves on, so rows already
                            ' done stay saved if a later step stops the routine.
                            RsMon.Fields("Uso").Value = StringaUso
                            RsMon.Fields("Codice").Value = StringaCodice
                            RsMon.Fields("Cliente").Value = StringaClienti
                            RsMon.Fields("Red").Value = StringaRed
                            RsMon.Fields("Green").Value = StringaGreen
                            RsMon.Fields("Blue").Value = StringaBlue
                            RsMon.Update(1, False)
                        Loop

                        ' FindNext continues after the current room row with the same condition,
                        ' so each painted room is visited once.
                        RsCamere.FindNext("NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")
                    Loop

                End If
                ' Second pass: counts per room type. StringBk keeps the stored booking type,
                ' because TipoPrenotazione was remapped above and is reused for the room type
                ' below.
                StringBk = RsScheda.Fields("TipoPrenotazione").Value

                ' Visits the same room rows as the first pass; HotelRif equals the booking's hotel
                ' found above.
                RsCamere.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")

                Do While RsCamere.NoMatch = False
                    StringaOld = RsCamere.Fields("TipoCamera").Value
                    HotelCam = RsCamere.Fields("NumeroHotel").Value

                    ' A room of type D may come from another room type's allotment.
                    ' RifAllot_Prenotazione supplies that type; without a matching row the booked
                    ' type is kept.
                    If RsCamere.Fields("TipoPrenotazione").Value = "D" Then
                        RsRifAllot.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsCamere.Fields("NumeroPrenotazione").Value & " and NumeroCamera = '" & RsCamere.Fields("NumeroCamera").Value.ToString.Trim & "'")
                        If RsRifAllot.NoMatch = False Then
                            StringaOld = RsRifAllot.Fields("TipoCameraAll").Value.ToString.Trim
                        End If
                    End If

                    ' For an allotment booking (R) with a valid expiry later than the room's
                    ' arrival, counting starts at the expiry date. The dates compare correctly as
                    ' strings because both are yyyyMMdd: arrival 20240510 and expiry 20240512
                    ' start the count on the 12th.
                    If StringBk = "R" And RsScheda.Fields("DataScadenza").Value > "" And RsScheda.Fields("DataScadenza").Value > RsCamere.Fields("DataArrivo").Value And ControllaData(Mid(RsScheda.Fields("DataScadenza").Value, 7, 2) & "/" & Mid(RsScheda.Fields("DataScadenza").Value, 5, 2) & "/" & Mid(RsScheda.Fields("DataScadenza").Value, 1, 4)) = 1 Then
                        DataA = RsScheda.Fields("DataScadenza").Value
                    Else
                        DataA = RsCamere.Fields("DataArrivo").Value
                    End If

                    StrDataP = RsCamere.Fields("DataPartenza").Value

                    ' For R bookings, invalid dates do not stop the routine; the parts are then
                    ' taken with Val below.
                    If ControllaData(Mid(DataA, 7, 2) & "/" & Mid(DataA, 5, 2) & "/" & Mid(DataA, 1, 4)) = 0 Or ControllaData(Mid(StrDataP, 7, 2) & "/" & Mid(StrDataP, 5, 2) & "/" & Mid(StrDataP, 1, 4)) = 0 Then
                        If StringBk <> "R" Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n.") & " " & RsCamere.Fields("NumeroPrenotazione").Value, vbOKOnly, TM("Errore"))
                            Exit Sub
                        End If
                    End If
                    If ControllaDate(Mid(DataA, 7, 2) & "/" & Mid(DataA, 5, 2) & "/" & Mid(DataA, 1, 4), Mid(StrDataP, 7, 2) & "/" & Mid(StrDataP, 5, 2) & "/" & Mid(StrDataP, 1, 4)) = 0 Then
                        If StringBk <> "R" Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n.") & " " & RsCamere.Fields("NumeroPrenotazione").Value, vbOKOnly, TM("Errore"))
                            Exit Sub
                        End If
                    End If
                    ' Val turns a non-numeric part into 0 instead of raising an error.
                    GiorA = Val(Right(DataA, 2))
                    MeseA = Val(Mid(DataA, 5, 2))
                    AnnoA = Val(Left(DataA, 4))
                    GiorP = Val(Right(StrDataP, 2))
                    MeseP = Val(Mid(StrDataP, 5, 2))
                    AnnoP = Val(Left(StrDataP, 4))

                    'GESTIONE Gg di occ di mons.
                    GiorP = GiorP - 1
                    If GiorP = 0 Then
                        MeseP = MeseP - 1
                        If MeseP = 0 Then
                            MeseP = 12
                            AnnoP = AnnoP - 1
                        End If
                        If Bisestile(AnnoP) And MeseP = 2 Then
                            GiorniMese(2) = 29
                        Else
                            GiorniMese(2) = 28
                        End If
                        GiorP = GiorniMese(MeseP)
                    End If

                    ' Arrival is kept here and restored after the month loop.
                    GiorA1 = GiorA
                    MeseA1 = MeseA
                    AnnoA1 = AnnoA

                    ' Positions the room-type catalogue on the booked type, so its total Quantita
                    ' can seed a count row that does not exist yet.
                    RecManTipi.FindFirst("NumeroHotel = " & HotelCam & " and Sigla = '" & RsCamere.Fields("TipoCamera").Value.ToString.Trim & "'")
                    TipoPrenotazione = RsCamere.Fields("TipoCamera").Value.ToString.Trim
                    ' Rooms booked on this row; for R bookings it is replaced day by day with the
                    ' unused rooms from Riserva.
                    QuantCamere = RsCamere.Fields("QuantitàCamere").Value
                    QuantCameraT = RecManTipi.Fields("Quantita").Value

                    ' And binds tighter than Or, so the loop runs while the arrival pointer is on
                    ' or before the last counted day. Each iteration handles one month, either the
                    ' last one (same-month block) or an earlier one (month-end block).
                    Do While AnnoA < AnnoP Or AnnoA = AnnoP And MeseA < MeseP Or AnnoA = AnnoP And MeseA = MeseP And GiorA < GiorP Or AnnoA = AnnoP And MeseA = MeseP And GiorA = GiorP

                        ' Amt is yyyyMM, so May 2024 gives 202405; the row key appends the room
                        ' type to it.
                        Amt = AnnoA.ToString.Trim

                        If MeseA < 10 Then
                            Amt = Amt & "0" & MeseA.ToString.Trim
                        Else
                            Amt = Amt & MeseA.ToString.Trim
                        End If
                        'PER GARANZIA SI PONGONO LE CAMERE NON UTILIZZATE =TOT X ANNO MESE TIPO

                        If TipoPrenotazione.Trim <> StringaOld.Trim Then
                            ' When the room came from an allotment of another room type, that
                            ' type's row (keyed by StringaOld) is loaded too, so its Allotment
                            ' counter can be adjusted. A missing row is created the same way as
                            ' the booked type's row, with the allotment type's own Quantita.
                            ManTipi.FindFirst("NumeroHotel = " & HotelCam & " and AMT = '" & Amt & StringaOld & "'")
                            If ManTipi.NoMatch Then
                                RecManTipi.FindFirst("NumeroHotel = " & HotelCam & " and Sigla = '" & StringaOld.Trim & "'")
                                ManTipi.AddNew()
                                ManTipi.Fields("NumeroHotel").Value = HotelCam
                                ManTipi.Fields("AMT").Value = Amt & StringaOld 'inserimento codice su 5 bytes
                                LibereRIS = Space(155)
                                ConfRis = Space(155)
                                OccRis = Space(155)
                                OpzRis = Space(155)
                                AllotRis = Space(155)
                                For Var = 1 To 31
                                    ' A new row starts with every day's free count equal to the
                                    ' type's Quantita right-aligned in 5 (12 becomes three spaces
                                    ' then 12), and all other counters at 0.
                                    LibereRIS = Left(LibereRIS, (Var - 1) * 5) & Space(5 - Len(RecManTipi.Fields("Quantita").Value.ToString.Trim)) & RecManTipi.Fields("Quantita").Value.ToString.Trim & Right(LibereRIS, (31 - Var) * 5)
                                    OccRis = Left(OccRis, (Var - 1) * 5) & "    0" & Right(OccRis, (31 - Var) * 5)
                                    ConfRis = Left(ConfRis, (Var - 1) * 5) & "    0" & Right(ConfRis, (31 - Var) * 5)
                                    OpzRis = Left(OpzRis, (Var - 1) * 5) & "    0" & Right(OpzRis, (31 - Var) * 5)
                                    AllotRis = Left(AllotRis, (Var - 1) * 5) & "    0" & Right(AllotRis, (31 - Var) * 5)
                                Next
                                ManTipi.Fields("Libere").Value = LibereRIS
                                ManTipi.Fields("Occupate").Value = OccRis
                                ManTipi.Fields("Confermate").Value = ConfRis
                                ManTipi.Fields("Opzionate").Value = OpzRis
                                ManTipi.Fields("Allotment").Value = AllotRis
                                ' The row is saved at once, so the search that writes this month
                                ' back further down finds it.
                                ManTipi.Update(1, False)
                            Else
                                LibereRIS = ManTipi.Fields("Libere").Value
                                OccRis = ManTipi.Fields("Occupate").Value
                                ConfRis = ManTipi.Fields("Confermate").Value
                                OpzRis = ManTipi.Fields("Opzionate").Value
                                AllotRis = ManTipi.Fields("Allotment").Value
                            End If
                        End If

                        ' Booked room type's month row. A missing one is created with QuantCameraT
                        ' as each day's free count and zeros in the other counters, then saved
                        ' before its strings are worked on in memory.
                        Tb_QtaCamere.FindFirst("NumeroHotel = " & HotelCam & " and AMT = '" & Amt & TipoPrenotazione & "'")
                        If Tb_QtaCamere.NoMatch Then
                            Tb_QtaCamere.AddNew()
                            Tb_QtaCamere.Fields("NumeroHotel").Value = HotelCam
                            Tb_QtaCamere.Fields("AMT").Value = Amt & TipoPrenotazione 'inserimento codice su 5 bytes

                            LibereDS = Space(155)
                            ConfDs = Space(155)
                            OccDs = Space(155)
                            OpzDs = Space(155)
                            AllotDs = Space(155)

                            For Var = 1 To 31
                                LibereDS = Left(LibereDS, (Var - 1) * 5) & Space(5 - Len(QuantCameraT.ToString.Trim)) & QuantCameraT.ToString.Trim & Right(LibereDS, (31 - Var) * 5)


                                OccDs = Left(OccDs, (Var - 1) * 5) & "    0" & Right(OccDs, (31 - Var) * 5)
                                ConfDs = Left(ConfDs, (Var - 1) * 5) & "    0" & Right(ConfDs, (31 - Var) * 5)
                                OpzDs = Left(OpzDs, (Var - 1) * 5) & "    0" & Right(OpzDs, (31 - Var) * 5)
                                AllotDs = Left(AllotDs, (Var - 1) * 5) & "    0" & Right(AllotDs, (31 - Var) * 5)

                            Next
                            Tb_QtaCamere.Fields("Libere").Value = LibereDS
                            Tb_QtaCamere.Fields("Occupate").Value = OccDs

                            Tb_QtaCamere.Fields("Confermate").Value = ConfDs
                            Tb_QtaCamere.Fields("Opzionate").Value = OpzDs
                            Tb_QtaCamere.Fields("Allotment").Value = AllotDs
                            Tb_QtaCamere.Update(1, False)


                        Else
                            ' An existing row's strings are taken whole, changed in memory for
                            ' this month, and saved after the day loop.
                            LibereDS = Tb_QtaCamere.Fields("Libere").Value
                            OccDs = Tb_QtaCamere.Fields("Occupate").Value
                            ConfDs = Tb_QtaCamere.Fields("Confermate").Value
                            OpzDs = Tb_QtaCamere.Fields("Opzionate").Value
                            AllotDs = Tb_QtaCamere.Fields("Allotment").Value


                        End If

                        ' Last month of the stay: days from the arrival pointer to the last
                        ' counted day, both included.
                        If AnnoA = AnnoP And MeseA = MeseP Then
                            For Var = GiorA To GiorP
                                ' CurrData is the day as yyyyMMdd, the form DataAllotments has in
                                ' Riserva.
                                CurrData = AnnoA
                                If MeseA < 10 Then
                                    CurrData = CurrData & "0" & MeseA.ToString.Trim
                                Else
                                    CurrData = CurrData & MeseA.ToString.Trim
                                End If
                                If Var < 10 Then
                                    CurrData = CurrData & "0" & Var.ToString.Trim
                                Else
                                    CurrData = CurrData & Var.ToString.Trim
                                End If
                                ' For R bookings, the Riserva row for this booking, day and room
                                ' type gives the rooms still unused (a negative value counts as 0)
                                ' and the allotment's total. A missing row leaves both values as
                                ' last read.
                                If StringBk = "R" Then
                                    RecRis1.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & CurrData & "' and TipoCamere = '" & TipoPrenotazione & "'")
                                    If RecRis1.NoMatch = False Then
                                        QuantCamere = IIf(RecRis1.Fields("CamereNonUtilizzate").Value > 0, RecRis1.Fields("CamereNonUtilizzate").Value, 0)
                                        TotalCamere = RecRis1.Fields("TotaleCamere").Value
                                    End If
                                End If

                                ' Free count for day Var: 5 characters starting at (Var-1)*5+1, so
                                ' day 3 reads characters 11 to 15; Val ignores the leading spaces.
                                CameraNA = Val(Mid(LibereDS, 1 + ((Var - 1) * 5), 5))

                                ' Free rooms move by the allotment total for R and by the booked
                                ' quantity for the other types except D. For D they move only when
                                ' the allotment day has expired (Scaduto S) or has no Riserva row.
                                ' With FlagCA 1 they go down: 10 free and 2 rooms booked gives 8.
                                If StringBk <> "D" Then
                                    If StringBk = "R" Then
                                        If FlagCA = 1 Then
                                            CameraNA = CameraNA - TotalCamere
                                        Else
                                            CameraNA = CameraNA + TotalCamere
                                        End If
                                    Else
                                        If FlagCA = 1 Then
                                            CameraNA = CameraNA - QuantCamere
                                        Else
                                            CameraNA = CameraNA + QuantCamere
                                        End If
                                    End If
                                Else

                                    RecManRis.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("CodiceAllotment").Value & " and DataAllotments = '" & CurrData & "'")
                                    If RecManRis.NoMatch = False Then

                                        If RecManRis.Fields("Scaduto").Value = "S" Then
                                            If FlagCA = 1 Then
                                                CameraNA = CameraNA - QuantCamere
                                            Else
                                                CameraNA = CameraNA + QuantCamere
                                            End If
                                        End If

                                    Else

                                        If FlagCA = 1 Then
                                            CameraNA = CameraNA - QuantCamere
                                        Else
                                            CameraNA = CameraNA + QuantCamere
                                        End If
                                    End If

                                End If


                                ' Written back right-aligned in 5. A value needing more than 5
                                ' characters, such as -10000, makes Space's count negative and
                                ' raises an error.
                                LibereDS = Left(LibereDS, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(LibereDS, (31 - Var) * 5) '5 bytes

                                ' Second counter, moved opposite to the free count: C goes to
                                ' Confermate, O and T to Opzionate, R to Allotment by the unused
                                ' rooms, and D to Confermate plus the allotment counter. Type 1
                                ' and unknown types change only the free count.
                                If StringBk <> "C" Then
                                    If StringBk <> "D" Then
                                        If StringBk = "O" Or StringBk = "T" Then
                                            CameraNA = Val(Mid(OpzDs, 1 + ((Var - 1) * 5), 5))
                                            If FlagCA = 1 Then
                                                CameraNA = CameraNA + QuantCamere
                                            Else
                                                CameraNA = CameraNA - QuantCamere
                                            End If
                                            OpzDs = Left(OpzDs, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(OpzDs, (31 - Var) * 5)
                                        ElseIf StringBk = "R" Then
                                            CameraNA = Val(Mid(AllotDs, 1 + ((Var - 1) * 5), 5))
                                            If FlagCA = 1 Then
                                                CameraNA = CameraNA + QuantCamere
                                            Else
                                                CameraNA = CameraNA - QuantCamere
                                            End If
                                            AllotDs = Left(AllotDs, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(AllotDs, (31 - Var) * 5)
                                        End If
                                    Else

                                        CameraNA = Val(Mid(ConfDs, 1 + ((Var - 1) * 5), 5))

                                        If FlagCA = 1 Then
                                            CameraNA = CameraNA + QuantCamere
                                        Else
                                            CameraNA = CameraNA - QuantCamere
                                        End If
                                        ConfDs = Left(ConfDs, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(ConfDs, (31 - Var) * 5)


                                        ' The allotment counter of a D room is read from the
                                        ' allotment type's row when that type differs from the
                                        ' booked one, otherwise from the booked row.
                                        If TipoPrenotazione.Trim <> StringaOld.Trim Then
                                            CameraNA = Val(Mid(AllotRis, 1 + ((Var - 1) * 5), 5))
                                        Else
                                            CameraNA = Val(Mid(AllotDs, 1 + ((Var - 1) * 5), 5))
                                        End If

                                        ' On an active allotment day (Riserva row found and not
                                        ' expired), taking the rooms lowers the allotment counter
                                        ' instead of the free count. Each such D room therefore
                                        ' moves either the free count or the allotment count,
                                        ' never both; with no Riserva row only the free count
                                        ' moves.
                                        RecManRis.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("CodiceAllotment").Value & " and DataAllotments = '" & CurrData & "'")
                                        If RecManRis.NoMatch = False Then
                                            If RecManRis.Fields("Scaduto").Value <> "S" Then

                                                If FlagCA = 1 Then
                                                    CameraNA = CameraNA - QuantCamere
                                                Else
                                                    CameraNA = CameraNA + QuantCamere
                                                End If
                                            End If
                                        End If

                                        ' The value goes back to whichever row it was read from,
                                        ' the allotment type's or the booked type's.
                                        If TipoPrenotazione.Trim <> StringaOld.Trim Then
                                            AllotRis = Left(AllotRis, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(AllotRis, (31 - Var) * 5)
                                        Else
                                            AllotDs = Left(AllotDs, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(AllotDs, (31 - Var) * 5)
                                        End If
                                    End If
                                Else
                                    CameraNA = Val(Mid(ConfDs, 1 + ((Var - 1) * 5), 5))
                                    If FlagCA = 1 Then
                                        CameraNA = CameraNA + QuantCamere
                                    Else
                                        CameraNA = CameraNA - QuantCamere
                                    End If
                                    ConfDs = Left(ConfDs, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(ConfDs, (31 - Var) * 5)
                                End If
                            Next
                            ' Moving past the last counted day ends the month loop; the month-end
                            ' block below is then skipped, because its condition needs an earlier
                            ' month.
                            GiorA = GiorP + 1
                        End If

                        ' Earlier month: the same day rules as the block above apply, from the
                        ' arrival pointer through the month's last day, then on to the 1st of the
                        ' next month.
                        If AnnoA = AnnoP And MeseA < MeseP Or AnnoA < AnnoP Then
                            If Bisestile(AnnoA) And MeseA = 2 Then
                                GiorniMese(2) = 29
                            Else
                                GiorniMese(2) = 28
                            End If
                            For Var = GiorA To GiorniMese(MeseA)
                                CurrData = AnnoA
                                If MeseA < 10 Then
                                    CurrData = CurrData & "0" & MeseA.ToString.Trim
                                Else
                                    CurrData = CurrData & MeseA.ToString.Trim
                                End If
                                If Var < 10 Then
                                    CurrData = CurrData & "0" & Var.ToString.Trim
                                Else
                                    CurrData = CurrData & Var.ToString.Trim
                                End If
                                ' Riserva is read per day here too, so in an R booking QuantCamere
                                ' and TotalCamere can differ from one day to the next.
                                If StringBk = "R" Then
                                    RecRis1.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & CurrData & "' and TipoCamere = '" & TipoPrenotazione & "'")
                                    If RecRis1.NoMatch = False Then
                                        QuantCamere = IIf(RecRis1.Fields("CamereNonUtilizzate").Value > 0, RecRis1.Fields("CamereNonUtilizzate").Value, 0)
                                        TotalCamere = RecRis1.Fields("TotaleCamere").Value
                                    End If
                                End If
                                CameraNA = Val(Mid(LibereDS, 1 + ((Var - 1) * 5), 5))
                                If StringBk <> "D" Then
                                    If StringBk = "R" Then
                                        If FlagCA = 1 Then
                                            CameraNA = CameraNA - TotalCamere
                                        Else
                                            CameraNA = CameraNA + TotalCamere
                                        End If
                                    Else
                                        If FlagCA = 1 Then
                                            CameraNA = CameraNA - QuantCamere
                                        Else
                                            CameraNA = CameraNA + QuantCamere
                                        End If
                                    End If
                                Else

                                    RecManRis.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("CodiceAllotment").Value & " and DataAllotments = '" & CurrData & "'")
                                    If RecManRis.NoMatch = False Then

                                        If RecManRis.Fields("Scaduto").Value = "S" Then
                                            If FlagCA = 1 Then
                                                CameraNA = CameraNA - QuantCamere
                                            Else
                                                CameraNA = CameraNA + QuantCamere
                                            End If
                                        End If

                                    Else

                                        If FlagCA = 1 Then
                                            CameraNA = CameraNA - QuantCamere
                                        Else
                                            CameraNA = CameraNA + QuantCamere
                                        End If
                                    End If

                                End If


                                LibereDS = Left(LibereDS, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(LibereDS, (31 - Var) * 5) '5 bytes
                                If StringBk <> "C" Then
                                    If StringBk <> "D" Then
                                        If StringBk = "O" Or StringBk = "T" Then
                                            CameraNA = Val(Mid(OpzDs, 1 + ((Var - 1) * 5), 5))
                                            If FlagCA = 1 Then
                                                CameraNA = CameraNA + QuantCamere
                                            Else
                                                CameraNA = CameraNA - QuantCamere
                                            End If
                                            OpzDs = Left(OpzDs, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(OpzDs, (31 - Var) * 5)
                                        ElseIf StringBk = "R" Then
                                            CameraNA = Val(Mid(AllotDs, 1 + ((Var - 1) * 5), 5))
                                            If FlagCA = 1 Then
                                                CameraNA = CameraNA + QuantCamere
                                            Else
                                                CameraNA = CameraNA - QuantCamere
                                            End If
                                            AllotDs = Left(AllotDs, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(AllotDs, (31 - Var) * 5)
                                        End If
                                    Else

                                        CameraNA = Val(Mid(ConfDs, 1 + ((Var - 1) * 5), 5))

                                        If FlagCA = 1 Then
                                            CameraNA = CameraNA + QuantCamere
                                        Else
                                            CameraNA = CameraNA - QuantCamere
                                        End If
                                        ConfDs = Left(ConfDs, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(ConfDs, (31 - Var) * 5)


                                        If TipoPrenotazione.Trim <> StringaOld.Trim Then
                                            CameraNA = Val(Mid(AllotRis, 1 + ((Var - 1) * 5), 5))
                                        Else
                                            CameraNA = Val(Mid(AllotDs, 1 + ((Var - 1) * 5), 5))
                                        End If

                                        RecManRis.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("CodiceAllotment").Value & " and DataAllotments = '" & CurrData & "'")
                                        If RecManRis.NoMatch = False Then
                                            If RecManRis.Fields("Scaduto").Value <> "S" Then

                                                If FlagCA = 1 Then
                                                    CameraNA = CameraNA - QuantCamere
                                                Else
                                                    CameraNA = CameraNA + QuantCamere
                                                End If
                                            End If
                                        End If

                                        If TipoPrenotazione.Trim <> StringaOld.Trim Then
                                            AllotRis = Left(AllotRis, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(AllotRis, (31 - Var) * 5)
                                        Else
                                            AllotDs = Left(AllotDs, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(AllotDs, (31 - Var) * 5)
                                        End If
                                    End If
                                Else
                                    CameraNA = Val(Mid(ConfDs, 1 + ((Var - 1) * 5), 5))
                                    If FlagCA = 1 Then
                                        CameraNA = CameraNA + QuantCamere
                                    Else
                                        CameraNA = CameraNA - QuantCamere
                                    End If
                                    ConfDs = Left(ConfDs, (Var - 1) * 5) & Space(5 - Len(CameraNA.ToString.Trim)) & CameraNA.ToString.Trim & Right(ConfDs, (31 - Var) * 5)
                                End If
                            Next
                            ' Next month, rolling the year after December; the loop condition then
                            ' decides whether another month-end pass or the same-month pass
                            ' follows.
                            GiorA = 1
                            MeseA = MeseA + 1
                            If MeseA > 12 Then
                                MeseA = 1
                                AnnoA = AnnoA + 1
                            End If
                        End If

                        'UPDATE tcamere
                        Tb_QtaCamere.FindFirst("NumeroHotel = " & HotelCam & " and AMT = '" & Amt & TipoPrenotazione & "'")
                        If Tb_QtaCamere.NoMatch = False Then
                            Tb_QtaCamere.Edit()
                            Tb_QtaCamere.Fields("Libere").Value = LibereDS
                            Tb_QtaCamere.Fields("Confermate").Value = ConfDs
                            Tb_QtaCamere.Fields("Opzionate").Value = OpzDs
                            Tb_QtaCamere.Fields("Allotment").Value = AllotDs
                            Tb_QtaCamere.Update(1, False)
                        End If

                        ' When the allotment came from another room type, that type's row is saved
                        ' too; only its Allotment string was changed above.
                        If TipoPrenotazione.Trim <> StringaOld.Trim Then
                            'UPDATE tcamere
                            ManTipi.FindFirst("NumeroHotel = " & HotelCam & " and AMT = '" & Amt & StringaOld & "'")
                            If ManTipi.NoMatch = False Then
                                ManTipi.Edit()
                                ManTipi.Fields("Libere").Value = LibereRIS
                                ManTipi.Fields("Confermate").Value = ConfRis
                                ManTipi.Fields("Opzionate").Value = OpzRis
                                ManTipi.Fields("Allotment").Value = AllotRis
                                ManTipi.Update(1, False)
                            End If
                        End If

                    Loop

                    ' Restores the arrival saved before the month loop.
                    GiorA = GiorA1
                    MeseA = MeseA1
                    AnnoA = AnnoA1


                    RsCamere.FindNext("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")
                Loop
            End If

            ' Closes the booking, colour and allotment databases opened in the P branch.
            DBAlt.Close()
            DbScheda.Close()
            DbCamere.Close()
            DbColori.Close()
            DbRifAllot.Close()
            DbClienti.Close()
        End If

        ' Closed for every PC value, matching the opens at the start.
        DbDisp.Close()

        DbDisponibilita.Close()
    End Sub

End Module
