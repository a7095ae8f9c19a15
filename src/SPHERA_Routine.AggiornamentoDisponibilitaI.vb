' Keeps a hotel's monthly availability records by room type in step with a stay being booked or
' released, checks whether one room is free over a date range, and supplies the text helpers those
' checks use. AggiornamentoDisponibilitàI walks a stay month by month and rewrites fixed-width day
' counters in the DisponibilitàTipi table. CtrlDispo3 searches the Camere_Inagibili, guest and
' booking tables for overlaps and reports each hit, translated through TM, in the shared StrApp.
' TM looks phrases up in the Multilingua table for the language in SHLingua, using Sistema to
' build the lookup key. Bisestile sets February's length in the shared GiorniMese array before a
' month's days are walked.
Partial Module SPHERA_Routine

    ''' <summary>
    ''' Applies one room's stay to availability. DL1 and DL2 are yyyymmdd strings, and NC is mapped
    ''' to its room type through NumeriCamere. For each month touched, the DisponibilitàTipi row
    ''' keyed by hotel plus year-month and type has, per day, its free count moved by Agg and its
    ''' occupied count moved the other way. Carica = 1 books the days and any other value releases
    ''' them. DMon and RDis are shared module variables that this method reopens and closes.
    ''' </summary>
    Public Sub AggiornamentoDisponibilitàI(ByVal NC As String, ByVal DL1 As String, ByVal DL2 As String, ByVal Carica As Integer, ByVal NHotel As Integer)
        Dim GG1 As Integer
        Dim mm1 As Integer
        Dim aa2 As Integer
        Dim mm2 As Integer
        Dim GG2 As Integer
        Dim aa1 As Integer
        Dim Gg As Integer
        Dim Mm As Integer
        Dim Aaaa As Integer
        Dim Camere As DAO.Database
        Dim RCamere As DAO.Recordset
        Dim NumCam As DAO.Database
        Dim RNumCam As DAO.Recordset
        Dim AnnoMese As String
        Dim AMT As String
        Dim Libere As String
        Dim Occupate As String
        Dim Confermate As String
        Dim Opzionate As String
        Dim Allotment As String
        Dim mQuantita As Integer
        Dim k As Integer
        Dim L As Integer
        Dim Ctrl As Integer
        Dim Agg As Integer
        Dim NumHotel As Integer

        DMon = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") + "Disponibilita.mdb")
        RDis = DMon.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)
        Camere = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") + "TipiCamere.mdb")
        RCamere = Camere.OpenRecordset("TipiCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)
        NumCam = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") + "NumeriCamere.mdb")
        RNumCam = NumCam.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        Ctrl = 0
        NumHotel = NHotel

        ' Dates are read by position, so "20240310" gives year 2024, month 3, day 10.
        GG1 = Val(Right$(DL1, 2))
        mm1 = Val(Mid(DL1, 5, 2))
        aa1 = Val(Left$(DL1, 4))
        GG2 = Val(Right$(DL2, 2))
        mm2 = Val(Mid(DL2, 5, 2))
        aa2 = Val(Left$(DL2, 4))
        ' A day of 00 in DL2 moves the end to the last day of the previous month. For example,
        ' "20240300" becomes day 29 of month 2 of 2024, and "20240100" becomes 31 December 2023.
        ' Since the end day itself is never counted, the last day changed is the one before it.
        If GG2 = 0 Then
            mm2 = mm2 - 1
            If mm2 = 0 Then
                mm2 = 12
                aa2 = aa2 - 1
            End If
            ' GiorniMese is shared, so its February entry must be set for the year in hand before
            ' it is read.
            If Bisestile(aa2) And mm2 = 2 Then
                GiorniMese(2) = 29
            Else
                GiorniMese(2) = 28
            End If
            GG2 = GiorniMese(mm2)
        End If

        Gg = GG1
        Mm = mm1
        Aaaa = aa1

        ' The room row gives the type code, and the type row gives Quantita, the starting free
        ' count for month records created below.
        RNumCam.FindFirst("NumeroHotel = " & NumHotel & " and NumeroCamera = '" & Replace(NC.Trim, "'", "''") & "'")
        RCamere.FindFirst("NumeroHotel = " & NumHotel & " and Sigla = '" & RNumCam.Fields("TipoCamera").Value.ToString.Trim & "'")
        AMT = RNumCam.Fields("TipoCamera").Value.ToString.Trim
        Agg = 1
        mQuantita = RCamere.Fields("Quantita").Value
        ' Runs while the position aa1/mm1/GG1 is on or before the end. Each pass handles one
        ' calendar month and then moves to day 1 of the next month, or, for the final month, past
        ' the end.
        While aa1 < aa2 Or (aa1 = aa2 And mm1 < mm2) Or (aa1 = aa2 And mm1 = mm2 And GG1 < GG2) Or (aa1 = aa2 And mm1 = mm2 And GG1 = GG2)
            AnnoMese = aa1.ToString.Trim
            If mm1 < 10 Then
                AnnoMese = AnnoMese & "0" & mm1.ToString.Trim
            Else
                AnnoMese = AnnoMese & mm1.ToString.Trim
            End If
            ' Month records are keyed by year-month text followed by the type code, with the month
            ' padded to two digits, so March 2024 gives "202403".
            RDis.FindFirst("NumeroHotel = " & NumHotel & " and AMT = '" & AnnoMese & AMT & "'")
            If RDis.NoMatch Then
                ' A missing month is created with 31 five-character slots, 155 characters in all.
                ' Each free slot holds Quantita right-aligned, each occupied slot holds 0, and the
                ' other three fields stay blank.
                RDis.AddNew()
                RDis.Fields("NumeroHotel").Value = NumHotel
                RDis.Fields("AMT").Value = AnnoMese & AMT
                Libere = Space(155)
                Occupate = Space(155)
                Confermate = Space(155)
                Opzionate = Space(155)
                Allotment = Space(155)
                For k = 1 To 31
                    ' Slot k covers characters (k-1)*5+1 to k*5, so keeping (k-1)*5 characters on
                    ' the left and (31-k)*5 on the right holds the length at 155. For k = 3 and
                    ' Quantita 12, characters 11 to 15 become "   12".
                    Libere = Left$(Libere, (k - 1) * 5) & Space(5 - Len(mQuantita.ToString.Trim)) & mQuantita.ToString.Trim & Right$(Libere, (31 - k) * 5)
                    Occupate = Left$(Occupate, (k - 1) * 5) & "    0" & Right$(Occupate, (31 - k) * 5)
                Next
                RDis.Fields("Libere").Value = Libere
                RDis.Fields("Occupate").Value = Occupate
                RDis.Fields("Confermate").Value = Confermate
                RDis.Fields("Opzionate").Value = Opzionate
                RDis.Fields("Allotment").Value = Allotment
            Else
                ' Edit puts the found row in edit mode, so the single Update below saves both new
                ' and changed rows.
                RDis.Edit()
                Libere = RDis.Fields("Libere").Value
                Occupate = RDis.Fields("Occupate").Value
                Confermate = RDis.Fields("Confermate").Value
                Opzionate = RDis.Fields("Opzionate").Value
                Allotment = RDis.Fields("Allotment").Value
            End If
            If aa1 = aa2 And mm1 = mm2 Then
                ' In the final month the day in GG2 is not counted, so a stay from day 10 to day 13
                ' changes days 10, 11 and 12.
                For k = GG1 To (GG2 - 1)
                    ' A slot is read, shifted by Agg and rewritten right-aligned. The new value
                    ' must fit in five characters, since Space(5 - length) pads it.
                    L = Val(Mid$(Libere, 1 + (k - 1) * 5, 5))
                    If Carica = 1 Then L = L - Agg Else L = L + Agg
                    Libere = Left$(Libere, (k - 1) * 5) & Space(5 - Len(L.ToString.Trim)) & L.ToString.Trim & Right$(Libere, (31 - k) * 5)
                    L = Val(Mid$(Occupate, 1 + (k - 1) * 5, 5))
                    If Carica = 1 Then L = L + Agg Else L = L - Agg
                    Occupate = Left$(Occupate, (k - 1) * 5) & Space(5 - Len(L.ToString.Trim)) & L.ToString.Trim & Right$(Occupate, (31 - k) * 5)
                Next
                ' Setting GG1 to GG2 and Ctrl to 1 marks the final month as written, which the
                ' test after Update uses to end the loop.
                GG1 = GG2
                Ctrl = 1
            End If
            ' For a month before the final one, days run from GG1 to the month's last day. A stay
            ' from 20240130 to 20240202 changes January 30 and 31 on this pass, then only February
            ' 1 on the final pass.
            If (aa1 = aa2 And mm1 < mm2) Or (aa1 < aa2) Then
                If Bisestile(aa1) And mm1 = 2 Then
                    GiorniMese(2) = 29
                Else
                    GiorniMese(2) = 28
                End If
                For k = GG1 To GiorniMese(mm1)
                    L = Val(Mid$(Libere, 1 + (k - 1) * 5, 5))
                    If Carica = 1 Then L = L - Agg Else L = L + Agg
                    Libere = Left$(Libere, (k - 1) * 5) & Space(5 - Len(L.ToString.Trim)) & L.ToString.Trim & Right$(Libere, (31 - k) * 5)
                    L = Val(Mid$(Occupate, 1 + (k - 1) * 5, 5))
                    If Carica = 1 Then L = L + Agg Else L = L - Agg
                    Occupate = Left$(Occupate, (k - 1) * 5) & Space(5 - Len(L.ToString.Trim)) & L.ToString.Trim & Right$(Occupate, (31 - k) * 5)
                Next
                GG1 = 1
                mm1 = mm1 + 1
                ' Moving past December wraps to January of the next year.
                If mm1 > 12 Then
                    mm1 = 1
                    aa1 = aa1 + 1
                End If
            End If
            RDis.Fields("Libere").Value = Libere
            RDis.Fields("Occupate").Value = Occupate
            RDis.Fields("Confermate").Value = Confermate
            RDis.Fields("Opzionate").Value = Opzionate
            RDis.Fields("Allotment").Value = Allotment
            ' Each month's row is saved before the next month is searched.
            RDis.Update(1, False)
            ' Making GG2 smaller than GG1 is what ends the loop after the final month is written;
            ' the While test alone still holds when GG1 equals GG2.
            If GG1 = GG2 And mm1 = mm2 And aa1 = aa2 And Ctrl = 1 Then GG2 = GG1 - 1
        End While

        ' Closing each database also closes the recordsets opened from it.
        DMon.Close()
        Camere.Close()
        NumCam.Close()

    End Sub

    ''' <summary>
    ''' Returns 1 when Anno divides by 4 and 0 otherwise, with no other test.
    ''' </summary>
    Public Function Bisestile(ByVal Anno As Integer) As Integer
        Dim Resto As Integer

        ' Int(Anno / 4) * 4 is the largest multiple of 4 not above Anno. For 2023 that is
        ' Int(505.75) = 505, so 2023 - 2020 = 3 and the result is 0.
        Resto = Int(Anno / 4)
        Resto = Anno - Resto * 4
        If Resto = 0 Then Bisestile = 1 Else Bisestile = 0

    End Function

    ''' <summary>
    ''' Returns 1 when room Camera in hotel HotelRif is free from Data1 to Data2, both dd/mm/yyyy,
    ''' and 0 when any of three checks finds a clash. Codice names the guest or booking being
    ''' edited, so its own records are not counted. Tipo "O" together with Codice 0 skips the guest
    ''' check.
    ''' </summary>
    Function CtrlDispo3(ByVal Camera As String, _
                        ByVal Data1 As String, _
                        ByVal Data2 As String, _
                        ByVal Tipo As String, _
                        ByVal Codice As Long) As Integer
        Dim DBprenot As DAO.Database
        Dim RsPrenot As DAO.Recordset
        Dim DBscheda As DAO.Database
        Dim RsScheda As DAO.Recordset
        Dim DBgen As DAO.Database
        Dim RsGen As DAO.Recordset
        Dim Messaggio As String
        Dim DI As String
        Dim DF As String

        CtrlDispo3 = 1

        ' Dates become yyyymmdd text so the string comparisons in the queries order them as dates,
        ' so "05/03/2024" becomes "20240305".
        DI = Mid$(Data1, 7, 4) & Mid$(Data1, 4, 2) & Mid$(Data1, 1, 2)
        DF = Mid$(Data2, 7, 4) & Mid$(Data2, 4, 2) & Mid$(Data2, 1, 2)
        DI = Replace(DI, "'", "''")
        DF = Replace(DF, "'", "''")
        Camera = Replace(Camera, "'", "''")

        DBgen = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") + "Generico.mdb")
        ' A Camere_Inagibili period clashes when it starts before the departure day and ends on or
        ' after the arrival day, so a period ending on the arrival day still blocks the room.
        RsGen = DBgen.OpenRecordset("Select NumeroCamera From Camere_Inagibili Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Camera & "' and DataInizio < '" & DF & "' and DataFine >= '" & DI & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
        If RsGen.RecordCount > 0 Then
            CtrlDispo3 = 0
            Messaggio = "Trovata Camera Inagibile"
            StrApp = TM(Messaggio)
        End If
        DBgen.Close()

        If Tipo <> "O" Or Codice <> 0 Then
            DBscheda = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") + "Scheda_Cliente.mdb")
            ' Guest stays use strict bounds on both sides, so a guest leaving on the arrival day,
            ' or arriving on the departure day, does not clash. Rows with Partito 'S' are left
            ' out.
            RsScheda = DBscheda.OpenRecordset("Select NumeroProgressivo,NumeroPrenotazione From Scheda_Cliente Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Camera & "' and Partito <> 'S' and DataArrivo < '" & DF & "' and DataPartenza > '" & DI & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
            If RsScheda.RecordCount > 0 Then
                RsScheda.FindFirst("NumeroProgressivo > 0")
                While Not RsScheda.NoMatch
                    Messaggio = "Trovato Cliente n. "
                    ' StrApp is set for every stay found, including one that matches Codice. Only
                    ' the return value tells whether a clash was found, and StrApp keeps the last
                    ' message written.
                    StrApp = TM(Messaggio) & RsScheda.Fields("NumeroProgressivo").Value
                    ' A stay belonging to Codice, by guest number or by a booking number above 0,
                    ' is not a conflict; any other stay sets the result to 0.
                    If Not (RsScheda.Fields("NumeroProgressivo").Value = Codice Or (RsScheda.Fields("NumeroPrenotazione").Value = Codice And Codice > 0)) Then
                        CtrlDispo3 = 0
                    End If
                    RsScheda.FindNext("NumeroProgressivo > 0")
                End While
            End If
            DBscheda.Close()
        End If

        DBscheda = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") + "Scheda_Prenotazione.mdb")
        ' Booking headers of types C, D, O and R are loaded once and searched for each room
        ' booking below, so a room booking counts only when such a header exists for its number.
        RsScheda = DBscheda.OpenRecordset("Select * From Scheda_Prenotazione Where NumeroHotel = " & HotelRif & " and (TipoPrenotazione = 'C' or TipoPrenotazione = 'D' or TipoPrenotazione = 'O' or TipoPrenotazione = 'R')", DAO.RecordsetTypeEnum.dbOpenDynaset)
        DBprenot = DAODBEngine_definst.OpenDatabase(Environ$("SHDATI") + "Camere_Prenotazione.mdb")
        ' Room bookings use the same strict overlap as guest stays and must have at least one
        ' person.
        RsPrenot = DBprenot.OpenRecordset("Select NumeroPrenotazione,DataArrivo,DataPartenza From Camere_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Camera & "' and NumeroPersone > 0 and (TipoPrenotazione = 'C' or TipoPrenotazione = 'D' or TipoPrenotazione = 'O' or TipoPrenotazione = 'R') and DataArrivo < '" & DF & "' and DataPartenza > '" & DI & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)

        RsPrenot.FindFirst("NumeroPrenotazione > 0")
        While Not RsPrenot.NoMatch
            RsScheda.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsPrenot.Fields("NumeroPrenotazione").Value)
            If Not RsScheda.NoMatch Then
                ' Only a booking number equal to Codice is excluded. Codice 0 needs no extra test
                ' here, because the loop only visits numbers above 0.
                If RsPrenot.Fields("NumeroPrenotazione").Value <> Codice Then
                    CtrlDispo3 = 0
                    Messaggio = "Trovata Prenotazione n. "
                    StrApp = TM(Messaggio) & RsPrenot.Fields("NumeroPrenotazione").Value
                End If
            End If
            RsPrenot.FindNext("NumeroPrenotazione > 0")
        End While

        DBscheda.Close()
        DBprenot.Close()

    End Function

    ''' <summary>
    ''' Normalises a value according to Tipo. Tipo 0 keeps upper-cased text with apostrophes turned
    ''' into ´. Tipos 1 and 3 keep digits, minus, comma and dot, and Tipo 2 keeps digits, minus and
    ''' comma and may turn a dot into a decimal comma. Tipo 4 keeps digits and minus and turns
    ''' commas into dots. Testo is passed by reference and comes back trimmed, or as " " when it was
    ''' DBNull. Any other Tipo yields "0".
    ''' </summary>
    Public Function Sistema(ByRef Testo As Object, ByRef Tipo As Short) As String

        Dim Carattere As String
        Dim S2 As Object
        Dim tSottoStr As Short

        Sistema = ""
        S2 = ""

        If IsDBNull(Testo) Then
            Testo = " "
        Else
            Testo = Trim(Testo)
        End If

        ' Each character is upper-cased first, which matters only for Tipo 0, since the numeric
        ' modes keep no letters.
        For tSottoStr = 1 To Len(Testo)
            Carattere = Mid(Testo, tSottoStr, 1)
            Carattere = UCase(Carattere)
            Select Case Tipo
                Case 0
                    If Carattere = "'" Then
                        ' An apostrophe becomes an acute accent so the text can sit inside a
                        ' quoted query criterion; TM turns it back into a doubled apostrophe.
                        S2 = S2 + "´"
                    Else
                        S2 = S2 + Carattere
                    End If
                Case 1
                    Select Case Carattere
                        Case "0" To "9", ",", "-", "."
                            S2 = S2 + Carattere
                        Case Else
                            S2 = S2 + ""
                    End Select
                Case 2
                    Select Case Carattere
                        Case "0" To "9", "-"
                            S2 = S2 + Carattere
                        Case ","
                            S2 = S2 + ","
                        Case "."
                            ' A dot becomes a comma only when exactly two characters of the
                            ' trimmed input follow it, dropped ones included. So "12.50" gives
                            ' "12,50", while in "1.234" the dot sits at position 2, not 3, and
                            ' stays a dot.
                            If tSottoStr = Len(Testo) - 2 Then
                                S2 = S2 + ","
                            Else
                                S2 = S2 + "."
                            End If
                        Case Else
                            S2 = S2 + ""
                    End Select
                Case 3
                    Select Case Carattere
                        Case "0" To "9", "-", ",", "."
                            S2 = S2 + Carattere
                        Case Else
                            S2 = S2 + ""
                    End Select
                ' A dot has no case here and is dropped, so "1.234,5" gives "1234.5".
                Case 4
                    Select Case Carattere
                        Case "0" To "9", "-"
                            S2 = S2 + Carattere
                        Case ","
                            S2 = S2 + "."
                    End Select
            End Select
        Next
        ' An empty result becomes " " for text or "0" otherwise, so the numeric modes never return
        ' empty text and CDec below always gets a value.
        If S2 = "" Then
            If Tipo = 0 Then
                S2 = " "
            Else
                S2 = "0"
            End If
        End If
        ' Tipo 2 and 3 are parsed and reformatted with two decimals under the current culture, so
        ' the result's separators follow the system settings.
        If Tipo = 2 Or Tipo = 3 Then S2 = Trim$(FormatNumber(CDec(S2), 2))
        Sistema = S2

    End Function

    ''' <summary>
    ''' Returns the pos-th comma-separated field of Testo by walking from comma to comma. For
    ''' "A,BB,C," and pos 2, the first pass takes "A" and the second takes Mid(Testo, 3, 2) = "BB".
    ''' The wanted field must be followed by a comma, and a pos of 0 or less returns " ".
    ''' </summary>
    Public Function TagliaTesto(ByRef Testo As String, ByRef pos As Short) As String
        Dim a As Integer, pos1 As Integer, pos2 As Short

        TagliaTesto = " "
        pos1 = 0

        For a = 1 To pos
            pos2 = InStr(pos1 + 1, Testo, ",")
            TagliaTesto = Mid(Testo, pos1 + 1, pos2 - pos1 - 1)
            pos1 = pos2
        Next

    End Function

    ''' <summary>
    ''' Translates Testo through the Multilingua table for the language in SHLingua, returning Testo
    ''' unchanged when no row exists.
    ''' </summary>
    Public Function TM(ByRef Testo As String) As String
        Dim DBLingua As DAO.Database
        Dim RsLingua As DAO.Recordset

        TM = Testo
        DBLingua = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ$("SHDATI") + "Multilingua.mdb")
        RsLingua = DBLingua.OpenRecordset("Multilingua", DAO.RecordsetTypeEnum.dbOpenDynaset)
        With RsLingua
            ' The key is Testo trimmed and upper-cased by Sistema, with each ´ then written as a
            ' doubled apostrophe so the quoted criterion stays valid.
            .FindFirst("Testo1 = '" & Replace(Sistema(Testo, 0), "´", "''") & "'")
        End With
        If Not RsLingua.NoMatch Then
            Select Case SHLingua
                Case "I"
                    If IsDBNull(RsLingua.Fields("Testo1").Value) Then
                        TM = " "
                    Else
                        TM = RsLingua.Fields("Testo1").Value
                    End If
                Case "UK"
                    If IsDBNull(RsLingua.Fields("Testo2").Value) Then
                        TM = " "
                    Else
                        TM = RsLingua.Fields("Testo2").Value
                    End If
                Case "D"
                    If IsDBNull(RsLingua.Fields("Testo3").Value) Then
                        TM = " "
                    Else
                        TM = RsLingua.Fields("Testo3").Value
                    End If
                Case "F"
                    If IsDBNull(RsLingua.Fields("Testo4").Value) Then
                        TM = " "
                    Else
                        TM = RsLingua.Fields("Testo4").Value
                    End If
                Case "E"
                    If IsDBNull(RsLingua.Fields("Testo5").Value) Then
                        TM = " "
                    Else
                        TM = RsLingua.Fields("Testo5").Value
                    End If
                Case "HR"
                    If IsDBNull(RsLingua.Fields("Testo6").Value) Then
                        TM = " "
                    Else
                        TM = RsLingua.Fields("Testo6").Value
                    End If
            End Select
        Else
            ' An unknown phrase is stored only when SHLingua is "I", under hotel 1 with blank
            ' translations. Later lookups in other languages then return " " for it until those
            ' columns are filled. In every other language the input is returned and nothing is
            ' stored.
            If SHLingua = "I" Then
                RsLingua.AddNew()
                RsLingua.Fields("NumeroHotel").Value = 1
                RsLingua.Fields("Testo1").Value = Testo
                RsLingua.Fields("Testo2").Value = " "
                RsLingua.Fields("Testo3").Value = " "
                RsLingua.Fields("Testo4").Value = " "
                RsLingua.Fields("Testo5").Value = " "
                RsLingua.Fields("Testo6").Value = " "
                RsLingua.Update(1, False)
            End If
        End If
        DBLingua.Close()

    End Function

End Module
