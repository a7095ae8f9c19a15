' Updates the room plan and the room-type availability for one booking, in Access databases found
' in the folder named by the SHDATI environment variable. AggDispoMonO reads the booking and its
' company link and picks a background colour through a chain of Colori lookups. It then writes
' per-day slots for the booked room into Monitor rows, one row per year, month and room. A second
' walk over the booked nights moves counts between the free and occupied strings of the
' DisponibilitàTipi row for the room's type and month. It depends on module-level state shared
' across SPHERA_Routine: HotelRif, the DMon, RMon, DBCMC and RSCMC handles, GiorniMese and
' ParamGenerali.
Imports DAO

Partial Module SPHERA_Routine

    ''' <summary>
    ''' Codice is matched against the booking's NumeroProgressivo and against CodiceCliente in
    ''' Ditta_Intestataria. FlagCA sets the direction of the work. In availability, 1 takes one room
    ''' per night and any other value gives it back. In Monitor, 2, or 0 while ParamGenerali(90) is
    ''' "N", blanks the day slots, and any other value writes the booking into them. PC = "O"
    ''' together with FlagCA 0 selects the departed-room colour. When no Scheda_Cliente row matches
    ''' HotelRif and Codice, only the opening, closing and terminal-file steps run.
    ''' </summary>
    Public Sub AggDispoMonO(ByVal PC As String, ByVal Codice As Integer, ByVal FlagCA As String)
        Dim DBPren As DAO.Database
        Dim RSPren As DAO.Recordset
        Dim DBDitta As DAO.Database
        Dim RSDitta As DAO.Recordset
        Dim DBTip As DAO.Database
        Dim RSTip As DAO.Recordset
        Dim DBRout As DAO.Database
        Dim RSRout As DAO.Recordset
        Dim RSDMon As DAO.Recordset

        Dim GG1, mm1, GG2, mm2, aa1, aa2 As Integer
        Dim DataInizio, DataFine As String
        Dim Indice, IndiceMese, IndiceAnno As Integer
        Dim LibereGG, OccupateGG, Tipo, NumeroCamere, Ditta As Integer
        Dim i, GG, j, Ctrl As Integer
        Dim Month, OcLi As String
        Dim Uso, CodMon, CliMon, CodiceScr, Cliente, RosMon, VerMon, BlueMon, TipoColore As String
        Dim Inizio, Rosso, Verde, Blue, FileNum As Integer

        ' Each per-day string in DisponibilitàTipi holds 31 slots of five characters, one per day
        ' of the month, so the slot for day d starts at character 1 + (d - 1) * 5.
        Dim Libere As String
        ' These start empty. Splicing a slot into an empty string just appends it, so a new row
        ' built from "" still reaches 155 characters after the 31 passes at the new-row step.
        Dim Occupate As String = ""
        Dim Confermate As String = ""
        Dim Opzionate As String = ""
        Dim Allot As String = ""

        ' Environ("SHDATI") is joined directly to each file name, so it must end with a path
        ' separator. DMon is module-level, and the Monitor table used through RMon lives in this
        ' same database.
        DMon = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Disponibilita.mdb")
        RSDMon = DMon.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)

        DBRout = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
        RSRout = DBRout.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        DBTip = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "TipiCamere.mdb")
        RSTip = DBTip.OpenRecordset("TipiCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        DBPren = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
        ' Both lookups filter only on Codice. The hotel condition is added later by FindFirst with
        ' HotelRif.
        RSPren = DBPren.OpenRecordset("SELECT * FROM Scheda_Cliente WHERE NumeroProgressivo = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)

        DBCMC = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Colori.mdb")
        RSCMC = DBCMC.OpenRecordset("Colori", DAO.RecordsetTypeEnum.dbOpenDynaset)

        DBDitta = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Ditta_Intestataria.mdb")
        RSDitta = DBDitta.OpenRecordset("SELECT * FROM Ditta_Intestataria WHERE CodiceCliente = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' Colour priority: usual company (DOCCUP), then agency (AOCCUP), then customer type
        ' (TOCCUP), then generic OCCUP, then white 255,255,255. The company step applies only when
        ' a Ditta_Intestataria row exists; with no guest row for Codice no colour is looked up.
        RSDitta.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Codice)
        If Not RSDitta.NoMatch And RSPren.RecordCount > 0 Then
            ' CodiceDittaAbituale from the company row is the Codice of the DOCCUP colour. Each
            ' fallback below runs only when the previous FindFirst left NoMatch set.
            RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'DOCCUP' and Utente = 'SFONDO' and Codice = " & RSDitta.Fields("CodiceDittaAbituale").Value)
            If Not RSCMC.NoMatch Then
                Rosso = RSCMC.Fields("R").Value
                Verde = RSCMC.Fields("G").Value
                Blue = RSCMC.Fields("B").Value
            Else
                RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'AOCCUP' and Utente = 'SFONDO' and Codice = " & RSPren.Fields("CodiceAgenzia").Value)
                If Not RSCMC.NoMatch Then
                    Rosso = RSCMC.Fields("R").Value
                    Verde = RSCMC.Fields("G").Value
                    Blue = RSCMC.Fields("B").Value
                Else
                    ' TipoCliente is joined with "" so that a Null becomes an empty string, and
                    ' its quotes are doubled so the criteria string stays valid.
                    RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'TOCCUP' and Utente = '" & Replace(RSPren.Fields("TipoCliente").Value & "", "'", "''") & "' and Codice = 0")
                    If Not RSCMC.NoMatch Then
                        Rosso = RSCMC.Fields("R").Value
                        Verde = RSCMC.Fields("G").Value
                        Blue = RSCMC.Fields("B").Value
                    Else
                        RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'OCCUP' and Utente = 'SFONDO' and Codice = 0")
                        If Not RSCMC.NoMatch Then
                            Rosso = RSCMC.Fields("R").Value
                            Verde = RSCMC.Fields("G").Value
                            Blue = RSCMC.Fields("B").Value
                        Else
                            ' White is the final fallback when no generic OCCUP background exists
                            ' for the hotel.
                            Rosso = 255
                            Verde = 255
                            Blue = 255
                        End If
                    End If
                End If
            End If
        ElseIf RSPren.RecordCount > 0 Then
            ' Without a company row the chain starts at the agency colour. The remaining steps
            ' match the branch above.
            RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'AOCCUP' and Utente = 'SFONDO' and Codice = " & RSPren.Fields("CodiceAgenzia").Value)
            If Not RSCMC.NoMatch Then
                Rosso = RSCMC.Fields("R").Value
                Verde = RSCMC.Fields("G").Value
                Blue = RSCMC.Fields("B").Value
            Else
                RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'TOCCUP' and Utente = '" & Replace(RSPren.Fields("TipoCliente").Value & "", "'", "''") & "' and Codice = 0")
                If Not RSCMC.NoMatch Then
                    Rosso = RSCMC.Fields("R").Value
                    Verde = RSCMC.Fields("G").Value
                    Blue = RSCMC.Fields("B").Value
                Else
                    RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'OCCUP' and Utente = 'SFONDO' and Codice = 0")
                    If Not RSCMC.NoMatch Then
                        Rosso = RSCMC.Fields("R").Value
                        Verde = RSCMC.Fields("G").Value
                        Blue = RSCMC.Fields("B").Value
                    Else
                        Rosso = 255
                        Verde = 255
                        Blue = 255
                    End If
                End If
            End If
        End If


        ' The booking number is right-aligned in five characters for the Codice slots; for
        ' example, 42 becomes "   42". A number with more than five digits would give Space a
        ' negative count and raise an error.
        CodiceScr = Space(5 - Len(Trim(Str(Codice)))) & Trim(Str(Codice))
        RSPren.FindFirst("NumeroHotel = " & HotelRif & " and NumeroProgressivo = " & Codice)
        If Not RSPren.NoMatch Then
            ' A colour type taken from the booking comment by CercaTipoColore replaces the chain's
            ' colour only when an OCCUP row with that Utente and Codice 6 exists. Otherwise the
            ' earlier colour stays.
            TipoColore = Trim(CercaTipoColore(RSPren.Fields("Commento").Value))
            If Trim(TipoColore) > "" Then
                RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'OCCUP' and Utente = '" & Replace(TipoColore, "'", "''") & "' and Codice = 6")
                If Not RSCMC.NoMatch Then
                    Rosso = RSCMC.Fields("R").Value
                    Verde = RSCMC.Fields("G").Value
                    Blue = RSCMC.Fields("B").Value
                End If
            End If
            ' This check runs after the comment override. So when the parameter is "S", PC is "O"
            ' and FlagCA is 0, the PARTE colour, or white if no PARTE row exists, wins over every
            ' colour chosen before.
            If ParamGenerali(TM("Mantieni le camere partite")) = "S" And PC = "O" And FlagCA = 0 Then
                RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'PARTE' and Utente = 'SFONDO' and Codice = 0")
                If Not RSCMC.NoMatch Then
                    Rosso = RSCMC.Fields("R").Value
                    Verde = RSCMC.Fields("G").Value
                    Blue = RSCMC.Fields("B").Value
                Else
                    Rosso = 255
                    Verde = 255
                    Blue = 255
                End If
            End If

            ' The leading space becomes part of the name that is cut three characters per day. For
            ' a name "ABCDE", Cliente is " ABCDE" (length 6), so the days get " AB", then "CDE",
            ' and then Inizio reaches 7 and resets, giving " AB" again.
            Cliente = " " & Trim(RSPren.Fields("NomeCliente").Value)
            Inizio = 1
            ' The date fields are read as text with the year in the first four characters, the
            ' month in characters 5 and 6 and the day in the last two.
            DataInizio = RSPren.Fields("DataArrivo").Value
            DataFine = RSPren.Fields("DataPartenza").Value
            GG1 = CInt(Right(DataInizio, 2))
            mm1 = CInt(Mid(DataInizio, 5, 2))
            aa1 = CInt(Left(DataInizio, 4))
            GG2 = CInt(Right(DataFine, 2))
            mm2 = CInt(Mid(DataFine, 5, 2))
            aa2 = CInt(Left(DataFine, 4))
            ' "O" is the marker written into Uso for each occupied day. OcLi is reused later to
            ' hold the room type.
            OcLi = "O"

            ' When arrival equals departure, the month loop below would not run at all, so only
            ' the arrival day's slot is written here.
            If aa1 = aa2 And mm1 = mm2 And GG1 = GG2 Then
                'Inizio a lavorare sugli inizi
                RMon = DMon.OpenRecordset("Select * From Monitor Where NumeroHotel = " & RSPren.Fields("NumeroHotel").Value & " and AMC = '" & aa1 & Format(mm1, "00") & Replace(Trim(RSPren.Fields("NumeroCamera").Value), "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
                ' AMC joins the year, the two-digit month and the trimmed room number; for
                ' example, room "12" in month 3 gives the year followed by "0312".
                RMon.Requery()
                RMon.FindFirst("NumeroHotel = " & RSPren.Fields("NumeroHotel").Value & " and AMC = '" & aa1 & Format(mm1, "00") & Replace(Trim(RSPren.Fields("NumeroCamera").Value), "'", "''") & "'")
                If RMon.NoMatch Then
                    ' A missing month row is created blank: 31 one-character Uso slots, 31
                    ' five-character Codice slots, and 31 three-character slots each for the name
                    ' and each colour channel.
                    RMon.AddNew()
                    RMon.Fields("NumeroHotel").Value = RSPren.Fields("NumeroHotel").Value
                    RMon.Fields("AMC").Value = aa1 & Format(mm1, "00") & Trim(RSPren.Fields("NumeroCamera").Value)
                    RMon.Fields("Uso").Value = Space(31)
                    RMon.Fields("Codice").Value = Space(31 * 5)
                    RMon.Fields("Cliente").Value = Space(31 * 3)
                    RMon.Fields("Red").Value = Space(31 * 3)
                    RMon.Fields("Green").Value = Space(31 * 3)
                    RMon.Fields("Blue").Value = Space(31 * 3)
                    RMon.Update(1)

                    ' After AddNew and Update, DAO leaves the current record where it was before,
                    ' so FindFirst moves onto the new row before Edit.
                    RMon.FindFirst("NumeroHotel = " & RSPren.Fields("NumeroHotel").Value & " and AMC = '" & aa1 & Format(mm1, "00") & Replace(Trim(RSPren.Fields("NumeroCamera").Value), "'", "''") & "'")
                    RMon.Edit()
                Else
                    RMon.Edit()
                End If
                Uso = RMon.Fields("Uso").Value
                CodMon = RMon.Fields("Codice").Value
                CliMon = RMon.Fields("Cliente").Value
                RosMon = RMon.Fields("Red").Value
                VerMon = RMon.Fields("Green").Value
                BlueMon = RMon.Fields("Blue").Value
                i = GG1
                ' And binds tighter than Or, so this reads (FlagCA = 0 And ParamGenerali(90) =
                ' "N") Or FlagCA = 2. That case blanks the day, with "00000" rather than spaces in
                ' the Codice slot.
                If FlagCA = 0 And ParamGenerali(90) = "N" Or FlagCA = 2 Then
                    ' Each splice keeps the string length. Left keeps the i - 1 slots before day i
                    ' and Right keeps the 31 - i slots after it; for day 5 that gives 4 + 1 + 26 =
                    ' 31 characters in Uso, and for day 31 Right keeps nothing.
                    Uso = Left(Uso, i - 1) & " " & Right(Uso, 31 - i)
                    CodMon = Left(CodMon, (i - 1) * 5) & "00000" & Right(CodMon, (31 - i) * 5)
                    CliMon = Left(CliMon, (i - 1) * 3) & "   " & Right(CliMon, (31 - i) * 3)
                    RosMon = Left(RosMon, (i - 1) * 3) & "   " & Right(RosMon, (31 - i) * 3)
                    VerMon = Left(VerMon, (i - 1) * 3) & "   " & Right(VerMon, (31 - i) * 3)
                    BlueMon = Left(BlueMon, (i - 1) * 3) & "   " & Right(BlueMon, (31 - i) * 3)
                Else
                    Uso = Left(Uso, i - 1) & OcLi & Right(Uso, 31 - i)
                    CodMon = Left(CodMon, (i - 1) * 5) & CodiceScr & Right(CodMon, (31 - i) * 5)
                    CliMon = Left(CliMon, (i - 1) * 3) & Mid(Cliente, Inizio, 3) & Right(CliMon, (31 - i) * 3)
                    RosMon = Left(RosMon, (i - 1) * 3) & Format(Rosso, "000") & Right(RosMon, (31 - i) * 3)
                    VerMon = Left(VerMon, (i - 1) * 3) & Format(Verde, "000") & Right(VerMon, (31 - i) * 3)
                    BlueMon = Left(BlueMon, (i - 1) * 3) & Format(Blue, "000") & Right(BlueMon, (31 - i) * 3)
                End If

                RMon.Fields("Uso").Value = Uso
                RMon.Fields("Codice").Value = CodMon
                RMon.Fields("Cliente").Value = CliMon
                RMon.Fields("Red").Value = RosMon
                RMon.Fields("Green").Value = VerMon
                RMon.Fields("Blue").Value = BlueMon
                RMon.Update(1)

            End If

            ' The loop walks month by month from arrival toward departure, opening or creating the
            ' Monitor row for each month. The departure day is never written, because the
            ' same-month branch stops at GG2 - 1 and then sets GG1 = GG2, which ends the loop.
            Do While aa1 <> aa2 Or mm1 <> mm2 Or GG1 <> GG2
                'Inizio a lavorare sugli inizi

                RMon = DMon.OpenRecordset("Select * From Monitor Where NumeroHotel = " & RSPren.Fields("NumeroHotel").Value & " and AMC = '" & aa1 & Format(mm1, "00") & Replace(Trim(RSPren.Fields("NumeroCamera").Value), "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
                RMon.Requery()
                RMon.FindFirst("NumeroHotel = " & RSPren.Fields("NumeroHotel").Value & " and AMC = '" & aa1 & Format(mm1, "00") & Replace(Trim(RSPren.Fields("NumeroCamera").Value), "'", "''") & "'")
                If RMon.NoMatch Then
                    RMon.AddNew()
                    RMon.Fields("NumeroHotel").Value = RSPren.Fields("NumeroHotel").Value
                    RMon.Fields("AMC").Value = aa1 & Format(mm1, "00") & Trim(RSPren.Fields("NumeroCamera").Value)
                    RMon.Fields("Uso").Value = Space(31)
                    RMon.Fields("Codice").Value = Space(31 * 5)
                    RMon.Fields("Cliente").Value = Space(31 * 3)
                    RMon.Fields("Red").Value = Space(31 * 3)
                    RMon.Fields("Green").Value = Space(31 * 3)
                    RMon.Fields("Blue").Value = Space(31 * 3)
                    RMon.Update(1)

                    RMon.FindFirst("NumeroHotel = " & RSPren.Fields("NumeroHotel").Value & " and AMC = '" & aa1 & Format(mm1, "00") & Replace(Trim(RSPren.Fields("NumeroCamera").Value), "'", "''") & "'")
                    RMon.Edit()
                Else
                    RMon.Edit()
                End If
                Uso = RMon.Fields("Uso").Value
                CodMon = RMon.Fields("Codice").Value
                CliMon = RMon.Fields("Cliente").Value
                RosMon = RMon.Fields("Red").Value
                VerMon = RMon.Fields("Green").Value
                BlueMon = RMon.Fields("Blue").Value
                ' This is the month of departure, where only the days before the departure day are
                ' filled.
                If aa1 = aa2 And mm1 = mm2 Then
                    'lavoro a spezzoni
                    For i = GG1 To GG2 - 1
                        If FlagCA = 0 And ParamGenerali(90) = "N" Or FlagCA = 2 Then
                            Uso = Left(Uso, i - 1) & " " & Right(Uso, 31 - i)
                            CodMon = Left(CodMon, (i - 1) * 5) & "00000" & Right(CodMon, (31 - i) * 5)
                            CliMon = Left(CliMon, (i - 1) * 3) & "   " & Right(CliMon, (31 - i) * 3)
                            RosMon = Left(RosMon, (i - 1) * 3) & "   " & Right(RosMon, (31 - i) * 3)
                            VerMon = Left(VerMon, (i - 1) * 3) & "   " & Right(VerMon, (31 - i) * 3)
                            BlueMon = Left(BlueMon, (i - 1) * 3) & "   " & Right(BlueMon, (31 - i) * 3)
                        Else
                            Uso = Left(Uso, i - 1) & OcLi & Right(Uso, 31 - i)
                            CodMon = Left(CodMon, (i - 1) * 5) & CodiceScr & Right(CodMon, (31 - i) * 5)
                            CliMon = Left(CliMon, (i - 1) * 3) & Mid(Cliente, Inizio, 3) & Right(CliMon, (31 - i) * 3)
                            RosMon = Left(RosMon, (i - 1) * 3) & Format(Rosso, "000") & Right(RosMon, (31 - i) * 3)
                            VerMon = Left(VerMon, (i - 1) * 3) & Format(Verde, "000") & Right(VerMon, (31 - i) * 3)
                            BlueMon = Left(BlueMon, (i - 1) * 3) & Format(Blue, "000") & Right(BlueMon, (31 - i) * 3)
                        End If

                        ' Inizio is not reset between months, so the name keeps cycling from where
                        ' the previous month left off.
                        Inizio = Inizio + 3
                        If Inizio > Len(Cliente) Then
                            Inizio = 1
                        End If
                    Next i
                    GG1 = GG2
                Else
                    ' GiorniMese is shared state. Only index 2 is set here, to 29 in a leap-year
                    ' February and 28 otherwise, before it bounds the days of month mm1.
                    If Bisestile(aa1) And mm1 = 2 Then
                        GiorniMese(2) = 29
                    Else
                        GiorniMese(2) = 28
                    End If
                    ' Take arrival on day 28 and departure on day 2 of the next month. This pass
                    ' writes day 28 to the month's end, GG1 becomes 1 and the month advances, and
                    ' then the same-month branch writes only day 1.
                    For i = GG1 To GiorniMese(mm1)
                        If FlagCA = 0 And ParamGenerali(90) = "N" Or FlagCA = 2 Then
                            Uso = Left(Uso, i - 1) & " " & Right(Uso, 31 - i)
                            CodMon = Left(CodMon, (i - 1) * 5) & "00000" & Right(CodMon, (31 - i) * 5)
                            CliMon = Left(CliMon, (i - 1) * 3) & "   " & Right(CliMon, (31 - i) * 3)
                            RosMon = Left(RosMon, (i - 1) * 3) & "   " & Right(RosMon, (31 - i) * 3)
                            VerMon = Left(VerMon, (i - 1) * 3) & "   " & Right(VerMon, (31 - i) * 3)
                            BlueMon = Left(BlueMon, (i - 1) * 3) & "   " & Right(BlueMon, (31 - i) * 3)
                        Else
                            Uso = Left(Uso, i - 1) & OcLi & Right(Uso, 31 - i)
                            CodMon = Left(CodMon, (i - 1) * 5) & CodiceScr & Right(CodMon, (31 - i) * 5)
                            CliMon = Left(CliMon, (i - 1) * 3) & Mid(Cliente, Inizio, 3) & Right(CliMon, (31 - i) * 3)
                            RosMon = Left(RosMon, (i - 1) * 3) & Format(Rosso, "000") & Right(RosMon, (31 - i) * 3)
                            VerMon = Left(VerMon, (i - 1) * 3) & Format(Verde, "000") & Right(VerMon, (31 - i) * 3)
                            BlueMon = Left(BlueMon, (i - 1) * 3) & Format(Blue, "000") & Right(BlueMon, (31 - i) * 3)
                        End If

                        Inizio = Inizio + 3
                        If Inizio > Len(Cliente) Then
                            Inizio = 1
                        End If
                    Next i
                    GG1 = 1
                    mm1 = mm1 + 1
                    ' Stepping past December wraps to January of the next year, which matches how
                    ' AMC is formed for the next row.
                    If mm1 > 12 Then
                        mm1 = 1
                        aa1 = aa1 + 1
                    End If

                End If


                RMon.Fields("Uso").Value = Uso
                RMon.Fields("Codice").Value = CodMon
                RMon.Fields("Cliente").Value = CliMon
                RMon.Fields("Red").Value = RosMon
                RMon.Fields("Green").Value = VerMon
                RMon.Fields("Blue").Value = BlueMon
                ' Each month's row is saved before the next iteration opens the following month's
                ' row.
                RMon.Update(1)
            Loop


            ' Ditta here holds the booking's hotel number. It is used as NumeroHotel in the room,
            ' type and availability lookups.
            Ditta = RSPren.Fields("NumeroHotel").Value
            GG1 = Val(Right(RSPren.Fields("DataArrivo").Value, 2))
            mm1 = Val(Mid(RSPren.Fields("DataArrivo").Value, 5, 2))
            aa1 = Val(Left(RSPren.Fields("DataArrivo").Value, 4))
            GG2 = Val(Right(RSPren.Fields("DataPartenza").Value, 2))
            mm2 = Val(Mid(RSPren.Fields("DataPartenza").Value, 5, 2))
            aa2 = Val(Left(RSPren.Fields("DataPartenza").Value, 4))
            ' Availability counts nights, so the last counted day is the one before departure. A
            ' departure on day 1 rolls back to the last day of the previous month, and to December
            ' of the previous year from January; for example, departure on day 1 of month 4 gives
            ' GG2 = GiorniMese(3) in month 3.
            GG2 = GG2 - 1
            If GG2 = 0 Then
                mm2 = mm2 - 1
                If mm2 = 0 Then
                    mm2 = 12
                    aa2 = aa2 - 1
                End If
                If Bisestile(aa2) And mm2 = 2 Then
                    GiorniMese(2) = 29
                Else
                    GiorniMese(2) = 28
                End If
                GG2 = GiorniMese(mm2)
            End If

            Indice = GG1
            IndiceMese = mm1
            IndiceAnno = aa1

            ' The room number leads to its room type, and the room type gives Quantita. Quantita
            ' seeds the free count of a new month row. A room with no NumeriCamere row changes no
            ' count.
            RSRout.FindFirst("NumeroHotel = " & Ditta & " and NumeroCamera = '" & Replace(Trim(RSPren.Fields("NumeroCamera").Value), "'", "''") & "'")
            ' The room type code from NumeriCamere is matched against Sigla in TipiCamere.
            RSTip.FindFirst("NumeroHotel = " & Ditta & " and Sigla = '" & Replace(Trim(RSRout.Fields("TipoCamera").Value), "'", "''") & "'")

            ' OcLi now holds the room type code, which is appended to the year and month to form
            ' the AMT key.
            OcLi = Trim(RSRout.Fields("TipoCamera").Value)

            ' Tipo is the amount each night's counts move by: one room per booking.
            Tipo = 1
            NumeroCamere = RSTip.Fields("Quantita").Value
            ' The date test is a year, month, day comparison that lets GG1 equal GG2, so the last
            ' night is counted. A same-day booking ends one day before it starts, so the loop
            ' never runs and no count changes.
            Do While Not RSRout.NoMatch And (aa1 < aa2 Or aa1 = aa2 And mm1 < mm2 Or aa1 = aa2 And mm1 = mm2 And GG1 < GG2 Or aa1 = aa2 And mm1 = mm2 And GG1 = GG2)
                ' Month is the four-digit year plus the two-digit month. Str puts a leading space
                ' before positive numbers, and Trim removes it.
                Month = Trim(Str(aa1))
                If mm1 < 10 Then
                    Month = Month & "0" & Trim(Str(mm1))
                Else
                    Month = Month & Trim(Str(mm1))
                End If
                RSDMon.FindFirst("NumeroHotel = " & Ditta & " and AMT = '" & Replace(Month & OcLi, "'", "''") & "'")
                If RSDMon.NoMatch Then
                    'Inserimento della Nuova Riga
                    RSDMon.AddNew()
                    RSDMon.Fields("NumeroHotel").Value = Ditta
                    RSDMon.Fields("AMT").Value = Month & OcLi
                    ' In a new row, each free slot holds Quantita right-aligned in five characters
                    ' (12 becomes "   12"), and the other four strings get "    0" in every slot.
                    Libere = Space(31 * 5)
                    For GG = 1 To 31
                        Libere = Left(Libere, (GG - 1) * 5) & Space(5 - Len(Trim(Str(NumeroCamere)))) & Trim(Str(NumeroCamere)) & Right(Libere, (31 - GG) * 5)
                        Occupate = Left(Occupate, (GG - 1) * 5) & "    0" & Right(Occupate, (31 - GG) * 5)
                        Confermate = Left(Confermate, (GG - 1) * 5) & "    0" & Right(Confermate, (31 - GG) * 5)
                        Opzionate = Left(Opzionate, (GG - 1) * 5) & "    0" & Right(Opzionate, (31 - GG) * 5)
                        Allot = Left(Allot, (GG - 1) * 5) & "    0" & Right(Allot, (31 - GG) * 5)
                    Next GG
                    RSDMon.Fields("Libere").Value = Libere
                    RSDMon.Fields("Occupate").Value = Occupate
                    RSDMon.Fields("Confermate").Value = Confermate
                    RSDMon.Fields("Opzionate").Value = Opzionate
                    RSDMon.Fields("Allotment").Value = Allot
                Else
                    RSDMon.Edit()
                    Libere = RSDMon.Fields("Libere").Value
                    Occupate = RSDMon.Fields("Occupate").Value
                    Confermate = RSDMon.Fields("Confermate").Value
                    Opzionate = RSDMon.Fields("Opzionate").Value
                    Allot = RSDMon.Fields("Allotment").Value
                End If
                ' This is the final month. Days GG1 through GG2 are counted inclusive, and Ctrl =
                ' 1 records that this month was processed, for the stop test after Update.
                If aa1 = aa2 And mm1 = mm2 Then
                    'lavoro a spezzoni
                    For GG = GG1 To GG2
                        LibereGG = Val(Mid(Libere, 1 + (GG - 1) * 5, 5))
                        OccupateGG = Val(Mid(Occupate, 1 + (GG - 1) * 5, 5))
                        ' FlagCA 1 moves one room from free to occupied for each night, and any
                        ' other value moves it back. Confermate, Opzionate and Allotment are
                        ' written back unchanged.
                        If FlagCA = 1 Then
                            LibereGG = LibereGG - Tipo
                            OccupateGG = OccupateGG + Tipo
                        Else
                            LibereGG = LibereGG + Tipo
                            OccupateGG = OccupateGG - Tipo
                        End If
                        ' Val reads the five-character slot, ignoring the leading spaces. The new
                        ' value goes back right-aligned, so -1 is stored as "   -1".
                        Libere = Left(Libere, (GG - 1) * 5) & Space(5 - Len(Trim(Str(LibereGG)))) & Trim(Str(LibereGG)) & Right(Libere, (31 - GG) * 5)
                        Occupate = Left(Occupate, (GG - 1) * 5) & Space(5 - Len(Trim(Str(OccupateGG)))) & Trim(Str(OccupateGG)) & Right(Occupate, (31 - GG) * 5)
                    Next GG
                    GG1 = GG2
                    Ctrl = 1
                End If
                ' The stay runs into a later month, so the days up to this month's end are counted
                ' and the loop moves to day 1 of the next month. The block above leaves mm1
                ' unchanged, so at most one of the two blocks runs per pass.
                If aa1 = aa2 And mm1 < mm2 Or aa1 < aa2 Then
                    'devo andare a fine mese
                    If Bisestile(aa1) And mm1 = 2 Then
                        GiorniMese(2) = 29
                    Else
                        GiorniMese(2) = 28
                    End If
                    For GG = GG1 To GiorniMese(mm1)
                        LibereGG = Val(Mid(Libere, 1 + (GG - 1) * 5, 5))
                        OccupateGG = Val(Mid(Occupate, 1 + (GG - 1) * 5, 5))
                        If FlagCA = 1 Then
                            LibereGG = LibereGG - Tipo
                            OccupateGG = OccupateGG + Tipo
                        Else
                            LibereGG = LibereGG + Tipo
                            OccupateGG = OccupateGG - Tipo
                        End If
                        Libere = Left(Libere, (GG - 1) * 5) & Space(5 - Len(Trim(Str(LibereGG)))) & Trim(Str(LibereGG)) & Right(Libere, (31 - GG) * 5)
                        Occupate = Left(Occupate, (GG - 1) * 5) & Space(5 - Len(Trim(Str(OccupateGG)))) & Trim(Str(OccupateGG)) & Right(Occupate, (31 - GG) * 5)
                    Next GG
                    GG1 = 1
                    mm1 = mm1 + 1
                    If mm1 > 12 Then
                        mm1 = 1
                        aa1 = aa1 + 1
                    End If
                End If

                RSDMon.Fields("Libere").Value = Libere
                RSDMon.Fields("Occupate").Value = Occupate
                RSDMon.Fields("Confermate").Value = Confermate
                RSDMon.Fields("Opzionate").Value = Opzionate
                RSDMon.Fields("Allotment").Value = Allot
                RSDMon.Update(1)
                ' Pushing GG2 below GG1 makes the loop test false. Without it, the equality case
                ' in that test would process the final month again on every pass.
                If GG1 = GG2 And mm1 = mm2 And aa1 = aa2 And Ctrl = 1 Then
                    GG2 = GG1 - 1
                End If

            Loop

            'aggiorno l'indice
            GG1 = Indice
            mm1 = IndiceMese
            aa1 = IndiceAnno
        End If


        ' DMon and DBCMC are module-level handles closed here, and the next call reopens them at
        ' its start.
        DBPren.Close()
        DBDitta.Close()
        DBCMC.Close()
        DBTip.Close()
        DBRout.Close()
        DMon.Close()

        'Output per smaltire eventuali messaggi pendenti dal Server di Sincronizzazione
        For j = 0 To Environ("NTerm")
            ' The loop covers 0 through NTerm, so NTerm + 1 files named T0, T1 and so on are
            ' rewritten, and NTerm must convert to a number. Output mode replaces each file's
            ' contents with a single space line, and the relative names resolve against the
            ' current directory.
            FileNum = FreeFile()
            FileOpen(FileNum, "T" & j, OpenMode.Output)
            Print(FileNum, " " & vbCrLf)
            FileClose(FileNum)
        Next j


    End Sub

End Module
