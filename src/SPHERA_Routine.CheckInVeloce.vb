' Performs a fast check-in that turns a booking, or a walk-in when the booking number is 0, into
' one guest card per person, and moves the booking's linked data onto the first guest.
' CheckInVeloce reads the booking and draws a new progressive number from the hotel's client
' counter for each guest. It then writes the guest cards and, for the first guest, calls the
' deposit, advance, arrangement, account and firm routines before marking the booked room row. In
' the Conto_Cliente and Arrangiamento tables, a row still tied to a booking has the booking number
' as CodiceCliente and the room prefixed with '*'. Stato 'S' moves such rows to the guest and 'R'
' moves them back. All work is scoped to HotelRif, and each routine opens and closes its own
' Access databases under the SHDATI folder.
Partial Module SPHERA_Routine

    ''' <summary>
    ''' NumPreno is the booking number (0 means no booking), Camera the room, Pax how many guest
    ''' cards to create, and D1/D2 the arrival and departure dates as DD/MM/YYYY text. The defaults
    ''' set below are what a walk-in receives; a found booking overwrites them.
    ''' </summary>
    Public Sub CheckInVeloce(ByVal NumPreno As Integer, ByVal Camera As String, ByVal Pax As Integer, ByVal D1 As String, ByVal D2 As String)
        Dim DB, DB1 As DAO.Database, RS, RS1 As DAO.Recordset, i As Integer, TmpProgr As Integer, NomeTmp As String
        Dim TmpComm As String, TmpMail As String, TmpNVou As String, tmpCap As Integer, TmpAgenzia As String
        Dim tmpAge As Integer, tmpAgente As Integer, TmpTipoC As String, OrarioA As String, Extra As Integer
        Dim ProgTmp As Integer, AppoggioAlle As String, Pagamento As String

        NomeTmp = TM("Ospite")
        tmpCap = 0 : tmpAge = 0 : tmpAgente = 0
        TmpComm = " "
        TmpMail = " "
        TmpNVou = " "
        TmpAgenzia = " "
        TmpTipoC = " "
        OrarioA = "20"
        Extra = 1
        AppoggioAlle = " "
        Pagamento = " "

        ' If a booking number is given but no row matches it for this hotel, the database is
        ' closed and the routine exits before any counter, guest or room row is touched.
        If NumPreno > 0 Then
            DB = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Prenotazione.MDB")
            RS = DB.OpenRecordset("Select * from Scheda_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumPreno, DAO.RecordsetTypeEnum.dbOpenDynaset)
            RS.FindFirst("NumeroHotel = " & HotelRif)
            If RS.NoMatch = False Then
                ' Booking values are copied into locals before DB is closed, so the loop can reuse
                ' them for every guest.
                NomeTmp = RS.Fields("NomeCliente").Value : tmpCap = RS.Fields("CodiceDitta").Value : tmpAge = RS.Fields("CodiceAgenzia").Value : tmpAgente = RS.Fields("CodiceAgente").Value
                TmpAgenzia = RS.Fields("Agenzia").Value
                TmpComm = RS.Fields("Commento").Value
                TmpMail = RS.Fields("EMail").Value
                TmpNVou = RS.Fields("NVoucher").Value
                TmpTipoC = RS.Fields("TipoCliente").Value
                OrarioA = RS.Fields("OraArrivo").Value
                AppoggioAlle = RS.Fields("OffertaS").Value
                Pagamento = RS.Fields("Pagamento").Value
                Extra = RS.Fields("ContoExtra").Value
            Else
                DB.Close()
                Exit Sub
            End If
            DB.Close()
        End If

        ' Scheda_Cliente stays open for the whole loop. The counter database is opened and closed
        ' per guest, so each increment is saved before the card that uses it is added.
        DB = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.MDB")
        RS = DB.OpenRecordset("Scheda_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)

        For i = 1 To Pax

            'CONTATORE CLIENTI
            DB1 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Contatori.mdb")
            RS1 = DB1.OpenRecordset("Contatori", DAO.RecordsetTypeEnum.dbOpenDynaset)
            RS1.FindFirst("NumeroHotel = " & HotelRif)
            If RS1.NoMatch = False Then
                RS1.Edit()
                ' Val turns a non-numeric stored value into 0. For example, a stored 120 gives 121
                ' to this guest and 122 to the next.
                TmpProgr = Val(RS1.Fields("ClientiCasa").Value) + 1
                RS1.Fields("ClientiCasa").Value = TmpProgr
                RS1.Update(1, False)
            End If
            DB1.Close()

            ' The first guest's number is kept so later guests can point back to it as room head
            ' and, in family mode, as family head.
            If i = 1 Then ProgTmp = TmpProgr
            RS.AddNew()
            RS.Fields("NumeroHotel").Value = HotelRif
            RS.Fields("IdUser").Value = Utente
            RS.Fields("NumeroProgressivo").Value = TmpProgr
            RS.Fields("NumeroSchedina").Value = 0
            RS.Fields("NumeroComponente").Value = i
            RS.Fields("CodiceClienteAbituale").Value = 0
            RS.Fields("CodiceDittaAbituale").Value = tmpCap
            RS.Fields("NumeroCamera").Value = Camera
            ' Reorders DD/MM/YYYY into YYYYMMDD text by taking characters 7-10, 4-5 and 1-2, so
            ' stored dates sort as strings; D1 and D2 must have exactly that layout.
            RS.Fields("DataArrivo").Value = Mid(D1, 7, 4) & Mid(D1, 4, 2) & Mid(D1, 1, 2)
            RS.Fields("DataPartenza").Value = Mid(D2, 7, 4) & Mid(D2, 4, 2) & Mid(D2, 1, 2)
            ' Guest names are numbered by position; for example, the third guest gets the base
            ' name followed by " 3".
            RS.Fields("NomeCliente").Value = NomeTmp & " " & i
            RS.Fields("LuogoNascita").Value = " "
            RS.Fields("DataNascita").Value = " "
            RS.Fields("TipoDocumento").Value = " "
            RS.Fields("NumeroDocumento").Value = " "
            RS.Fields("AutoritaRilascioDocumento").Value = " "
            RS.Fields("DataRilascioDocumento").Value = " "
            RS.Fields("Residenza").Value = " "
            RS.Fields("Indirizzo").Value = " "
            RS.Fields("Provincia").Value = " "
            RS.Fields("Nazione").Value = " "
            RS.Fields("Stato").Value = " "
            RS.Fields("Sesso").Value = " "
            RS.Fields("CAP").Value = " "
            RS.Fields("Lingua").Value = " "
            RS.Fields("TipoCliente").Value = TmpTipoC
            RS.Fields("CodiceAgenzia").Value = tmpAge
            RS.Fields("DescAgenzia").Value = TmpAgenzia
            RS.Fields("CodiceAgente").Value = tmpAgente
            RS.Fields("OraArrivo").Value = OrarioA
            RS.Fields("OraPartenza").Value = 0
            ' Partito is left blank for guests coming from a booking and set to "N" for walk-ins.
            If NumPreno > 0 Then
                RS.Fields("Partito").Value = " "
            Else
                RS.Fields("Partito").Value = "N"
            End If
            RS.Fields("DataPartenzaReale").Value = " "
            RS.Fields("ContoAutomatico").Value = 1
            ' When ActivePwd contains "F", guest 1 becomes family head ("S", code 0) and the
            ' others get "N" pointing to ProgTmp. Otherwise every guest gets "U" with no head.
            If InStr(ActivePwd, "F") > 0 Then
                If i = 1 Then
                    RS.Fields("CapoFamiglia").Value = "S"
                    RS.Fields("CodiceCapoFamiglia").Value = 0
                Else
                    RS.Fields("CapoFamiglia").Value = "N"
                    RS.Fields("CodiceCapoFamiglia").Value = ProgTmp
                End If
            Else
                RS.Fields("CapoFamiglia").Value = "U"
                RS.Fields("CodiceCapoFamiglia").Value = 0
            End If
            RS.Fields("CapoGruppo").Value = "N"
            RS.Fields("CodiceCapoGruppo").Value = 0
            RS.Fields("Commento").Value = TmpComm
            RS.Fields("AddebitoPeriodico").Value = 1
            RS.Fields("ContoExtra").Value = Extra
            RS.Fields("ConsensoPrivacy").Value = "S"
            RS.Fields("ConsensoPrivacyMail").Value = "S"
            RS.Fields("NumeroPrenotazione").Value = NumPreno
            RS.Fields("ChkOut").Value = 0
            RS.Fields("OffertaS").Value = AppoggioAlle
            RS.Fields("NVoucher").Value = TmpNVou
            ' Guest 1 is the room head (code 0); every other guest references the first guest's
            ' progressive number.
            If i = 1 Then
                RS.Fields("CodiceCapoCamera").Value = 0
            Else
                RS.Fields("CodiceCapoCamera").Value = ProgTmp
            End If

            RS.Fields("Food").Value = 1
            RS.Fields("Beverage").Value = 1
            RS.Fields("CodConta").Value = 1
            RS.Fields("TipoPagamento").Value = Pagamento
            RS.Fields("EMail").Value = TmpMail
            RS.Fields("CodIDS").Value = 0
            RS.Fields("ConsensoPrivacyStor").Value = "S"
            RS.Update(1, False)

            ' Linking runs once, for the first guest only, so the booking's deposits, advances,
            ' arrangement, account and billing firm all attach to that guest's progressive number.
            If i = 1 Then
                If NumPreno > 0 Then
                    ' Stato "S" moves booking-side rows to the guest. For example, account and
                    ' arrangement rows held under the booking number with a '*'-prefixed room are
                    ' rewritten to TmpProgr and the plain room.
                    Call CollegaCaparra("P", NumPreno, 0, Camera, "O", TmpProgr, 0, Camera, "S")
                    Call CollegaAcconti("P", NumPreno, 0, "O", TmpProgr, 0, "S")
                    Call CollegaArrangiamento(NumPreno, TmpProgr, Camera, "S")
                    Call CollegaConto(NumPreno, TmpProgr, Camera, "S")
                    Call CreaDitta(NumPreno, TmpProgr, Camera)
                End If
                ' DateDiff from today to D1 is zero or negative when arrival is today or already
                ' past, and only then are availability and the booking list refreshed. A future
                ' arrival skips both.
                If DateDiff("d", Now.ToShortDateString(), D1) <= 0 Then
                    Call AggDispoMonO("O", TmpProgr, 1)
                    Call CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)
                End If
            End If
        Next
        DB.Close()

        DB = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.MDB")
        ' Marks the booked room row matching booking, room and converted arrival date with
        ' TipoPrenotazione "1"; for a walk-in, the filter uses booking number 0. Single quotes in
        ' the room and date are doubled so each SQL literal stays intact.
        RS = DB.OpenRecordset("Select * from Camere_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumPreno & " and NumeroCamera = '" & Replace(Camera, "'", "''") & "' and DataArrivo = '" & Replace(Mid(D1, 7, 4) & Mid(D1, 4, 2) & Mid(D1, 1, 2), "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
        RS.FindFirst("NumeroHotel = " & HotelRif)
        If RS.NoMatch = False Then
            RS.Edit()
            RS.Fields("TipoPrenotazione").Value = "1"
            RS.Update(1, False)
        End If
        DB.Close()

    End Sub

    ''' <summary>
    ''' Creates the billing-firm row (account 1) for guest Codice2 in room Camera from booking
    ''' Codice1. Nothing is written when the booking is not found.
    ''' </summary>
    Public Sub CreaDitta(ByVal Codice1 As Integer, ByVal Codice2 As Integer, ByVal Camera As String)
        Dim DB, DB1, DB2 As DAO.Database, RS, RS1, RS2 As DAO.Recordset, Filtro As String

        Filtro = "NumeroHotel = " & HotelRif
        DB = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Prenotazione.MDB")
        RS = DB.OpenRecordset("Select * from Scheda_Prenotazione Where " & Filtro & " and NumeroPrenotazione = " & Codice1, DAO.RecordsetTypeEnum.dbOpenDynaset)

        DB1 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Ditta_Intestataria.MDB")
        RS1 = DB1.OpenRecordset("Select * from Ditta_Intestataria Where " & Filtro, DAO.RecordsetTypeEnum.dbOpenDynaset)

        DB2 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "DitteAbituali.MDB")
        ' The usual-firm catalogue is read with hotel number 1 rather than HotelRif, so firm codes
        ' are looked up in that single set.
        RS2 = DB2.OpenRecordset("Select * from DitteAbituali Where NumeroHotel = 1", DAO.RecordsetTypeEnum.dbOpenDynaset)

        RS.FindFirst(Filtro & " and NumeroPrenotazione = " & Codice1)
        If RS.NoMatch = False Then
            ' A positive CodiceDitta found in the catalogue copies the firm's full details. A code
            ' missing from the catalogue, or a code of 0, falls back to a row holding only the
            ' booking's Ditta name with blank address and tax fields.
            If RS.Fields("CodiceDitta").Value > 0 Then
                RS2.FindFirst("NumeroHotel = 1 and Codice = " & RS.Fields("CodiceDitta").Value)
                If RS2.NoMatch = False Then
                    RS1.AddNew()
                    RS1.Fields("NumeroHotel").Value = HotelRif
                    RS1.Fields("CodiceCliente").Value = Codice2
                    RS1.Fields("NumeroConto").Value = 1
                    RS1.Fields("NumeroCamera").Value = Camera
                    RS1.Fields("CodiceDittaAbituale").Value = RS2.Fields("Codice").Value
                    RS1.Fields("RagioneSociale").Value = RS2.Fields("RagioneSociale").Value
                    RS1.Fields("Indirizzo").Value = RS2.Fields("Indirizzo").Value
                    RS1.Fields("CAP").Value = RS2.Fields("CAP").Value
                    RS1.Fields("Località").Value = RS2.Fields("Localita").Value
                    RS1.Fields("Provincia").Value = RS2.Fields("Provincia").Value
                    RS1.Fields("Stato").Value = RS2.Fields("Nazione").Value
                    RS1.Fields("PartitaIva").Value = RS2.Fields("PartitaIva").Value
                    RS1.Fields("CodiceFiscale").Value = RS2.Fields("CodiceFiscale").Value
                    ' Any nation code other than "I" gets "XXXXXXX". Italian firms keep their
                    ' CodicePA only if it is 6 or 7 characters long; otherwise it becomes
                    ' "0000000", so a 5-character code is replaced.
                    If RS2.Fields("Nazione").Value.ToString.Trim <> "I" Then
                        RS1.Fields("CodicePA").Value = "XXXXXXX"
                    Else
                        If Len(RS2.Fields("CodicePA").Value.ToString) < 6 Or Len(RS2.Fields("CodicePA").Value.ToString) > 7 Then
                            RS1.Fields("CodicePA").Value = "0000000"
                        Else
                            RS1.Fields("CodicePA").Value = RS2.Fields("CodicePA").Value
                        End If
                    End If
                    RS1.Fields("SPPA").Value = RS2.Fields("SPPA").Value
                    RS1.Fields("EMailPec").Value = RS2.Fields("EMailPec").Value
                    RS1.Update(1, False)
                Else
                    RS1.AddNew()
                    RS1.Fields("NumeroHotel").Value = HotelRif
                    RS1.Fields("CodiceCliente").Value = Codice2
                    RS1.Fields("NumeroConto").Value = 1
                    RS1.Fields("NumeroCamera").Value = Camera
                    RS1.Fields("CodiceDittaAbituale").Value = 0
                    RS1.Fields("RagioneSociale").Value = RS.Fields("Ditta").Value
                    RS1.Fields("Indirizzo").Value = " "
                    RS1.Fields("CAP").Value = " "
                    RS1.Fields("Località").Value = " "
                    RS1.Fields("Provincia").Value = " "
                    RS1.Fields("Stato").Value = " "
                    RS1.Fields("PartitaIva").Value = " "
                    RS1.Fields("CodiceFiscale").Value = " "
                    RS1.Fields("CodicePA").Value = "0000000"
                    RS1.Fields("SPPA").Value = "N"
                    RS1.Fields("EMailPec").Value = " "
                    RS1.Update(1, False)
                End If
            Else
                RS1.AddNew()
                RS1.Fields("NumeroHotel").Value = HotelRif
                RS1.Fields("CodiceCliente").Value = Codice2
                RS1.Fields("NumeroConto").Value = 1
                RS1.Fields("NumeroCamera").Value = Camera
                RS1.Fields("CodiceDittaAbituale").Value = 0
                RS1.Fields("RagioneSociale").Value = RS.Fields("Ditta").Value
                RS1.Fields("Indirizzo").Value = " "
                RS1.Fields("CAP").Value = " "
                RS1.Fields("Località").Value = " "
                RS1.Fields("Provincia").Value = " "
                RS1.Fields("Stato").Value = " "
                RS1.Fields("PartitaIva").Value = " "
                RS1.Fields("CodiceFiscale").Value = " "
                RS1.Fields("CodicePA").Value = "0000000"
                RS1.Fields("SPPA").Value = "N"
                RS1.Fields("EMailPec").Value = " "
                RS1.Update(1, False)
            End If

        End If
        ' No early exit exists above, so all three databases are closed on every path.
        DB.Close()
        DB1.Close()
        DB2.Close()

    End Sub

    ''' <summary>
    ''' Moves account rows between a booking and a guest. With Stato "S", rows whose CodiceCliente
    ''' is booking Codice1 and whose room is '*' plus Camera become guest Codice2 in room Camera;
    ''' "R" does the reverse. For example, with booking 57, guest 120 and room 101, "S" turns (57,
    ''' "*101") into (120, "101").
    ''' </summary>
    Public Sub CollegaConto(ByVal Codice1 As Integer, ByVal Codice2 As Integer, ByVal Camera As String, ByVal Stato As String)
        Dim DB As DAO.Database, RS As DAO.Recordset, Filtro As String

        Filtro = "NumeroHotel = " & HotelRif
        DB = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Conto_Cliente.MDB")

        Select Case Stato
            Case "S"
                Filtro = Filtro & " And CodiceCliente = " & Codice1 & " And NumeroCamera = " & "'*" & Replace(Camera, "'", "''") & "'"
            Case "R"
                Filtro = Filtro & " and CodiceCliente = " & Codice2 & " and NumeroCamera = '" & Replace(Camera, "'", "''") & "'"
        End Select

        RS = DB.OpenRecordset("Select * from Conto_Cliente Where " & Filtro, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' FindFirst and FindNext reuse the query's filter. Each edited row no longer matches it,
        ' and the search keeps moving forward from the current record until NoMatch.
        RS.FindFirst(Filtro)
        Do Until RS.NoMatch

            RS.Edit()
            If Stato = "S" Then
                RS.Fields("CodiceCliente").Value = Codice2
                RS.Fields("NumeroCamera").Value = Camera
            Else
                RS.Fields("CodiceCliente").Value = Codice1
                RS.Fields("NumeroCamera").Value = "*" + Camera
            End If
            RS.Update(1, False)

            RS.FindNext(Filtro)
        Loop
        DB.Close()
    End Sub

    ''' <summary>
    ''' Applies the same move as CollegaConto to the Arrangiamento table; the two must run with
    ''' matching arguments for a booking to be fully transferred or restored.
    ''' </summary>
    Public Sub CollegaArrangiamento(ByVal Codice1 As Integer, ByVal Codice2 As Integer, ByVal Camera As String, ByVal Stato As String)
        Dim DB As DAO.Database, RS As DAO.Recordset, Filtro As String

        Filtro = "NumeroHotel = " & HotelRif
        DB = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Arrangiamento.MDB")

        Select Case Stato
            Case "S"
                Filtro = Filtro & " And CodiceCliente = " & Codice1 & " And NumeroCamera = " & "'*" & Replace(Camera, "'", "''") & "'"
            Case "R"
                Filtro = Filtro & " and CodiceCliente = " & Codice2 & " and NumeroCamera = '" & Replace(Camera, "'", "''") & "'"
        End Select

        RS = DB.OpenRecordset("Select * from Arrangiamento Where " & Filtro, DAO.RecordsetTypeEnum.dbOpenDynaset)

        RS.FindFirst(Filtro)
        Do Until RS.NoMatch

            RS.Edit()
            If Stato = "S" Then
                RS.Fields("CodiceCliente").Value = Codice2
                RS.Fields("NumeroCamera").Value = Camera
            Else
                RS.Fields("CodiceCliente").Value = Codice1
                ' Restoring puts the '*' back, so the row again matches the "S" filter for this
                ' booking.
                RS.Fields("NumeroCamera").Value = "*" + Camera
            End If
            RS.Update(1, False)

            RS.FindNext(Filtro)
        Loop
        DB.Close()
    End Sub

End Module
