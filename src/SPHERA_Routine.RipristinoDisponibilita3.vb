' Renumbers guest rows of hotel HotelRif whose DataPartenzaReale is after Oggi, and repaints
' selected stays on the room monitor and in room-type availability. RS walks the guest rows in
' arrival, room and progressive order. For the first row of each room run whose Partito is "S",
' the stay is written into RMon rows, one per year, month and room, with fixed-width slots for
' each day. The same nights are then charged to RDis rows, one per year, month and room type,
' which hold 5-character counters for each day. RMon, RDis, RSCMC, GiorniMese and HotelRif are
' shared module state that must already be open or set when this is called.
Partial Module SPHERA_Routine

    ''' <summary>
    ''' Oggi is compared as text against DataPartenzaReale, so only stays ending after it are
    ''' touched. Each matched row gets NumeroComponente rewritten. Only the first row of a room run
    ''' with Partito "S" also updates RMon and RDis.
    ''' </summary>
    Public Sub RipristinoDisponibilita3(ByVal Oggi As String)

        Dim DBDC As DAO.Database
        Dim DBSC As DAO.Database
        Dim DBNC As DAO.Database
        Dim DBTC As DAO.Database
        Dim RS As DAO.Recordset
        Dim RSD As DAO.Recordset
        Dim RSNC As DAO.Recordset
        Dim RSTC As DAO.Recordset
        Dim GGCheck As Integer
        Dim MMCheck As Integer
        Dim GGCheckFine As Integer
        Dim MMCheckFine As Integer
        Dim AACheck As Integer
        Dim AACheckFine As Integer
        Dim NumInc As Integer
        Dim TestoArrivo As String
        Dim TestoPartenza As String
        Dim StringaUso As String
        Dim StringaCodice As String
        Dim StringaCliente As String
        Dim StatoMonitor As String
        Dim DescMonitor As String
        Dim StringaProgressivo As String
        Dim StringaRed As String
        Dim StringaGreen As String
        Dim StringaBlue As String
        Dim Posizione As Integer
        Dim RedNormale As Integer
        Dim GreenNormale As Integer
        Dim BlueNormale As Integer
        Dim ArrDatoCamera As String
        Dim IndiceAlloggio As Integer
        Dim JJ As Integer
        Dim StepInc As Integer
        Dim VecchioNumeroCamera As String
        Dim GGCheckOrig As Integer
        Dim MMCheckOrig As Integer
        Dim AACheckOrig As Integer
        Dim FineRaggiunta As Integer
        Dim LiberePrec As Integer
        Dim OccupatePrec As Integer
        Dim Incremento As Integer
        Dim QuantitaCamere As Integer
        Dim NumeroHotel As Integer
        Dim MeseAnno As String
        Dim StringaLibere As String
        ' These start empty and are reused across RDis rows: after an Edit they hold that row's
        ' stored strings, and a new row rebuilds them slot by slot.
        Dim StringaConfermate As String = ""
        Dim StringaOpzionate As String = ""
        Dim StringaOccupate As String = ""
        Dim StringaAllotment As String = ""
        ' Doubling single quotes lets Oggi sit inside the quoted literal of both the SQL text and
        ' the FindFirst/FindNext criteria.
        Dim OggiSql As String = Replace(Oggi, "'", "''")

        ' The SHDATI environment value is glued directly to the file name, so it must already end
        ' with a path separator.
        DBTC = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "TipiCamere.mdb")
        RSTC = DBTC.OpenRecordset("TipiCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        DBNC = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
        RSNC = DBNC.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' NumInc = 1 makes the availability pass take rooms (free down, occupied up), and StepInc
        ' = 1 makes the monitor pass write the stay. Neither changes inside this routine.
        NumInc = 1
        StepInc = 1
        VecchioNumeroCamera = ""
        IndiceAlloggio = 1

        DBSC = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "SchedaStoricoClienti.mdb")
        ' Rows are ordered by DataArrivo before NumeroCamera, so a room's run is a stretch of
        ' consecutive rows with the same room number, not every row for that room.
        RS = DBSC.OpenRecordset("SELECT * FROM Scheda_Cliente Where NumeroHotel = " & HotelRif & " and DataPartenzaReale > '" & OggiSql & "' ORDER BY DataArrivo, NumeroCamera, NumeroProgressivo ASC", DAO.RecordsetTypeEnum.dbOpenDynaset)
        DBDC = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "DittaStoricoClienti.mdb")
        RSD = DBDC.OpenRecordset("Ditta_Intestataria", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' The same criteria as the query drive FindFirst/FindNext, and NoMatch after the search
        ' ends the walk.
        RS.FindFirst("NumeroHotel = " & HotelRif & " and DataPartenzaReale > '" & OggiSql & "'")
        Do While RS.NoMatch = False

            ' A change of room number starts a new run, so numbering restarts at 1. Trim makes
            ' padded and unpadded room numbers compare equal.
            If (VecchioNumeroCamera <> Trim(RS.Fields("NumeroCamera").Value)) Then
                IndiceAlloggio = 1
                VecchioNumeroCamera = Trim(RS.Fields("NumeroCamera").Value)
            End If

            ' This edit stays pending while RMon and RDis are written below; it is committed only
            ' by the Update at the end of the iteration.
            RS.Edit()
            RS.Fields("NumeroComponente").Value = IndiceAlloggio
            IndiceAlloggio = IndiceAlloggio + 1
            ' IndiceAlloggio was just incremented, so 2 means this row received number 1. Only the
            ' first guest of each room run who has departed is repainted.
            If (IndiceAlloggio = 2) And RS.Fields("Partito").Value = "S" Then

                ' The background colour is read from the RSCMC row with Tipo PARTE, Utente SFONDO
                ' and Codice 0, and painted into every day of the stay.
                RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'PARTE' and Utente = 'SFONDO' and Codice = 0")
                If RSCMC.NoMatch = False Then
                    RedNormale = RSCMC.Fields("R").Value
                    GreenNormale = RSCMC.Fields("G").Value
                    BlueNormale = RSCMC.Fields("B").Value
                Else
                    ' With no such row, white (255,255,255) is used.
                    RedNormale = 255
                    GreenNormale = 255
                    BlueNormale = 255
                End If

                ' Right-aligns the progressive number in 5 characters, one Codice slot: for 42,
                ' Str gives " 42", trimmed to "42", then three spaces are prefixed to give "
                ' 42".
                StringaProgressivo = Space(5 - Len(Trim(Right(Str(RS.Fields("NumeroProgressivo").Value), 5)))) & Trim(Right(Str(RS.Fields("NumeroProgressivo").Value), 5))
                ArrDatoCamera = Trim(CercaTipoColore(RS.Fields("Commento").Value))
                DescMonitor = " " & Trim(RS.Fields("NomeCliente").Value)
                ' Padded to whole 3-character slots: a shorter last slot shortened Cliente and moved
                ' the days after it.
                DescMonitor = DescMonitor & Space((3 - Len(DescMonitor) Mod 3) Mod 3)
                ' Posizione is the 1-based start of the next 3-character piece of DescMonitor to
                ' paint into a day's Cliente slot.
                Posizione = 1

                TestoArrivo = RS.Fields("DataArrivo").Value
                TestoPartenza = RS.Fields("DataPartenza").Value
                ' Dates are read as YYYYMMDD text: year from the first four characters, month from
                ' characters 5–6, day from the last two, each converted implicitly to Integer.
                GGCheck = Right(TestoArrivo, 2)
                MMCheck = Mid(TestoArrivo, 5, 2)
                AACheck = Left(TestoArrivo, 4)
                GGCheckFine = Right(TestoPartenza, 2)
                MMCheckFine = Mid(TestoPartenza, 5, 2)
                AACheckFine = Left(TestoPartenza, 4)
                ' "O" is the one-character Uso mark written for each painted day.
                StatoMonitor = "O"

                ' A stay that arrives and leaves on the same day never enters the loop below, so
                ' its single day is painted here.
                If (AACheck = AACheckFine And MMCheck = MMCheckFine And GGCheck = GGCheckFine) Then
                    ' The AMC key is year, zero-padded month and trimmed room number, for example
                    ' 2024 + "03" + "101" gives "202403101".
                    RMon.FindFirst("NumeroHotel = " & RS.Fields("NumeroHotel").Value & " and AMC = '" & AACheck & Format(MMCheck, "00") & Trim(RS.Fields("NumeroCamera").Value) & "'")
                    If RMon.NoMatch = False Then
                        RMon.Edit()
                    Else
                        ' A new monitor row is blank for 31 days: 1 character per day in Uso, 5 in
                        ' Codice (155), and 3 in Cliente and each colour channel (93).
                        RMon.AddNew()
                        RMon.Fields("NumeroHotel").Value = RS.Fields("NumeroHotel").Value
                        ' CreaStringa pads the month to two digits here, so the stored AMC must
                        ' equal the Format(MMCheck, "00") key used in the searches, or the re-find
                        ' below misses the new row.
                        RMon.Fields("AMC").Value = AACheck & CreaStringa(2 - Len(MMCheck.ToString.Trim), "0") & MMCheck.ToString.Trim & Trim(RS.Fields("NumeroCamera").Value)
                        RMon.Fields("Uso").Value = Space(31)
                        RMon.Fields("Codice").Value = Space(155)
                        RMon.Fields("Cliente").Value = Space(31 * 3)
                        RMon.Fields("Red").Value = Space(31 * 3)
                        RMon.Fields("Green").Value = Space(31 * 3)
                        RMon.Fields("Blue").Value = Space(31 * 3)
                        RMon.Update(1, False)
                        ' After AddNew and Update, DAO leaves the current record where it was
                        ' before AddNew, so the row is located again before Edit.
                        RMon.FindFirst("NumeroHotel = " & RS.Fields("NumeroHotel").Value & " and AMC = '" & AACheck & Format(MMCheck, "00") & Trim(RS.Fields("NumeroCamera").Value) & "'")
                        RMon.Edit()
                    End If

                    StringaUso = RMon.Fields("Uso").Value
                    StringaCodice = RMon.Fields("Codice").Value
                    StringaCliente = RMon.Fields("Cliente").Value
                    StringaRed = RMon.Fields("Red").Value
                    StringaGreen = RMon.Fields("Green").Value
                    StringaBlue = RMon.Fields("Blue").Value

                    ' JJ is the day of the month and picks the slot to overwrite.
                    JJ = GGCheck

                    ' Each splice keeps (JJ-1) slots on the left and (31-JJ) on the right, so the
                    ' total length is unchanged. For JJ = 10 in Codice, 45 characters are kept,
                    ' then 5 written, then 105 kept, giving 155.
                    If StepInc = 0 Then
                        StringaUso = Left(StringaUso, JJ - 1) & " " & Right(StringaUso, 31 - JJ)
                        StringaCodice = Left(StringaCodice, (JJ - 1) * 5) & "00000" & Right(StringaCodice, (31 - JJ) * 5)
                        StringaCliente = Left(StringaCliente, (JJ - 1) * 3) & "   " & Right(StringaCliente, (31 - JJ) * 3)
                        StringaRed = Left(StringaRed, (JJ - 1) * 3) & "   " & Right(StringaRed, (31 - JJ) * 3)
                        StringaGreen = Left(StringaGreen, (JJ - 1) * 3) & "   " & Right(StringaGreen, (31 - JJ) * 3)
                        StringaBlue = Left(StringaBlue, (JJ - 1) * 3) & "   " & Right(StringaBlue, (31 - JJ) * 3)
                    Else
                        StringaUso = Left(StringaUso, JJ - 1) & StatoMonitor & Right(StringaUso, 31 - JJ)
                        StringaCodice = Left(StringaCodice, (JJ - 1) * 5) & StringaProgressivo & Right(StringaCodice, (31 - JJ) * 5)
                        StringaCliente = Left(StringaCliente, (JJ - 1) * 3) & Mid(DescMonitor, Posizione, 3) & Right(StringaCliente, (31 - JJ) * 3)
                        StringaRed = Left(StringaRed, (JJ - 1) * 3) & Format(RedNormale, "000") & Right(StringaRed, (31 - JJ) * 3)
                        StringaGreen = Left(StringaGreen, (JJ - 1) * 3) & Format(GreenNormale, "000") & Right(StringaGreen, (31 - JJ) * 3)
                        StringaBlue = Left(StringaBlue, (JJ - 1) * 3) & Format(BlueNormale, "000") & Right(StringaBlue, (31 - JJ) * 3)
                    End If

                    RMon.Fields("Uso").Value = StringaUso
                    RMon.Fields("Codice").Value = StringaCodice
                    RMon.Fields("Cliente").Value = StringaCliente
                    RMon.Fields("Red").Value = StringaRed
                    RMon.Fields("Green").Value = StringaGreen
                    RMon.Fields("Blue").Value = StringaBlue
                    RMon.Update(1, False)
                End If

                ' Each pass paints one calendar month of the stay into that month's monitor row,
                ' then either reaches the departure date or moves to day 1 of the next month.
                Do While Not (AACheck = AACheckFine And MMCheck = MMCheckFine And GGCheck = GGCheckFine)

                    RMon.FindFirst("NumeroHotel = " & RS.Fields("NumeroHotel").Value & " and AMC = '" & AACheck & Format(MMCheck, "00") & Trim(RS.Fields("NumeroCamera").Value) & "'")
                    If RMon.NoMatch = False Then
                        RMon.Edit()
                    Else
                        RMon.AddNew()
                        RMon.Fields("NumeroHotel").Value = RS.Fields("NumeroHotel").Value
                        RMon.Fields("AMC").Value = AACheck & CreaStringa(2 - Len(MMCheck.ToString.Trim), "0") & MMCheck.ToString.Trim & Trim(RS.Fields("NumeroCamera").Value)
                        RMon.Fields("Uso").Value = Space(31)
                        RMon.Fields("Codice").Value = Space(155)
                        RMon.Fields("Cliente").Value = Space(31 * 3)
                        RMon.Fields("Red").Value = Space(31 * 3)
                        RMon.Fields("Green").Value = Space(31 * 3)
                        RMon.Fields("Blue").Value = Space(31 * 3)
                        RMon.Update(1, False)
                        RMon.FindFirst("NumeroHotel = " & RS.Fields("NumeroHotel").Value & " and AMC = '" & AACheck & Format(MMCheck, "00") & Trim(RS.Fields("NumeroCamera").Value) & "'")
                        RMon.Edit()
                    End If

                    StringaUso = RMon.Fields("Uso").Value
                    StringaCodice = RMon.Fields("Codice").Value
                    StringaCliente = RMon.Fields("Cliente").Value
                    StringaRed = RMon.Fields("Red").Value
                    StringaGreen = RMon.Fields("Green").Value
                    StringaBlue = RMon.Fields("Blue").Value

                    ' In the departure month the loop stops at GGCheckFine - 1, so the departure
                    ' day itself is not painted.
                    If (AACheck = AACheckFine And MMCheck = MMCheckFine) Then

                        For JJ = GGCheck To GGCheckFine - 1

                            If StepInc = 0 Then
                                StringaUso = Left(StringaUso, JJ - 1) & " " & Right(StringaUso, 31 - JJ)
                                StringaCodice = Left(StringaCodice, (JJ - 1) * 5) & "00000" & Right(StringaCodice, (31 - JJ) * 5)
                                StringaCliente = Left(StringaCliente, (JJ - 1) * 3) & "   " & Right(StringaCliente, (31 - JJ) * 3)
                                StringaRed = Left(StringaRed, (JJ - 1) * 3) & "   " & Right(StringaRed, (31 - JJ) * 3)
                                StringaGreen = Left(StringaGreen, (JJ - 1) * 3) & "   " & Right(StringaGreen, (31 - JJ) * 3)
                                StringaBlue = Left(StringaBlue, (JJ - 1) * 3) & "   " & Right(StringaBlue, (31 - JJ) * 3)
                            Else
                                StringaUso = Left(StringaUso, JJ - 1) & StatoMonitor & Right(StringaUso, 31 - JJ)
                                StringaCodice = Left(StringaCodice, (JJ - 1) * 5) & StringaProgressivo & Right(StringaCodice, (31 - JJ) * 5)
                                StringaCliente = Left(StringaCliente, (JJ - 1) * 3) & Mid(DescMonitor, Posizione, 3) & Right(StringaCliente, (31 - JJ) * 3)
                                StringaRed = Left(StringaRed, (JJ - 1) * 3) & Format(RedNormale, "000") & Right(StringaRed, (31 - JJ) * 3)
                                StringaGreen = Left(StringaGreen, (JJ - 1) * 3) & Format(GreenNormale, "000") & Right(StringaGreen, (31 - JJ) * 3)
                                StringaBlue = Left(StringaBlue, (JJ - 1) * 3) & Format(BlueNormale, "000") & Right(StringaBlue, (31 - JJ) * 3)
                            End If

                            ' The name is spread 3 characters per day and starts again when it
                            ' runs out. " ROSSI" is 6 long, so successive days show " RO", "SSI",
                            ' " RO". Posizione carries over across a month boundary.
                            Posizione = Posizione + 3
                            If Posizione > Len(DescMonitor) Then
                                Posizione = 1
                            End If
                        Next JJ
                        ' Setting the day to the departure day makes the Do While condition false
                        ' after this month is written.
                        GGCheck = GGCheckFine
                    Else
                        ' GiorniMese(2) is shared and rewritten on each use. It becomes 29 only
                        ' when Bisestile returns true for AACheck and the month is February, and
                        ' 28 otherwise.
                        If ((Bisestile(AACheck)) And MMCheck = 2) Then
                            GiorniMese(2) = 29
                        Else
                            GiorniMese(2) = 28
                        End If

                        For JJ = GGCheck To GiorniMese(MMCheck)
                            If StepInc = 0 Then
                                StringaUso = Left(StringaUso, JJ - 1) & " " & Right(StringaUso, 31 - JJ)
                                StringaCodice = Left(StringaCodice, (JJ - 1) * 5) & "00000" & Right(StringaCodice, (31 - JJ) * 5)
                                StringaCliente = Left(StringaCliente, (JJ - 1) * 3) & "   " & Right(StringaCliente, (31 - JJ) * 3)
                                StringaRed = Left(StringaRed, (JJ - 1) * 3) & "   " & Right(StringaRed, (31 - JJ) * 3)
                                StringaGreen = Left(StringaGreen, (JJ - 1) * 3) & "   " & Right(StringaGreen, (31 - JJ) * 3)
                                StringaBlue = Left(StringaBlue, (JJ - 1) * 3) & "   " & Right(StringaBlue, (31 - JJ) * 3)
                            Else
                                StringaUso = Left(StringaUso, JJ - 1) & StatoMonitor & Right(StringaUso, 31 - JJ)
                                StringaCodice = Left(StringaCodice, (JJ - 1) * 5) & StringaProgressivo & Right(StringaCodice, (31 - JJ) * 5)
                                StringaCliente = Left(StringaCliente, (JJ - 1) * 3) & Mid(DescMonitor, Posizione, 3) & Right(StringaCliente, (31 - JJ) * 3)
                                StringaRed = Left(StringaRed, (JJ - 1) * 3) & Format(RedNormale, "000") & Right(StringaRed, (31 - JJ) * 3)
                                StringaGreen = Left(StringaGreen, (JJ - 1) * 3) & Format(GreenNormale, "000") & Right(StringaGreen, (31 - JJ) * 3)
                                StringaBlue = Left(StringaBlue, (JJ - 1) * 3) & Format(BlueNormale, "000") & Right(StringaBlue, (31 - JJ) * 3)
                            End If

                            Posizione = Posizione + 3
                            If Posizione > Len(DescMonitor) Then
                                Posizione = 1
                            End If
                        Next JJ
                        ' After a full month, painting continues from day 1 of the next month,
                        ' with December rolling over to January of the next year.
                        GGCheck = 1
                        MMCheck = MMCheck + 1
                        If MMCheck > 12 Then
                            MMCheck = 1
                            AACheck = AACheck + 1
                        End If
                    End If

                    RMon.Fields("Uso").Value = StringaUso
                    RMon.Fields("Codice").Value = StringaCodice
                    RMon.Fields("Cliente").Value = StringaCliente
                    RMon.Fields("Red").Value = StringaRed
                    RMon.Fields("Green").Value = StringaGreen
                    RMon.Fields("Blue").Value = StringaBlue
                    ' One Update commits the whole month's slots, whether the row was found or
                    ' just added.
                    RMon.Update(1, False)

                Loop

                ' Second pass: the nights of the same stay are counted against the room type's
                ' availability, from arrival up to and including the night before departure.
                NumeroHotel = RS.Fields("NumeroHotel").Value
                GGCheck = Val(Right(RS.Fields("DataArrivo").Value, 2))
                MMCheck = Val(Mid(RS.Fields("DataArrivo").Value, 5, 2))
                AACheck = Val(Left(RS.Fields("DataArrivo").Value, 4))
                GGCheckFine = Val(Right(RS.Fields("DataPartenza").Value, 2))
                MMCheckFine = Val(Mid(RS.Fields("DataPartenza").Value, 5, 2))
                AACheckFine = Val(Left(RS.Fields("DataPartenza").Value, 4))
                ' The end becomes the last night. Departure 20240301 gives day 0, which steps back
                ' to month 2; because Bisestile(2024) is true, the last night is 20240229.
                GGCheckFine = GGCheckFine + -1
                If GGCheckFine = 0 Then
                    MMCheckFine = MMCheckFine + -1
                    If MMCheckFine = 0 Then
                        MMCheckFine = 12
                        AACheckFine = AACheckFine + -1
                    End If
                    If ((Bisestile(AACheckFine)) And MMCheckFine = 2) Then
                        GiorniMese(2) = 29
                    Else
                        GiorniMese(2) = 28
                    End If
                    GGCheckFine = GiorniMese(MMCheckFine)
                End If

                ' The arrival date is saved before the loop advances GGCheck, MMCheck and AACheck.
                GGCheckOrig = GGCheck
                MMCheckOrig = MMCheck
                AACheckOrig = AACheck
                ' FineRaggiunta turns 1 only once the last month's days are counted; the exit test
                ' at the end of the loop needs this.
                FineRaggiunta = GGCheckFine

                ' The room's TipoCamera in NumeriCamere selects the TipiCamere row (matched by
                ' Sigla) that supplies the room count.
                RSNC.FindFirst("NumeroHotel = " & NumeroHotel & " and NumeroCamera = '" & Trim(RS.Fields("NumeroCamera").Value) & "'")
                RSTC.FindFirst("NumeroHotel = " & NumeroHotel & " and Sigla = '" & Trim(RSNC.Fields("TipoCamera").Value) & "'")

                ' StatoMonitor is reused here as the room type code that ends the RDis key.
                StatoMonitor = Trim(RSNC.Fields("TipoCamera").Value)
                Incremento = 1
                ' Quantita is the total number of rooms of this type. It seeds the free count of
                ' each day only when a month row is created.
                QuantitaCamere = RSTC.Fields("Quantita").Value

                ' The four alternatives together mean "current date not after the last night", so
                ' the last night itself is still processed. A same-day stay has its last night
                ' before arrival and skips the loop.
                Do While AACheck < AACheckFine Or (AACheck = AACheckFine And MMCheck < MMCheckFine) Or (AACheck = AACheckFine And MMCheck = MMCheckFine And GGCheck < GGCheckFine) Or (AACheck = AACheckFine And MMCheck = MMCheckFine And GGCheck = GGCheckFine)

                    ' MeseAnno is YYYYMM with a zero-padded month, for example 2024 and 3 giving
                    ' "202403".
                    MeseAnno = Trim(Str(AACheck))
                    If MMCheck < 10 Then
                        MeseAnno = MeseAnno & "0" & Trim(Str(MMCheck))
                    Else
                        MeseAnno = MeseAnno & Trim(Str(MMCheck))
                    End If

                    RDis.FindFirst("NumeroHotel = " & NumeroHotel & " and AMT = '" & MeseAnno & StatoMonitor & "'")
                    If RDis.NoMatch Then
                        ' A missing month row is created with Quantita right-aligned in every
                        ' 5-character Libere slot and zero counters in the other strings. The
                        ' single Update below commits it.
                        RDis.AddNew()
                        RDis.Fields("NumeroHotel").Value = NumeroHotel
                        RDis.Fields("AMT").Value = MeseAnno & StatoMonitor
                        StringaLibere = Space(31 * 5)
                        For JJ = 1 To 31
                            StringaLibere = Left(StringaLibere, (JJ - 1) * 5) & Space(5 - Len(Trim(Str(QuantitaCamere)))) & Trim(Str(QuantitaCamere)) & Right(StringaLibere, (31 - JJ) * 5)
                            StringaOccupate = Left(StringaOccupate, (JJ - 1) * 5) & "    0" & Right(StringaOccupate, (31 - JJ) * 5)
                            StringaConfermate = Left(StringaConfermate, (JJ - 1) * 5) & "    0" & Right(StringaConfermate, (31 - JJ) * 5)
                            StringaOpzionate = Left(StringaOpzionate, (JJ - 1) * 5) & "    0" & Right(StringaOpzionate, (31 - JJ) * 5)
                            StringaAllotment = Left(StringaAllotment, (JJ - 1) * 5) & "    0" & Right(StringaAllotment, (31 - JJ) * 5)
                        Next JJ
                        RDis.Fields("Libere").Value = StringaLibere
                        RDis.Fields("Occupate").Value = StringaOccupate
                        RDis.Fields("Confermate").Value = StringaConfermate
                        RDis.Fields("Opzionate").Value = StringaOpzionate
                        RDis.Fields("Allotment").Value = StringaAllotment
                    Else
                        RDis.Edit()
                        StringaLibere = RDis.Fields("Libere").Value
                        StringaOccupate = RDis.Fields("Occupate").Value
                        StringaConfermate = RDis.Fields("Confermate").Value
                        StringaOpzionate = RDis.Fields("Opzionate").Value
                        StringaAllotment = RDis.Fields("Allotment").Value
                    End If

                    ' In the last month, days are counted up to GGCheckFine inclusive, because
                    ' GGCheckFine is already the last night and not the departure day.
                    If (AACheck = AACheckFine And MMCheck = MMCheckFine) Then
                        For JJ = GGCheck To GGCheckFine
                            LiberePrec = Val(Mid(StringaLibere, 1 + (JJ - 1) * 5, 5))
                            OccupatePrec = Val(Mid(StringaOccupate, 1 + (JJ - 1) * 5, 5))
                            ' With NumInc 1, each night moves Incremento (1) rooms from free to
                            ' occupied; any other value would move them back.
                            If NumInc = 1 Then
                                LiberePrec = LiberePrec + (-Incremento)
                                OccupatePrec = OccupatePrec + Incremento
                            Else
                                LiberePrec = LiberePrec + Incremento
                                OccupatePrec = OccupatePrec + (-Incremento)
                            End If
                            ' Counts are rewritten right-aligned in their 5-character slot: 7 free
                            ' rooms become "    7".
                            StringaLibere = Left(StringaLibere, (JJ - 1) * 5) & Space(5 - Len(Trim(Str(LiberePrec)))) & Trim(Str(LiberePrec)) & Right(StringaLibere, (31 - JJ) * 5)
                            StringaOccupate = Left(StringaOccupate, (JJ - 1) * 5) & Space(5 - Len(Trim(Str(OccupatePrec)))) & Trim(Str(OccupatePrec)) & Right(StringaOccupate, (31 - JJ) * 5)
                        Next JJ
                        FineRaggiunta = 1
                        GGCheck = GGCheckFine
                    End If
                    ' This branch runs only when the end month is still ahead, because the branch
                    ' above leaves the current month equal to the end month. It counts to the
                    ' month's last day, then moves to day 1 of the next month.
                    If (AACheck = AACheckFine And MMCheck < MMCheckFine) Or (AACheck < AACheckFine) Then
                        If ((Bisestile(AACheck)) And MMCheck = 2) Then
                            GiorniMese(2) = 29
                        Else
                            GiorniMese(2) = 28
                        End If
                        For JJ = GGCheck To GiorniMese(MMCheck)
                            LiberePrec = Val(Mid(StringaLibere, 1 + (JJ - 1) * 5, 5))
                            OccupatePrec = Val(Mid(StringaOccupate, 1 + (JJ - 1) * 5, 5))
                            If NumInc = 1 Then
                                LiberePrec = LiberePrec + (-Incremento)
                                OccupatePrec = OccupatePrec + Incremento
                            Else
                                LiberePrec = LiberePrec + Incremento
                                OccupatePrec = OccupatePrec + (-Incremento)
                            End If
                            StringaLibere = Left(StringaLibere, (JJ - 1) * 5) & Space(5 - Len(Trim(Str(LiberePrec)))) & Trim(Str(LiberePrec)) & Right(StringaLibere, (31 - JJ) * 5)
                            StringaOccupate = Left(StringaOccupate, (JJ - 1) * 5) & Space(5 - Len(Trim(Str(OccupatePrec)))) & Trim(Str(OccupatePrec)) & Right(StringaOccupate, (31 - JJ) * 5)
                        Next JJ
                        ' Resetting to 0 keeps the exit test below from firing before the last
                        ' month is counted.
                        FineRaggiunta = 0
                        GGCheck = 1
                        MMCheck = MMCheck + 1
                        If MMCheck > 12 Then
                            MMCheck = 1
                            AACheck = AACheck + 1
                        End If
                    End If
                    RDis.Fields("Libere").Value = StringaLibere
                    RDis.Fields("Occupate").Value = StringaOccupate
                    RDis.Fields("Confermate").Value = StringaConfermate
                    RDis.Fields("Opzionate").Value = StringaOpzionate
                    RDis.Fields("Allotment").Value = StringaAllotment
                    ' The same Update commits either the new row from AddNew or the Edit of an
                    ' existing one, so no re-find is needed here.
                    RDis.Update(1, False)
                    ' After the last month, the current date equals the end date, which the loop
                    ' condition still accepts. Pulling GGCheckFine one day back makes the
                    ' condition false and ends the loop.
                    If GGCheck = GGCheckFine And MMCheck = MMCheckFine And AACheck = AACheckFine And FineRaggiunta = 1 Then
                        GGCheckFine = GGCheck - 1
                    End If
                Loop

                ' The arrival date is put back, so the date variables again describe this stay's
                ' start after the loop.
                GGCheck = GGCheckOrig
                MMCheck = MMCheckOrig
                AACheck = AACheckOrig

            End If

            ' This commits the NumeroComponente edit opened at the start of the iteration, for
            ' every matched row, painted or not.
            RS.Update(1, False)
            ' FindNext continues from the current row with the same criteria, and NoMatch ends the
            ' outer loop after the last match.
            RS.FindNext("NumeroHotel = " & HotelRif & " and DataPartenzaReale > '" & OggiSql & "'")
        Loop

        ' The databases are closed in a different order from opening. Nothing in this routine
        ' relies on that order.
        DBSC.Close()
        DBTC.Close()
        DBNC.Close()
        DBDC.Close()

    End Sub

End Module
