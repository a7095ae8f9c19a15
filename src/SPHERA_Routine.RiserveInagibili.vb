' Paints per-day occupancy bands into the "Monitor" table of Disponibilita.mdb, one row per hotel,
' year-month and NC value, for a date range. Each row holds fixed-width strings with one slot per
' day of the month: Uso has 1 character, Codice 5, and Cliente, Red, Green and Blue 3 each.
' AggDispoMonR marks or clears days with a reservation code, name fragments and a background
' colour from Colori.mdb. AggDispoMonI does the same with fixed markers and the 'INAGI' colour.
' Both rely on module-level state (DMon, RMon, DBCMC, RSCMC, HotelRif, GiorniMese) and walk the
' range month by month, writing each row back before moving on.
Imports System.Math
Imports Microsoft.VisualBasic.FileIO
Imports System.Net.Mail

Partial Module SPHERA_Routine

    ' Aggiornamento disponibilità monitor MULTICOLOR
    ' ----------------------------------------------
    Public Sub AggDispoMonR(NC As String, DL1 As String, DL2 As String, NomeRsv As String, FlagCA As String,
                            NHotel As Integer, CD As Integer)
        ' Marks (FlagCA nonzero) or clears (FlagCA = 0) the days from DL1 up to but excluding DL2
        ' for room NC. The colour defaults to black (0,0,0) when no Colori row matches.
        Dim RColore As Integer, GColore As Integer, BColore As Integer
        RColore = 0 : GColore = 0 : BColore = 0

        ' Environ("SHDATI") is joined directly to the file name, so its value must end with a path
        ' separator.
        DMon = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Disponibilita.mdb")
        RMon = DMon.OpenRecordset("Monitor", DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' The colour is chosen in this order: the row for code CD, then the generic row with
        ' Codice = 0, then black. When CD <= 0 the search starts at the generic row.
        If CD > 0 Then  ' Coloro se trovo il nome del cliente
            DBCMC = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Colori.mdb")
            RSCMC = DBCMC.OpenRecordset("Colori", DAO.RecordsetTypeEnum.dbOpenDynaset)

            ' The colour lookup filters on the module-level HotelRif, not on NHotel, which is the
            ' hotel used for the Monitor rows below.
            RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'ALLOT' and Utente = 'SFONDO' and Codice = " & CD)
            If Not RSCMC.NoMatch Then
                RColore = RSCMC.Fields("R").Value
                GColore = RSCMC.Fields("G").Value
                BColore = RSCMC.Fields("B").Value
            Else    ' Cerco se trovo il nome della cat.
                RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'ALLOT' and Utente = 'SFONDO' and Codice = 0")
                If Not RSCMC.NoMatch Then
                    RColore = RSCMC.Fields("R").Value
                    GColore = RSCMC.Fields("G").Value
                    BColore = RSCMC.Fields("B").Value
                Else
                    RColore = 0 : GColore = 0 : BColore = 0
                End If
            End If
            ' Only the database is closed here. RSCMC stays assigned at module level.
            DBCMC.Close()
        Else
            DBCMC = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Colori.mdb")
            RSCMC = DBCMC.OpenRecordset("Colori", DAO.RecordsetTypeEnum.dbOpenDynaset)

            RSCMC.FindFirst("NumeroHotel = " & HotelRif & " and Tipo = 'ALLOT' and Utente = 'SFONDO' and Codice = 0")
            If Not RSCMC.NoMatch Then
                RColore = RSCMC.Fields("R").Value
                GColore = RSCMC.Fields("G").Value
                BColore = RSCMC.Fields("B").Value
            Else
                RColore = 0 : GColore = 0 : BColore = 0
            End If
            DBCMC.Close()
        End If

        ' Every marked day gets "Y" in its Uso slot.
        Dim SegnoUso As String = "Y"

        ' Name fragments are cut 3 characters at a time from " " & NomeRsv and restart after the
        ' last one. With NomeRsv = "ABCDE" the consecutive days receive " AB", "CDE", " AB", and
        ' so on.
        Dim SuffissoNomeRsv As String = " " & NomeRsv
        Dim SuffIndice As Integer
        SuffIndice = 1

        Dim j As Integer
        Dim D1, D2 As String
        Dim GF As Integer, GD As Integer, MD As Integer, GF1 As Integer, GD1 As Integer, MD1 As Integer

        D1 = DL1
        D2 = DL2

        ' DL1 and DL2 are read as yyyymmdd: the first 4 characters are the year (GF), characters
        ' 5-6 the month (MD) and the last 2 the day (GD). The D2 parts use the same layout.
        GD = Val((Microsoft.VisualBasic.Right(D1, 2)))
        MD = Val((Microsoft.VisualBasic.Mid(D1, 5, 2)))
        GF = Val(Microsoft.VisualBasic.Left(D1, 4))

        GD1 = Val((Microsoft.VisualBasic.Right(D2, 2)))

        MD1 = Val(Microsoft.VisualBasic.Mid(D2, 5, 2))
        GF1 = Val(Microsoft.VisualBasic.Left(D2, 4))

        ' The loop runs while the current year/month/day is strictly before the end date, so the
        ' end day itself is never marked. When both dates are equal, nothing is written.
        Do While GF < GF1 Or (GF = GF1 And MD < MD1) Or (GF = GF1 And MD = MD1 And GD < GD1)
            ' The row key AMC is the year, the two-digit month and the trimmed NC. For month 3,
            ' CreaStringa gets a count of 2 - 1 = 1, and the result is year & "0" & "3" & NC.
            RMon.FindFirst("NumeroHotel = " & NHotel & " and AMC = '" & GF & (CreaStringa(2 - (Len((MD).ToString.Trim)), "0")) & (MD).ToString.Trim & NC.Trim & "'")
            If RMon.NoMatch = False Then
                RMon.Edit()
            Else
                ' A missing row is created blank, with 31 day slots per field: 31 characters for
                ' Uso, 31*5 = 155 for Codice and 31*3 = 93 for each of the others.
                RMon.AddNew()
                RMon.Fields("NumeroHotel").Value = NHotel
                RMon.Fields("AMC").Value = GF & (CreaStringa(2 - (Len((MD).ToString.Trim)), "0")) & (MD).ToString.Trim & NC.Trim
                RMon.Fields("Uso").Value = Microsoft.VisualBasic.Space(31)
                RMon.Fields("Codice").Value = Microsoft.VisualBasic.Space(155)
                RMon.Fields("Cliente").Value = Microsoft.VisualBasic.Space(93)
                RMon.Fields("Red").Value = Microsoft.VisualBasic.Space(93)
                RMon.Fields("Green").Value = Microsoft.VisualBasic.Space(93)
                RMon.Fields("Blue").Value = Microsoft.VisualBasic.Space(93)
                RMon.Update()
                ' After Update on an AddNew, the DAO dynaset does not leave the new record
                ' current, so it is found again before Edit.
                RMon.FindFirst("NumeroHotel = " & NHotel & " and AMC = '" & GF & (CreaStringa(2 - (Len((MD).ToString.Trim)), "0")) & (MD).ToString.Trim & NC.Trim & "'")
                RMon.Edit()
            End If

            ' The six strings are copied, spliced in memory and assigned back together at the end
            ' of the pass.
            Dim Uso, Codice, Cliente, Red, Green, Blue As String

            Uso = RMon.Fields("Uso").Value
            Codice = RMon.Fields("Codice").Value
            Cliente = RMon.Fields("Cliente").Value
            Red = RMon.Fields("Red").Value
            Green = RMon.Fields("Green").Value
            Blue = RMon.Fields("Blue").Value

            ' This branch handles the last month of the range. Only days GD to GD1 - 1 are
            ' touched.
            If GF = GF1 And MD = MD1 Then
                For j = GD To (GD1 - 1)
                    ' For FlagCA = 0, each day slot is reset to blanks, and to "00000" in Codice.
                    If FlagCA = 0 Then
                        Uso = Microsoft.VisualBasic.Left(Uso, j - 1) & " " & Microsoft.VisualBasic.Right(Uso, 31 - j)
                        ' Each splice keeps the total length fixed. For day j = 3, Codice keeps
                        ' the first 10 characters, puts 5 new ones in, and keeps the last 140,
                        ' giving 155 in total.
                        Codice = Microsoft.VisualBasic.Left(Codice, (j - 1) * 5) & "00000" & Microsoft.VisualBasic.Right(Codice, (31 - j) * 5)
                        Cliente = Microsoft.VisualBasic.Left(Cliente, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Cliente, (31 - j) * 3)
                        Red = Microsoft.VisualBasic.Left(Red, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Red, (31 - j) * 3)
                        Green = Microsoft.VisualBasic.Left(Green, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Green, (31 - j) * 3)
                        Blue = Microsoft.VisualBasic.Left(Blue, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Blue, (31 - j) * 3)
                    Else
                        Uso = Microsoft.VisualBasic.Left(Uso, j - 1) & SegnoUso & Microsoft.VisualBasic.Right(Uso, 31 - j)
                        ' The stored code is 90000 + CD padded to five digits. CD = 12 gives
                        ' "90012".
                        Codice = Microsoft.VisualBasic.Left(Codice, (j - 1) * 5) & Format$(90000 + CD, "00000") & Microsoft.VisualBasic.Right(Codice, (31 - j) * 5)
                        ' Mid takes the next 3 characters of the name suffix, starting at
                        ' SuffIndice.
                        Cliente = Microsoft.VisualBasic.Left(Cliente, (j - 1) * 3) & Microsoft.VisualBasic.Mid(SuffissoNomeRsv, SuffIndice, 3) & Microsoft.VisualBasic.Right(Cliente, (31 - j) * 3)
                        ' Each colour component is written as three digits. R = 7 becomes "007".
                        Red = Microsoft.VisualBasic.Left(Red, (j - 1) * 3) & Format$(RColore, "000") & Microsoft.VisualBasic.Right(Red, (31 - j) * 3)
                        Green = Microsoft.VisualBasic.Left(Green, (j - 1) * 3) & Format$(GColore, "000") & Microsoft.VisualBasic.Right(Green, (31 - j) * 3)
                        Blue = Microsoft.VisualBasic.Left(Blue, (j - 1) * 3) & Format$(BColore, "000") & Microsoft.VisualBasic.Right(Blue, (31 - j) * 3)
                    End If
                    ' The suffix index moves on once per day and carries across months, so the
                    ' name fragments continue over month boundaries.
                    SuffIndice = SuffIndice + 3    'E' usata per prelevare i 3 caratteri del nome
                    If SuffIndice > Microsoft.VisualBasic.Len(SuffissoNomeRsv) Then
                        SuffissoNomeRsv = " " & NomeRsv
                        SuffIndice = 1
                    End If
                Next
                ' Setting GD past GD1 makes the Do While condition false, which ends the loop
                ' after this row is saved.
                GD = GD1 + 1
            Else
                ' GiorniMese is shared module state. Entry 2 is set to 29 only for February of a
                ' year where Bisestile is true. Otherwise it is set to 28.
                If Bisestile(GF) And MD = 2 Then GiorniMese(2) = 29 Else GiorniMese(2) = 28
                ' For a month that is not the last, the rest of the month is covered from GD to
                ' its last day. A range starting on day 30 of a 31-day month marks days 30 and 31
                ' here.
                For j = GD To GiorniMese(MD)
                    If FlagCA = "0" Then
                        Uso = Microsoft.VisualBasic.Left(Uso, j - 1) & " " & Microsoft.VisualBasic.Right(Uso, 31 - j)
                        Codice = Microsoft.VisualBasic.Left(Codice, (j - 1) * 5) & "00000" & Microsoft.VisualBasic.Right(Codice, (31 - j) * 5)
                        Cliente = Microsoft.VisualBasic.Left(Cliente, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Cliente, (31 - j) * 3)
                        Red = Microsoft.VisualBasic.Left(Red, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Red, (31 - j) * 3)
                        Green = Microsoft.VisualBasic.Left(Green, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Green, (31 - j) * 3)
                        Blue = Microsoft.VisualBasic.Left(Blue, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Blue, (31 - j) * 3)
                    Else
                        Uso = Microsoft.VisualBasic.Left(Uso, j - 1) & SegnoUso & Microsoft.VisualBasic.Right(Uso, 31 - j)
                        Codice = Microsoft.VisualBasic.Left(Codice, (j - 1) * 5) & Format$(90000 + CD, "00000") & Microsoft.VisualBasic.Right(Codice, (31 - j) * 5)
                        Cliente = Microsoft.VisualBasic.Left(Cliente, (j - 1) * 3) & Microsoft.VisualBasic.Mid(SuffissoNomeRsv, SuffIndice, 3) & Microsoft.VisualBasic.Right(Cliente, (31 - j) * 3)
                        Red = Microsoft.VisualBasic.Left(Red, (j - 1) * 3) & Format$(RColore, "000") & Microsoft.VisualBasic.Right(Red, (31 - j) * 3)
                        Green = Microsoft.VisualBasic.Left(Green, (j - 1) * 3) & Format$(GColore, "000") & Microsoft.VisualBasic.Right(Green, (31 - j) * 3)
                        Blue = Microsoft.VisualBasic.Left(Blue, (j - 1) * 3) & Format$(BColore, "000") & Microsoft.VisualBasic.Right(Blue, (31 - j) * 3)
                    End If
                    SuffIndice = SuffIndice + 3    'Serve per prelevare i 3 caratteri del nome
                    If SuffIndice > Microsoft.VisualBasic.Len(SuffissoNomeRsv) Then
                        SuffissoNomeRsv = " " & NomeRsv
                        SuffIndice = 1
                    End If
                Next
                ' The next pass starts on day 1 of the following month, and December rolls over to
                ' January of the next year.
                GD = 1
                MD = MD + 1
                If MD > 12 Then
                    MD = 1
                    GF = GF + 1
                End If
            End If

            ' The spliced strings are written back and saved once per month row, before the next
            ' FindFirst moves the current record.
            RMon.Fields("Uso").Value = Uso
            RMon.Fields("Codice").Value = Codice
            RMon.Fields("Cliente").Value = Cliente
            RMon.Fields("Red").Value = Red
            RMon.Fields("Green").Value = Green
            RMon.Fields("Blue").Value = Blue
            RMon.Update()
        Loop
        ' Only the Monitor database is closed. RMon keeps its last assignment.
        DMon.Close()

    End Sub

    ' Aggiornamento disponibilità monitor INAGIBILE
    ' ----------------------------------------------
    Public Sub AggDispoMonI(NC As String, DL1 As String, DL2 As String, FlagCA As Integer, NHotel As Integer)
        ' Same month-by-month walk as AggDispoMonR, but marked days get "X", code "99999", the
        ' fragment "XXX" and the colour of the 'INAGI' row. FlagCA is an Integer here.
        Dim RColore As Integer, GColore As Integer, BColore As Integer

        DMon = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Disponibilita.mdb")
        RMon = DMon.OpenRecordset("Monitor", DAO.RecordsetTypeEnum.dbOpenDynaset)

        DBCMC = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Colori.mdb")
        RSCMC = DBCMC.OpenRecordset("Colori", DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' This colour lookup has no hotel filter. It takes the first row with Tipo 'INAGI', Utente
        ' 'SFONDO' and Codice 0, and falls back to black.
        RSCMC.FindFirst("Tipo = 'INAGI' and Utente = 'SFONDO' and Codice = 0")
        If Not RSCMC.NoMatch Then
            RColore = RSCMC.Fields("R").Value
            GColore = RSCMC.Fields("G").Value
            BColore = RSCMC.Fields("B").Value
        Else
            RColore = 0 : GColore = 0 : BColore = 0
        End If
        DBCMC.Close()

        Dim SegnoUso As String = "X"      ' Prende un valore a caso, serve solo a dire che deve fare l'update (diverso da 0)

        Dim SuffissoNomeRsv As String = "XXX"      ' Questo è solo un valore a caso
        Dim SuffIndice As Integer
        ' SuffissoNomeRsv is exactly 3 characters, so SuffIndice goes 1, 4, and resets to 1 after
        ' every day.
        SuffIndice = 1

        Dim j As Integer
        Dim D1, D2 As String
        Dim GF As Integer, GD As Integer, MD As Integer, GF1 As Integer, GD1 As Integer, MD1 As Integer

        D1 = DL1
        D2 = DL2

        ' The date layout is the same yyyymmdd split as in AggDispoMonR.
        GD = Val((Microsoft.VisualBasic.Right(D1, 2)))
        MD = Val((Microsoft.VisualBasic.Mid(D1, 5, 2)))
        GF = Val(Microsoft.VisualBasic.Left(D1, 4))

        GD1 = Val((Microsoft.VisualBasic.Right(D2, 2)))
        MD1 = Val(Microsoft.VisualBasic.Mid(D2, 5, 2))
        GF1 = Val(Microsoft.VisualBasic.Left(D2, 4))

        ' Unlike AggDispoMonR, the loop also runs when the current day equals the end day. In that
        ' case the For below is empty, but the final month's row is still found or created and
        ' saved.
        Do While GF < GF1 Or (GF = GF1 And MD < MD1) Or (GF = GF1 And MD = MD1 And GD < GD1) Or (GF = GF1 And MD = MD1 And GD = GD1)

            ' The row key is built the same way as in AggDispoMonR: year, two-digit month, then
            ' the trimmed NC.
            RMon.FindFirst("NumeroHotel = " & NHotel & " and AMC = '" & GF & (CreaStringa(2 - (Len((MD).ToString.Trim)), "0")) & (MD).ToString.Trim & NC.Trim & "'")
            If RMon.NoMatch = False Then
                RMon.Edit()
            Else
                ' The new row gets the same 31-slot blank layout as in AggDispoMonR, followed by a
                ' re-find so that Edit applies to it.
                RMon.AddNew()
                RMon.Fields("NumeroHotel").Value = NHotel
                RMon.Fields("AMC").Value = GF & (CreaStringa(2 - (Len((MD).ToString.Trim)), "0")) & (MD).ToString.Trim & NC.Trim
                RMon.Fields("Uso").Value = Microsoft.VisualBasic.Space(31)
                RMon.Fields("Codice").Value = Microsoft.VisualBasic.Space(155)
                RMon.Fields("Cliente").Value = Microsoft.VisualBasic.Space(93)
                RMon.Fields("Red").Value = Microsoft.VisualBasic.Space(93)
                RMon.Fields("Green").Value = Microsoft.VisualBasic.Space(93)
                RMon.Fields("Blue").Value = Microsoft.VisualBasic.Space(93)
                RMon.Update()
                RMon.FindFirst("NumeroHotel = " & NHotel & " and AMC = '" & GF & (CreaStringa(2 - (Len((MD).ToString.Trim)), "0")) & (MD).ToString.Trim & NC.Trim & "'")
                RMon.Edit()
            End If

            Dim Uso, Codice, Cliente, Red, Green, Blue As String

            Uso = RMon.Fields("Uso").Value
            Codice = RMon.Fields("Codice").Value
            Cliente = RMon.Fields("Cliente").Value
            Red = RMon.Fields("Red").Value
            Green = RMon.Fields("Green").Value
            Blue = RMon.Fields("Blue").Value

            If GF = GF1 And MD = MD1 Then
                ' The end day GD1 is excluded here too. The loop condition above only decides
                ' whether the pass happens at all.
                For j = GD To (GD1 - 1)
                    If FlagCA = 0 Then
                        Uso = Microsoft.VisualBasic.Left(Uso, j - 1) & " " & Microsoft.VisualBasic.Right(Uso, 31 - j)
                        Codice = Microsoft.VisualBasic.Left(Codice, (j - 1) * 5) & "00000" & Microsoft.VisualBasic.Right(Codice, (31 - j) * 5)
                        Cliente = Microsoft.VisualBasic.Left(Cliente, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Cliente, (31 - j) * 3)
                        Red = Microsoft.VisualBasic.Left(Red, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Red, (31 - j) * 3)
                        Green = Microsoft.VisualBasic.Left(Green, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Green, (31 - j) * 3)
                        Blue = Microsoft.VisualBasic.Left(Blue, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Blue, (31 - j) * 3)
                    Else
                        Uso = Microsoft.VisualBasic.Left(Uso, j - 1) & SegnoUso & Microsoft.VisualBasic.Right(Uso, 31 - j)
                        ' Unusable days get the fixed code "99999" instead of a reservation-based
                        ' code.
                        Codice = Microsoft.VisualBasic.Left(Codice, (j - 1) * 5) & "99999" & Microsoft.VisualBasic.Right(Codice, (31 - j) * 5)
                        Cliente = Microsoft.VisualBasic.Left(Cliente, (j - 1) * 3) & Microsoft.VisualBasic.Mid(SuffissoNomeRsv, SuffIndice, 3) & Microsoft.VisualBasic.Right(Cliente, (31 - j) * 3)
                        Red = Microsoft.VisualBasic.Left(Red, (j - 1) * 3) & Format$(RColore, "000") & Microsoft.VisualBasic.Right(Red, (31 - j) * 3)
                        Green = Microsoft.VisualBasic.Left(Green, (j - 1) * 3) & Format$(GColore, "000") & Microsoft.VisualBasic.Right(Green, (31 - j) * 3)
                        Blue = Microsoft.VisualBasic.Left(Blue, (j - 1) * 3) & Format$(BColore, "000") & Microsoft.VisualBasic.Right(Blue, (31 - j) * 3)
                    End If
                    SuffIndice = SuffIndice + 3    'Serve per prelevare i 3 caratteri del nome
                    If SuffIndice > Microsoft.VisualBasic.Len(SuffissoNomeRsv) Then
                        SuffissoNomeRsv = "XXX"     ' In questo caso è una stringa fissa
                        SuffIndice = 1
                    End If
                Next
                ' GD past GD1 makes all four loop conditions false, which ends the walk.
                GD = GD1 + 1
            Else
                ' This uses the same shared February adjustment of GiorniMese as AggDispoMonR,
                ' based on Bisestile for the current year.
                If Bisestile(GF) And MD = 2 Then GiorniMese(2) = 29 Else GiorniMese(2) = 28
                For j = GD To GiorniMese(MD)
                    If FlagCA = 0 Then
                        Uso = Microsoft.VisualBasic.Left(Uso, j - 1) & " " & Microsoft.VisualBasic.Right(Uso, 31 - j)
                        Codice = Microsoft.VisualBasic.Left(Codice, (j - 1) * 5) & "00000" & Microsoft.VisualBasic.Right(Codice, (31 - j) * 5)
                        Cliente = Microsoft.VisualBasic.Left(Cliente, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Cliente, (31 - j) * 3)
                        Red = Microsoft.VisualBasic.Left(Red, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Red, (31 - j) * 3)
                        Green = Microsoft.VisualBasic.Left(Green, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Green, (31 - j) * 3)
                        Blue = Microsoft.VisualBasic.Left(Blue, (j - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Blue, (31 - j) * 3)
                    Else
                        Uso = Microsoft.VisualBasic.Left(Uso, j - 1) & SegnoUso & Microsoft.VisualBasic.Right(Uso, 31 - j)
                        Codice = Microsoft.VisualBasic.Left(Codice, (j - 1) * 5) & "99999" & Microsoft.VisualBasic.Right(Codice, (31 - j) * 5)
                        Cliente = Microsoft.VisualBasic.Left(Cliente, (j - 1) * 3) & Microsoft.VisualBasic.Mid(SuffissoNomeRsv, SuffIndice, 3) & Microsoft.VisualBasic.Right(Cliente, (31 - j) * 3)
                        Red = Microsoft.VisualBasic.Left(Red, (j - 1) * 3) & Format$(RColore, "000") & Microsoft.VisualBasic.Right(Red, (31 - j) * 3)
                        Green = Microsoft.VisualBasic.Left(Green, (j - 1) * 3) & Format$(GColore, "000") & Microsoft.VisualBasic.Right(Green, (31 - j) * 3)
                        Blue = Microsoft.VisualBasic.Left(Blue, (j - 1) * 3) & Format$(BColore, "000") & Microsoft.VisualBasic.Right(Blue, (31 - j) * 3)
                    End If
                    SuffIndice = SuffIndice + 3    'Serve per prelevare i 3 caratteri del nome
                    If SuffIndice > Microsoft.VisualBasic.Len(SuffissoNomeRsv) Then
                        SuffissoNomeRsv = "XXX"     ' In questo caso è una stringa fissa
                        SuffIndice = 1
                    End If
                Next
                ' The move to the next month, including the rollover from December to January,
                ' mirrors AggDispoMonR.
                GD = 1
                MD = MD + 1
                If MD > 12 Then
                    MD = 1
                    GF = GF + 1
                End If
            End If

            ' The row is saved once per month, whether or not any day slot changed in this pass.
            RMon.Fields("Uso").Value = Uso
            RMon.Fields("Codice").Value = Codice
            RMon.Fields("Cliente").Value = Cliente
            RMon.Fields("Red").Value = Red
            RMon.Fields("Green").Value = Green
            RMon.Fields("Blue").Value = Blue
            RMon.Update()
        Loop

        ' The Colori database was already closed after the colour lookup, so only the Monitor
        ' database remains to close.
        DMon.Close()

    End Sub

End Module
