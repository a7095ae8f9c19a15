Imports System.Math
Imports System.Drawing.Printing
Partial Public Class SPHERA_Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds DataGridView2 for day D1 with bookings, occupied rooms and out-of-service rooms. It
    ''' filters by Tipo and by room type TipoC, where an empty TipoC means all types, and ends with
    ''' a totals row and Exit and Refresh cells.
    ''' </summary>
    Public Sub CaricaSit(D1 As String, Tipo As String, TipoC As String)
        ' Clearing columns as well as rows lets each call rebuild the layout from scratch; columns
        ' must exist before Rows.Add.
        DataGridView2.Rows.Clear()
        DataGridView2.Columns.Clear()
        ' Starts one pixel wide at the horizontal middle of DataGridView1, sharing its top and
        ' height.
        DataGridView2.Top = DataGridView1.Top
        DataGridView2.Height = DataGridView1.Height
        DataGridView2.Width = 1
        ' Int truncates the half-width toward negative infinity before the Integer assignment, so
        ' a DataGridView1 width of 801 gives Left = 400, and a width of 800 also gives 400.
        ' Nothing else in this method changes Width or Left, so the grid is still one pixel wide
        ' when CaricaSit returns.
        DataGridView2.Left = Int(DataGridView1.Width / 2)
        DataGridView2.BackgroundColor = Color.Beige
        DataGridView2.CellBorderStyle = DataGridViewCellBorderStyle.SingleVertical
        ' Nineteen columns are created, indices 0 to 18. Every later access uses these numeric
        ' positions together with the many 0 To 18 loops, so inserting or reordering a column
        ' shifts every Cells(n) reference below. The widths add up to 1400 pixels:
        ' 200+200+170+30+40+40+70+70+40+70+80+70+80+40 for the first fourteen, plus five 40-pixel
        ' board columns.
        DataGridView2.Columns.Add("Cliente", "Cliente")
        DataGridView2.Columns(0).Width = 200
        DataGridView2.Columns.Add("Ditta", "Ditta")
        DataGridView2.Columns(1).Width = 200
        DataGridView2.Columns.Add("Agenzia", "Agenzia")
        DataGridView2.Columns(2).Width = 170
        DataGridView2.Columns.Add("Qnt", "Qnt")
        DataGridView2.Columns(3).Width = 30
        DataGridView2.Columns.Add("Tipo", "Tipo")
        DataGridView2.Columns(4).Width = 40
        DataGridView2.Columns.Add("Camera", "Camera")
        DataGridView2.Columns(5).Width = 40
        DataGridView2.Columns.Add("Arrivo", "Arrivo")
        DataGridView2.Columns(6).Width = 70
        DataGridView2.Columns.Add("Partenza", "Partenza")
        DataGridView2.Columns(7).Width = 70
        ' This column is named TipoG, but row 0 labels it "Tipo", the same text as column 4. The
        ' name passed to Columns.Add stays distinct, so the two columns can still be told apart by
        ' name. It holds the row-source marker set in each section.
        DataGridView2.Columns.Add("TipoG", "TipoG")
        DataGridView2.Columns(8).Width = 40
        DataGridView2.Columns.Add("Numero", "Numero")
        DataGridView2.Columns(9).Width = 70
        DataGridView2.Columns.Add("Stato", "Stato")
        DataGridView2.Columns(10).Width = 80
        ' The Datascad column gets the header text "Scadenza" in row 0. It is filled only for
        ' option bookings, and every other row puts a single space in it.
        DataGridView2.Columns.Add("Datascad", "Datascad")
        DataGridView2.Columns(11).Width = 70
        DataGridView2.Columns.Add("Importo", "Importo")
        DataGridView2.Columns(12).Width = 80
        DataGridView2.Columns.Add("Arran", "Arran")
        DataGridView2.Columns(13).Width = 40
        DataGridView2.Columns.Add("RO", "RO")
        DataGridView2.Columns(14).Width = 40
        DataGridView2.Columns.Add("BB", "BB")
        DataGridView2.Columns(15).Width = 40
        DataGridView2.Columns.Add("HB", "HB")
        DataGridView2.Columns(16).Width = 40
        DataGridView2.Columns.Add("FB", "FB")
        DataGridView2.Columns(17).Width = 40
        DataGridView2.Columns.Add("AI", "AI")
        DataGridView2.Columns(18).Width = 40
        ' Row 0 carries the header text as ordinary cell values with its own colour and alignment.
        DataGridView2.Rows.Add()
        ' Row 0 is coloured cell by cell because no default cell style is set in this method. Data
        ' rows later repeat the same pattern with Beige and the totals row with Bisque, so each
        ' section colours every cell it adds.
        For c = 0 To 18
            DataGridView2.Rows(0).Cells(c).Style.BackColor = Color.Aquamarine
        Next
        DataGridView2.Rows(0).Cells(0).Value = "Cliente"
        DataGridView2.Rows(0).Cells(1).Value = "Ditta"
        DataGridView2.Rows(0).Cells(2).Value = "Agenzia"
        DataGridView2.Rows(0).Cells(3).Value = "Qnt"
        DataGridView2.Rows(0).Cells(4).Value = "Tipo"
        DataGridView2.Rows(0).Cells(5).Value = "Camera"
        DataGridView2.Rows(0).Cells(6).Value = "Arrivo"
        DataGridView2.Rows(0).Cells(7).Value = "Partenza"
        DataGridView2.Rows(0).Cells(8).Value = "Tipo"
        DataGridView2.Rows(0).Cells(9).Value = "Numero"
        DataGridView2.Rows(0).Cells(10).Value = "Stato"
        DataGridView2.Rows(0).Cells(11).Value = "Scadenza"
        DataGridView2.Rows(0).Cells(12).Value = "Importo"
        DataGridView2.Rows(0).Cells(13).Value = "Arran."
        DataGridView2.Rows(0).Cells(14).Value = "RO"
        DataGridView2.Rows(0).Cells(15).Value = "BB"
        DataGridView2.Rows(0).Cells(16).Value = "HB"
        DataGridView2.Rows(0).Cells(17).Value = "FB"
        DataGridView2.Rows(0).Cells(18).Value = "AI"
        ' Only columns 3, 9 and 12 and the five board columns 14 to 18 get explicit alignment, all
        ' centred except the right-aligned amount. The same eight assignments are repeated for
        ' booking rows, occupied rows, out-of-service rows and the totals row, so an alignment
        ' change must be made in all five places.
        DataGridView2.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(0).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(0).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleRight
        DataGridView2.Rows(0).Cells(14).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(0).Cells(15).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(0).Cells(16).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(0).Cells(17).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(0).Cells(18).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' RO totals the rooms shown in column 3, and CC tracks the last row index. MO totals the
        ' amounts, while MR and MA hold the amount and board code of the row being built. PERS is
        ' the current occupied room's person count. PERR, PERB, PERH, PERF and PERI total the
        ' persons placed in columns 14 to 18. The local RO is unrelated to the RO column header.
        Dim RO, CC As Integer
        Dim MO, MR As Decimal
        Dim MA As String
        Dim PERS, PERR, PERB, PERH, PERF, PERI As Integer
        ' Ten databases are opened, each with its own recordsets, and the recordset numbers do not
        ' follow the database numbers. For example, RSHRCL1 reads NomiArrangiamenti through
        ' DBHRCLAL, while RSHRCLAL reads Arrangiamento through DBHRCL10. Check the OpenRecordset
        ' lines before changing which variable is searched.
        Dim DBHRCL2, DBHRCL4, DBHRCL5, DBHRCL6, DBHRCL7, DBHRCL8, DBHRCL9 As DAO.Database
        Dim RSHRCL2, RSHRCL3, RSHRCL4, RSHRCL5, RSHRCL9, RSHRCL10, RSHRCL11, RSHRCL12 As DAO.Recordset
        Dim DBHRCL1 As DAO.Database
        Dim RSHRCL1 As DAO.Recordset
        Dim DBHRCL10 As DAO.Database
        Dim DBHRCLAL As DAO.Database
        Dim RSHRCLAL As DAO.Recordset
        ' Mid(D1, 7, 4) takes characters 7 to 10 as the year, Mid(D1, 4, 2) characters 4 and 5 as
        ' the month, and Left(D1, 2) the first two as the day. The slashes at positions 3 and 6
        ' are dropped, and any other input shape yields a key that no longer lines up with the
        ' stored columns.
        Dim ISO As String
        ' D1 must be dd/mm/yyyy; it becomes yyyymmdd so that plain string comparison against the
        ' stored date columns orders dates correctly.
        ISO = Mid(D1, 7, 4) & Mid(D1, 4, 2) & Strings.Left(D1, 2)
        ' SHDATI is joined directly to the file name, so it must end with a path separator.
        DBHRCL5 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb", )
        ' Each file supplies one table: Scheda_Cliente for guest records, Scheda_Prenotazione for
        ' booking headers, Camere_Prenotazione for booked room lines, Ditta_Intestataria for
        ' company names, AgenzieAbituali for its own table, NumeriCamere for room types,
        ' Allotments for Riserva, Generico for Camere_Inagibili, Arrangiamento for per-period
        ' amounts and Arrangiamenti for NomiArrangiamenti. The trailing comma leaves the optional
        ' arguments at their defaults.
        DBHRCL4 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Prenotazione.mdb", )
        DBHRCL6 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb", )
        DBHRCL9 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Ditta_Intestataria.mdb", )
        DBHRCL8 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "AgenzieAbituali.mdb", )
        DBHRCL7 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb", )
        DBHRCL2 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Allotments.mdb", )
        DBHRCL1 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Generico.mdb", )
        DBHRCL10 = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Arrangiamento.mdb", )
        DBHRCLAL = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Arrangiamenti.mdb", )
        ' Out-of-service periods include their end day (DataFine >= day), while stays and bookings
        ' exclude the departure day (DataPartenza > day).
        RSHRCL9 = DBHRCL1.OpenRecordset("Select * From Camere_Inagibili Where NumeroHotel = " & HotelRif & " and DataInizio <= '" & ISO & "' and DataFine >= '" & ISO & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' The occupied-room loop walks this guest recordset. It repeats the same date window and
        ' adds the NumeroComponente and Partito conditions that the SQL leaves out.
        RSHRCL10 = DBHRCL5.OpenRecordset("Select * From Scheda_Cliente Where NumeroHotel = " & HotelRif &
            " and DataArrivo <= '" & ISO & "' and DataPartenza > '" & ISO & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' The subquery reads Camere_Prenotazione from its own file through the IN clause, so only
        ' headers with at least one room covering the day are loaded.
        RSHRCL11 = DBHRCL4.OpenRecordset("Select * From Scheda_Prenotazione Where NumeroHotel = " & HotelRif &
            " and NumeroPrenotazione In (Select NumeroPrenotazione From Camere_Prenotazione In '" & Environ("SHDATI") & "Camere_Prenotazione.mdb' Where DataArrivo <= '" & ISO & "' and DataPartenza > '" & ISO & "')", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' The booking loop walks this recordset of room lines. RSHRCL11 above is only searched by
        ' booking number for each line, to fetch the header fields and TipoPrenotazione.
        RSHRCL12 = DBHRCL6.OpenRecordset("Select * From Camere_Prenotazione Where NumeroHotel = " & HotelRif &
            " and DataArrivo <= '" & ISO & "' and DataPartenza > '" & ISO & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' These lookup recordsets are loaded for the whole hotel with no date filter because they
        ' are searched per row with FindFirst, where the day and the room or client are added to
        ' the criterion. Riserva, for instance, is narrowed to DataAllotments = ISO only inside
        ' the booking loop.
        RSHRCL2 = DBHRCL9.OpenRecordset("Select * from Ditta_Intestataria Where NumeroHotel = " & HotelRif, DAO.RecordsetTypeEnum.dbOpenDynaset)
        RSHRCL4 = DBHRCL8.OpenRecordset("AgenzieAbituali", DAO.RecordsetTypeEnum.dbOpenDynaset)
        RSHRCL5 = DBHRCL7.OpenRecordset("Select * from NumeriCamere Where NumeroHotel = " & HotelRif, DAO.RecordsetTypeEnum.dbOpenDynaset)
        RSHRCL3 = DBHRCL2.OpenRecordset("Select * from Riserva Where NumeroHotel = " & HotelRif, DAO.RecordsetTypeEnum.dbOpenDynaset)
        RSHRCLAL = DBHRCL10.OpenRecordset("Select * from Arrangiamento Where NumeroHotel = " & HotelRif, DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' NomiArrangiamenti links a board code, searched by Sigla, to the Tipo letter that decides
        ' which of columns 14 to 18 receives a row's persons.
        RSHRCL1 = DBHRCLAL.OpenRecordset("Select * from NomiArrangiamenti Where NumeroHotel = " & HotelRif, DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' RO is not reset here; it starts at zero only from its declaration.
        CC = 0
        MO = 0
        PERS = 0
        PERR = 0
        PERB = 0
        PERH = 0
        PERF = 0
        PERI = 0
        ' "Occupate" skips the booking section; every other Tipo runs it and is filtered further
        ' inside.
        Select Case Tipo
            ' The first Select Case compares Tipo with each TM result at run time. The second
            ' Select Case further down uses the same keys, so together they decide which sections
            ' run for a given Tipo.
            Case TM("Occupate")
            Case Else
                ' FindNext must repeat this same criterion, and the loop ends when NoMatch is set.
                RSHRCL12.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione > 0")
                ' FindFirst and FindNext move the current record of RSHRCL12, and every Fields
                ' read inside the loop refers to that record. No other search on RSHRCL12 may run
                ' inside the loop, or FindNext would continue from the wrong place.
                Do While RSHRCL12.NoMatch = False
                    ' Both sides are trimmed, so a stored TipoCamera padded with trailing spaces
                    ' still equals a TipoC without them. A TipoC made only of spaces behaves like
                    ' an empty one and passes every room.
                    If Trim(TipoC) = "" Or Trim(RSHRCL12.Fields("TipoCamera").Value) = Trim(TipoC) Then
                        ' Repeats the date window already applied in the SQL, and also drops rooms
                        ' with no persons.
                        If RSHRCL12.Fields("DataArrivo").Value <= ISO And RSHRCL12.Fields("DataPartenza").Value > ISO And RSHRCL12.Fields("NumeroPersone").Value > 0 Then
                            ' RSHRCL11 holds only headers with a room line on this day, so NoMatch
                            ' here means no header with this hotel and number was loaded. The line
                            ' is then skipped and no row is added.
                            RSHRCL11.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RSHRCL12.Fields("NumeroPrenotazione").Value)
                            If RSHRCL11.NoMatch = False Then
                                ' Booking types other than R, C, O, D and T are never listed,
                                ' whatever the filter.
                                If RSHRCL11.Fields("TipoPrenotazione").Value = "R" Or RSHRCL11.Fields("TipoPrenotazione").Value = "C" Or RSHRCL11.Fields("TipoPrenotazione").Value = "O" Or RSHRCL11.Fields("TipoPrenotazione").Value = "D" Or RSHRCL11.Fields("TipoPrenotazione").Value = "T" Then
                                    ' "Confermate" matches both C and D, while an empty Tipo or
                                    ' "Libere" lets every accepted type through.
                                    If (Tipo = TM("Confermate") And RSHRCL11.Fields("TipoPrenotazione").Value = "C") Or (Tipo = TM("Opzionate") And RSHRCL11.Fields("TipoPrenotazione").Value = "O") Or (Tipo = TM("Confermate") And RSHRCL11.Fields("TipoPrenotazione").Value = "D") Or (Tipo = TM("Attesa caparra") And RSHRCL11.Fields("TipoPrenotazione").Value = "T") Or (Tipo = TM("Allotment") And RSHRCL11.Fields("TipoPrenotazione").Value = "R") Or Tipo = "" Or (Tipo = TM("Libere")) Then
                                        DataGridView2.Rows.Add()
                                        ' CC always indexes the last added row. Row 0 is the
                                        ' header row, so the first data row is 1, and every
                                        ' Rows.Add must be paired with CC = CC + 1.
                                        CC = CC + 1
                                        For c = 0 To 18
                                            DataGridView2.Rows(CC).Cells(c).Style.BackColor = Color.Beige
                                        Next
                                        ' Client, company and agency come from the booking header,
                                        ' so every room line of one booking repeats the same three
                                        ' values in its own row.
                                        DataGridView2.Rows(CC).Cells(0).Value = RSHRCL11.Fields("NomeCliente").Value
                                        DataGridView2.Rows(CC).Cells(1).Value = RSHRCL11.Fields("Ditta").Value
                                        DataGridView2.Rows(CC).Cells(2).Value = RSHRCL11.Fields("Agenzia").Value
                                        ' For R, the quantity is the CamereNonUtilizzate count
                                        ' from Riserva for this day. The first search matches room
                                        ' type and number; the second drops the room number and
                                        ' matches the room's type alone. With neither,
                                        ' 0 is shown and RO is unchanged.
                                        If RSHRCL11.Fields("TipoPrenotazione").Value = "R" Then
                                            ' This first search embeds TipoCamera and NumeroCamera
                                            ' untrimmed inside quotes, so they must equal the
                                            ' stored Riserva values exactly, padding included. The
                                            ' fallback below trims TipoCamera and ignores the room
                                            ' number.
                                            RSHRCL3.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RSHRCL12.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & ISO & "' and TipoCamere = '" & RSHRCL12.Fields("TipoCamera").Value & "' and NumeroCamera = '" & RSHRCL12.Fields("NumeroCamera").Value & "'")
                                            If RSHRCL3.NoMatch = False Then
                                                ' CamereNonUtilizzate is both shown and added to RO.
                                                ' For R lines the totals row therefore counts the
                                                ' unused rooms found in Riserva for the day, not the
                                                ' QuantitàCamere of the room line.
                                                DataGridView2.Rows(CC).Cells(3).Value = RSHRCL3.Fields("CamereNonUtilizzate").Value
                                                RO = RO + RSHRCL3.Fields("CamereNonUtilizzate").Value
                                            Else
                                                RSHRCL3.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RSHRCL12.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & ISO & "' and TipoCamere = '" & Trim(RSHRCL12.Fields("TipoCamera").Value) & "'")
                                                If RSHRCL3.NoMatch = False Then
                                                    DataGridView2.Rows(CC).Cells(3).Value = RSHRCL3.Fields("CamereNonUtilizzate").Value
                                                    RO = RO + RSHRCL3.Fields("CamereNonUtilizzate").Value
                                                Else
                                                    DataGridView2.Rows(CC).Cells(3).Value = 0
                                                End If
                                            End If
                                        Else
                                            ' For every other accepted type, the room line's
                                            ' QuantitàCamere is shown and added to RO. For
                                            ' example, two lines of 2 and 1 rooms raise RO by 3.
                                            DataGridView2.Rows(CC).Cells(3).Value = RSHRCL12.Fields("QuantitàCamere").Value
                                            RO = RO + RSHRCL12.Fields("QuantitàCamere").Value
                                        End If
                                        DataGridView2.Rows(CC).Cells(4).Value = RSHRCL12.Fields("TipoCamera").Value
                                        DataGridView2.Rows(CC).Cells(5).Value = RSHRCL12.Fields("NumeroCamera").Value
                                        ' Stored dates are yyyymmdd, and this reorders them to
                                        ' dd/mm/yyyy for display.
                                        StrApp = Strings.Right(RSHRCL12.Fields("DataArrivo").Value, 2) & "/" & Mid(RSHRCL12.Fields("DataArrivo").Value, 5, 2) & "/" & Strings.Left(RSHRCL12.Fields("DataArrivo").Value, 4)
                                        DataGridView2.Rows(CC).Cells(6).Value = StrApp
                                        StrApp = Strings.Right(RSHRCL12.Fields("DataPartenza").Value, 2) & "/" & Mid(RSHRCL12.Fields("DataPartenza").Value, 5, 2) & "/" & Strings.Left(RSHRCL12.Fields("DataPartenza").Value, 4)
                                        DataGridView2.Rows(CC).Cells(7).Value = StrApp
                                        ' Column 8 marks the row source: "Pren" for bookings,
                                        ' "All." for occupied rooms and "Ina." for out-of-service
                                        ' rooms.
                                        DataGridView2.Rows(CC).Cells(8).Value = TM("Pren")
                                        ' Column 9 holds the booking number in these rows, the
                                        ' guest's NumeroProgressivo in occupied rows and a single
                                        ' space in out-of-service rows.
                                        DataGridView2.Rows(CC).Cells(9).Value = RSHRCL11.Fields("NumeroPrenotazione").Value
                                        ' Column 10 maps the type letter to a status text, with D
                                        ' shown under the Allotments text while the filter above
                                        ' groups D with Confermate. Case Else cannot be reached,
                                        ' because only R, C, O, D and T pass the earlier check.
                                        Select Case RSHRCL11.Fields("TipoPrenotazione").Value
                                            Case "O"
                                                DataGridView2.Rows(CC).Cells(10).Value = TM("Opzionata")
                                            Case "T"
                                                DataGridView2.Rows(CC).Cells(10).Value = TM("Attesa caparra")
                                            Case "C"
                                                DataGridView2.Rows(CC).Cells(10).Value = TM("Confermata")
                                            Case "R"
                                                DataGridView2.Rows(CC).Cells(10).Value = TM("Riserva")
                                            Case "D"
                                                DataGridView2.Rows(CC).Cells(10).Value = TM("Allotments")
                                            Case Else
                                        End Select
                                        ' An expiry date is shown only for options, and only when
                                        ' the stored value is exactly 8 characters in yyyymmdd
                                        ' form.
                                        If RSHRCL11.Fields("TipoPrenotazione").Value = "O" And Len(Trim(RSHRCL11.Fields("DataScadenza").Value)) = 8 Then
                                            ' Mid(…, 7, 2) gives the day, Mid(…, 5, 2) the month
                                            ' and Mid(…, 1, 4) the year. This is the same
                                            ' dd/mm/yyyy reordering used for arrival and
                                            ' departure.
                                            DataGridView2.Rows(CC).Cells(11).Value = Mid(RSHRCL11.Fields("DataScadenza").Value, 7, 2) & "/" & Mid(RSHRCL11.Fields("DataScadenza").Value, 5, 2) & "/" & Mid(RSHRCL11.Fields("DataScadenza").Value, 1, 4)
                                        Else
                                            ' A single space, not an empty value, fills every cell
                                            ' that has nothing to show, here and in the other
                                            ' sections.
                                            DataGridView2.Rows(CC).Cells(11).Value = " "
                                        End If
                                        ' MR and MA are reset for each row, so amounts and board
                                        ' codes never carry over from the previous line.
                                        MR = 0
                                        MA = ""
                                        ' With = rather than Like, Jet compares the asterisks
                                        ' literally, so only Arrangiamento rows whose NumeroCamera
                                        ' holds the room number wrapped in asterisks match here;
                                        ' the occupied-room search further down uses the bare
                                        ' number. CodiceCliente is matched against the booking
                                        ' number here and against the guest's NumeroProgressivo
                                        ' there.
                                        RSHRCLAL.FindFirst("NumeroHotel = " & RSHRCL12.Fields("NumeroHotel").Value & " and CodiceCliente = " & RSHRCL12.Fields("NumeroPrenotazione").Value & " and NumeroCamera = '*" & RSHRCL12.Fields("NumeroCamera").Value & "*' and DataInizio <= '" & ISO & "' and DataFine > '" & ISO & "'")
                                        ' All arrangement rows covering the day are summed, while
                                        ' the board code keeps the last one found; for example,
                                        ' rows of 60.00 and 40.00 give 100.00.
                                        Do While RSHRCLAL.NoMatch = False
                                            MA = RSHRCLAL.Fields("Arrangiamento").Value
                                            MR = MR + RSHRCLAL.Fields("ImportoTotale").Value
                                            ' FindNext repeats the FindFirst criterion word for
                                            ' word and searches forward from the current record.
                                            ' Each matching arrangement row is visited once, and
                                            ' the loop ends when none remains.
                                            RSHRCLAL.FindNext("NumeroHotel = " & RSHRCL12.Fields("NumeroHotel").Value & " and CodiceCliente = " & RSHRCL12.Fields("NumeroPrenotazione").Value & " and NumeroCamera = '*" & RSHRCL12.Fields("NumeroCamera").Value & "*' and DataInizio <= '" & ISO & "' and DataFine > '" & ISO & "'")
                                        Loop
                                        ' Falls back to the room's Prezzo whenever the sum is
                                        ' zero, including when matching arrangement rows add up to
                                        ' zero.
                                        If MR = 0 Then
                                            MR = RSHRCL12.Fields("Prezzo").Value
                                        End If
                                        If Trim(MA) = "" Then
                                            ' MA keeps the last arrangement row's code, so
                                            ' Trattamento is used when no row matched or when that
                                            ' last row's Arrangiamento is blank.
                                            MA = RSHRCL12.Fields("Trattamento").Value
                                        End If
                                        ' MO and RO accumulate across all sections for the totals
                                        ' row.
                                        MO = MO + MR
                                        ' FormatCurrency turns MR into culture-formatted text with
                                        ' two decimals, so column 12 holds a string. MO keeps the
                                        ' numeric sum, which the totals row formats again.
                                        DataGridView2.Rows(CC).Cells(12).Value = FormatCurrency(MR, 2)
                                        DataGridView2.Rows(CC).Cells(13).Value = MA
                                        ' The Sigla lookup uses the trimmed board code and the
                                        ' hotel number taken from the booking header.
                                        RSHRCL1.FindFirst("NumeroHotel = " & RSHRCL11.Fields("NumeroHotel").Value & " and Sigla = '" & Trim(MA) & "'")
                                        If RSHRCL1.NoMatch = False Then
                                            ' A Tipo code not listed here leaves columns 14 to 18
                                            ' empty and adds no persons to any total; only a
                                            ' missing Sigla sets them to zero.
                                            Select Case RSHRCL1.Fields("Tipo").Value
                                                ' Each letter puts the line's NumeroPersone in one
                                                ' board column and zeros in the other four, and adds
                                                ' it to the matching total: S to column 14, C to 15,
                                                ' M or 1 to 16, P to 17 and A to 18. For example, a
                                                ' line of 2 persons with code C shows 0, 2, 0, 0, 0
                                                ' and raises PERB by 2.
                                                Case "S"
                                                    DataGridView2.Rows(CC).Cells(14).Value = RSHRCL12.Fields("NumeroPersone").Value
                                                    DataGridView2.Rows(CC).Cells(15).Value = 0
                                                    DataGridView2.Rows(CC).Cells(16).Value = 0
                                                    DataGridView2.Rows(CC).Cells(17).Value = 0
                                                    DataGridView2.Rows(CC).Cells(18).Value = 0
                                                    PERR = PERR + RSHRCL12.Fields("NumeroPersone").Value
                                                Case "C"
                                                    DataGridView2.Rows(CC).Cells(14).Value = 0
                                                    DataGridView2.Rows(CC).Cells(15).Value = RSHRCL12.Fields("NumeroPersone").Value
                                                    DataGridView2.Rows(CC).Cells(16).Value = 0
                                                    DataGridView2.Rows(CC).Cells(17).Value = 0
                                                    DataGridView2.Rows(CC).Cells(18).Value = 0
                                                    PERB = PERB + RSHRCL12.Fields("NumeroPersone").Value
                                                Case "M", "1"
                                                    DataGridView2.Rows(CC).Cells(14).Value = 0
                                                    DataGridView2.Rows(CC).Cells(15).Value = 0
                                                    DataGridView2.Rows(CC).Cells(16).Value = RSHRCL12.Fields("NumeroPersone").Value
                                                    DataGridView2.Rows(CC).Cells(17).Value = 0
                                                    DataGridView2.Rows(CC).Cells(18).Value = 0
                                                    PERH = PERH + RSHRCL12.Fields("NumeroPersone").Value
                                                Case "P"
                                                    DataGridView2.Rows(CC).Cells(14).Value = 0
                                                    DataGridView2.Rows(CC).Cells(15).Value = 0
                                                    DataGridView2.Rows(CC).Cells(16).Value = 0
                                                    DataGridView2.Rows(CC).Cells(17).Value = RSHRCL12.Fields("NumeroPersone").Value
                                                    DataGridView2.Rows(CC).Cells(18).Value = 0
                                                    PERF = PERF + RSHRCL12.Fields("NumeroPersone").Value
                                                Case "A"
                                                    DataGridView2.Rows(CC).Cells(14).Value = 0
                                                    DataGridView2.Rows(CC).Cells(15).Value = 0
                                                    DataGridView2.Rows(CC).Cells(16).Value = 0
                                                    DataGridView2.Rows(CC).Cells(17).Value = 0
                                                    DataGridView2.Rows(CC).Cells(18).Value = RSHRCL12.Fields("NumeroPersone").Value
                                                    PERI = PERI + RSHRCL12.Fields("NumeroPersone").Value
                                            End Select
                                        Else
                                            ' Without a Sigla row the five columns are zero and no
                                            ' total changes, so the person totals can fall short
                                            ' of the sum of NumeroPersone over the listed lines.
                                            DataGridView2.Rows(CC).Cells(14).Value = 0
                                            DataGridView2.Rows(CC).Cells(15).Value = 0
                                            DataGridView2.Rows(CC).Cells(16).Value = 0
                                            DataGridView2.Rows(CC).Cells(17).Value = 0
                                            DataGridView2.Rows(CC).Cells(18).Value = 0
                                        End If
                                        DataGridView2.Rows(CC).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                        DataGridView2.Rows(CC).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                        DataGridView2.Rows(CC).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleRight
                                        DataGridView2.Rows(CC).Cells(14).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                        DataGridView2.Rows(CC).Cells(15).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                        DataGridView2.Rows(CC).Cells(16).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                        DataGridView2.Rows(CC).Cells(17).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                        DataGridView2.Rows(CC).Cells(18).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' FindNext runs whether or not the current line produced a row, so every room
                    ' line matching the criterion is examined once.
                    RSHRCL12.FindNext("NumeroHotel = " & HotelRif & " and NumeroPrenotazione > 0")
                Loop
        End Select
        ' This Select Case is independent of the first one. For an empty Tipo or Libere both
        ' sections run, so their rows follow one another and RO, MO and the person totals keep
        ' summing across them.
        Select Case Tipo
            ' Occupied and out-of-service rooms are listed only for "Occupate", "Libere" or an
            ' empty Tipo; "Libere" and empty also include the bookings above.
            Case TM("Occupate"), "", TM("Libere")
                ' Guests are visited through NumeroProgressivo > 0, so records with a zero or
                ' negative number are never listed, even when their dates cover the day.
                RSHRCL10.FindFirst("NumeroHotel = " & HotelRif & " and NumeroProgressivo > 0")
                Do While RSHRCL10.NoMatch = False
                    ' Only component 1 of each stay is listed, so a stay with several components
                    ' yields one row, and its person count comes from PaxCam for the room and day.
                    ' Rows whose Partito is not "N" are skipped.
                    If RSHRCL10.Fields("NumeroComponente").Value = 1 And RSHRCL10.Fields("Partito").Value = "N" And (RSHRCL10.Fields("DataArrivo").Value <= ISO And RSHRCL10.Fields("DataPartenza").Value > ISO) Then
                        ' A room number missing from NumeriCamere skips the stay entirely, since
                        ' the room type comes only from there.
                        RSHRCL5.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Trim(RSHRCL10.Fields("NumeroCamera").Value) & "'")
                        If RSHRCL5.NoMatch = False Then
                            ' The room-type filter reads TipoCamera from NumeriCamere, since the
                            ' guest record is not used for it.
                            If Trim(TipoC) = "" Or Trim(RSHRCL5.Fields("TipoCamera").Value) = Trim(TipoC) Then
                                DataGridView2.Rows.Add()
                                CC = CC + 1
                                For c = 0 To 18
                                    DataGridView2.Rows(CC).Cells(c).Style.BackColor = Color.Beige
                                Next
                                ' PERS is replaced for every occupied room, so it only ever holds
                                ' the current room's count.
                                PERS = PaxCam(RSHRCL10.Fields("NumeroCamera").Value, ISO)

                                ' Client and agency come from the guest record itself, while the
                                ' company is looked up separately below.
                                DataGridView2.Rows(CC).Cells(0).Value = RSHRCL10.Fields("NomeCliente").Value
                                ' The company comes from Ditta_Intestataria, keyed by the guest's
                                ' NumeroProgressivo; without a match the cell is blank.
                                RSHRCL2.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RSHRCL10.Fields("NumeroProgressivo").Value)
                                If RSHRCL2.NoMatch = False Then
                                    DataGridView2.Rows(CC).Cells(1).Value = RSHRCL2.Fields("RagioneSociale").Value
                                Else
                                    DataGridView2.Rows(CC).Cells(1).Value = " "
                                End If
                                DataGridView2.Rows(CC).Cells(2).Value = RSHRCL10.Fields("DescAgenzia").Value
                                ' An occupied room always counts as one room, regardless of the
                                ' number of persons.
                                DataGridView2.Rows(CC).Cells(3).Value = 1
                                DataGridView2.Rows(CC).Cells(4).Value = RSHRCL5.Fields("TipoCamera").Value
                                RO = RO + 1
                                DataGridView2.Rows(CC).Cells(5).Value = RSHRCL10.Fields("NumeroCamera").Value
                                StrApp = Strings.Right(RSHRCL10.Fields("DataArrivo").Value, 2) & "/" & Mid(RSHRCL10.Fields("DataArrivo").Value, 5, 2) & "/" & Strings.Left(RSHRCL10.Fields("DataArrivo").Value, 4)
                                DataGridView2.Rows(CC).Cells(6).Value = StrApp
                                StrApp = Strings.Right(RSHRCL10.Fields("DataPartenza").Value, 2) & "/" & Mid(RSHRCL10.Fields("DataPartenza").Value, 5, 2) & "/" & Strings.Left(RSHRCL10.Fields("DataPartenza").Value, 4)
                                DataGridView2.Rows(CC).Cells(7).Value = StrApp
                                DataGridView2.Rows(CC).Cells(8).Value = TM("All.")
                                DataGridView2.Rows(CC).Cells(9).Value = RSHRCL10.Fields("NumeroProgressivo").Value
                                DataGridView2.Rows(CC).Cells(10).Value = TM("Alloggiato")
                                DataGridView2.Rows(CC).Cells(11).Value = " "
                                MR = 0
                                MA = ""
                                RSHRCLAL.FindFirst("NumeroHotel = " & RSHRCL10.Fields("NumeroHotel").Value & " and CodiceCliente = " & RSHRCL10.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & RSHRCL10.Fields("NumeroCamera").Value & "' and DataInizio <= '" & ISO & "' and DataFine > '" & ISO & "'")
                                Do While RSHRCLAL.NoMatch = False
                                    MA = RSHRCLAL.Fields("Arrangiamento").Value
                                    MR = MR + RSHRCLAL.Fields("ImportoTotale").Value
                                    ' As in the booking loop, every arrangement row covering the
                                    ' day adds to MR and the last one found sets MA. The FindNext
                                    ' criterion must stay identical to the FindFirst one above.
                                    RSHRCLAL.FindNext("NumeroHotel = " & RSHRCL10.Fields("NumeroHotel").Value & " and CodiceCliente = " & RSHRCL10.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & RSHRCL10.Fields("NumeroCamera").Value & "' and DataInizio <= '" & ISO & "' and DataFine > '" & ISO & "'")
                                Loop
                                ' Occupied rows have no Prezzo or Trattamento fallback, so without
                                ' arrangement rows they show 0.00 and an empty board code.
                                MO = MO + MR
                                DataGridView2.Rows(CC).Cells(12).Value = FormatCurrency(MR, 2)
                                DataGridView2.Rows(CC).Cells(13).Value = MA
                                RSHRCL1.FindFirst("NumeroHotel = " & RSHRCL10.Fields("NumeroHotel").Value & " and Sigla = '" & MA & "'")
                                If RSHRCL1.NoMatch = False Then
                                    ' The letter mapping matches the booking section, but the
                                    ' count placed and totalled is PERS, the PaxCam result for
                                    ' this room and day, instead of a stored NumeroPersone. For
                                    ' example, PERS = 3 with code S shows 3, 0, 0, 0, 0 and raises
                                    ' PERR by 3.
                                    Select Case RSHRCL1.Fields("Tipo").Value
                                        Case "S"
                                            DataGridView2.Rows(CC).Cells(14).Value = PERS
                                            DataGridView2.Rows(CC).Cells(15).Value = 0
                                            DataGridView2.Rows(CC).Cells(16).Value = 0
                                            DataGridView2.Rows(CC).Cells(17).Value = 0
                                            DataGridView2.Rows(CC).Cells(18).Value = 0
                                            PERR = PERR + PERS
                                        Case "C"
                                            DataGridView2.Rows(CC).Cells(14).Value = 0
                                            DataGridView2.Rows(CC).Cells(15).Value = PERS
                                            DataGridView2.Rows(CC).Cells(16).Value = 0
                                            DataGridView2.Rows(CC).Cells(17).Value = 0
                                            DataGridView2.Rows(CC).Cells(18).Value = 0
                                            PERB = PERB + PERS
                                        Case "M", "1"
                                            DataGridView2.Rows(CC).Cells(14).Value = 0
                                            DataGridView2.Rows(CC).Cells(15).Value = 0
                                            DataGridView2.Rows(CC).Cells(16).Value = PERS
                                            DataGridView2.Rows(CC).Cells(17).Value = 0
                                            DataGridView2.Rows(CC).Cells(18).Value = 0
                                            PERH = PERH + PERS
                                        Case "P"
                                            DataGridView2.Rows(CC).Cells(14).Value = 0
                                            DataGridView2.Rows(CC).Cells(15).Value = 0
                                            DataGridView2.Rows(CC).Cells(16).Value = 0
                                            DataGridView2.Rows(CC).Cells(17).Value = PERS
                                            DataGridView2.Rows(CC).Cells(18).Value = 0
                                            PERF = PERF + PERS
                                        Case "A"
                                            DataGridView2.Rows(CC).Cells(14).Value = 0
                                            DataGridView2.Rows(CC).Cells(15).Value = 0
                                            DataGridView2.Rows(CC).Cells(16).Value = 0
                                            DataGridView2.Rows(CC).Cells(17).Value = 0
                                            DataGridView2.Rows(CC).Cells(18).Value = PERS
                                            PERI = PERI + PERS
                                    End Select
                                Else
                                    ' An empty MA, which is what remains when no arrangement row
                                    ' was found, finds a row only if some NomiArrangiamenti row
                                    ' has an empty Sigla. Otherwise the five columns are zero and
                                    ' no person total changes.
                                    DataGridView2.Rows(CC).Cells(14).Value = 0
                                    DataGridView2.Rows(CC).Cells(15).Value = 0
                                    DataGridView2.Rows(CC).Cells(16).Value = 0
                                    DataGridView2.Rows(CC).Cells(17).Value = 0
                                    DataGridView2.Rows(CC).Cells(18).Value = 0
                                End If
                                DataGridView2.Rows(CC).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                DataGridView2.Rows(CC).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                DataGridView2.Rows(CC).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleRight
                                DataGridView2.Rows(CC).Cells(14).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                DataGridView2.Rows(CC).Cells(15).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                DataGridView2.Rows(CC).Cells(16).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                DataGridView2.Rows(CC).Cells(17).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                DataGridView2.Rows(CC).Cells(18).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                            End If
                        End If
                    End If
                    RSHRCL10.FindNext("NumeroHotel = " & HotelRif & " and NumeroProgressivo > 0")
                Loop
                ' Out-of-service periods are walked with a hotel-only criterion, and the check
                ' inside repeats the SQL window with DataFine inclusive.
                RSHRCL9.FindFirst("NumeroHotel = " & HotelRif)
                Do While RSHRCL9.NoMatch = False
                    If RSHRCL9.Fields("DataInizio").Value <= ISO And RSHRCL9.Fields("DataFine").Value >= ISO Then
                        ' As in the guests' loop, a row is added only for a room that passes the
                        ' room-type check.
                        RSHRCL5.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Trim(RSHRCL9.Fields("NumeroCamera").Value) & "'")
                        If Trim(TipoC) = "" Or Trim(RSHRCL5.Fields("TipoCamera").Value) = Trim(TipoC) Then
                            DataGridView2.Rows.Add()
                            CC = CC + 1
                            For c = 0 To 18
                                DataGridView2.Rows(CC).Cells(c).Style.BackColor = Color.Beige
                            Next
                            ' Column 0 shows the out-of-service text in place of a client, and
                            ' column 1 carries the period's Note in place of a company.
                            DataGridView2.Rows(CC).Cells(0).Value = TM("Inagibile")
                            DataGridView2.Rows(CC).Cells(1).Value = RSHRCL9.Fields("Note").Value
                            DataGridView2.Rows(CC).Cells(2).Value = " "
                            ' Each out-of-service room counts as one room in column 3 and in RO,
                            ' like an occupied room, but adds nothing to MO or to the person
                            ' totals.
                            DataGridView2.Rows(CC).Cells(3).Value = 1
                            ' A room number absent from NumeriCamere leaves the type cell as a
                            ' single space.
                            If RSHRCL5.NoMatch = False Then
                                DataGridView2.Rows(CC).Cells(4).Value = RSHRCL5.Fields("TipoCamera").Value
                            Else
                                DataGridView2.Rows(CC).Cells(4).Value = " "
                            End If
                            RO = RO + 1
                            DataGridView2.Rows(CC).Cells(5).Value = RSHRCL9.Fields("NumeroCamera").Value
                            ' The period's start and end fill the arrival and departure columns.
                            ' Because DataFine is inclusive, the end shown is the last
                            ' out-of-service day.
                            StrApp = Strings.Right(RSHRCL9.Fields("DataInizio").Value, 2) & "/" & Mid(RSHRCL9.Fields("DataInizio").Value, 5, 2) & "/" & Strings.Left(RSHRCL9.Fields("DataInizio").Value, 4)
                            DataGridView2.Rows(CC).Cells(6).Value = StrApp
                            StrApp = Strings.Right(RSHRCL9.Fields("DataFine").Value, 2) & "/" & Mid(RSHRCL9.Fields("DataFine").Value, 5, 2) & "/" & Strings.Left(RSHRCL9.Fields("DataFine").Value, 4)
                            DataGridView2.Rows(CC).Cells(7).Value = StrApp
                            DataGridView2.Rows(CC).Cells(8).Value = TM("Ina.")
                            DataGridView2.Rows(CC).Cells(9).Value = " "
                            DataGridView2.Rows(CC).Cells(10).Value = TM("Camera inag.")
                            DataGridView2.Rows(CC).Cells(11).Value = " "
                            DataGridView2.Rows(CC).Cells(12).Value = FormatCurrency(0, 2)
                            DataGridView2.Rows(CC).Cells(13).Value = " "

                            DataGridView2.Rows(CC).Cells(14).Value = 0
                            DataGridView2.Rows(CC).Cells(15).Value = 0
                            DataGridView2.Rows(CC).Cells(16).Value = 0
                            DataGridView2.Rows(CC).Cells(17).Value = 0
                            DataGridView2.Rows(CC).Cells(18).Value = 0
                            DataGridView2.Rows(CC).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                            DataGridView2.Rows(CC).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                            DataGridView2.Rows(CC).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleRight
                            DataGridView2.Rows(CC).Cells(14).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                            DataGridView2.Rows(CC).Cells(15).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                            DataGridView2.Rows(CC).Cells(16).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                            DataGridView2.Rows(CC).Cells(17).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                            DataGridView2.Rows(CC).Cells(18).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                        End If
                    End If
                    RSHRCL9.FindNext("NumeroHotel = " & HotelRif)
                Loop
            ' Any Tipo other than Occupate, Libere or empty, such as Confermate or Opzionate,
            ' skips this section, so only booking rows reach the totals.
            Case Else
        End Select
        ' One blank spacer row comes first, then the totals row in Bisque.
        DataGridView2.Rows.Add()
        ' The spacer row advances CC like any other row, keeping CC equal to the last row index.
        CC = CC + 1
        For c = 0 To 18
            DataGridView2.Rows(CC).Cells(c).Style.BackColor = Color.Beige
        Next
        DataGridView2.Rows.Add()
        ' The totals row sits two rows below the last data row. With no data at all it is row 2,
        ' after the header and the spacer.
        CC = CC + 1
        For c = 0 To 18
            DataGridView2.Rows(CC).Cells(c).Style.BackColor = Color.Bisque
        Next
        DataGridView2.Rows(CC).Cells(0).Value = " "
        DataGridView2.Rows(CC).Cells(1).Value = " "
        DataGridView2.Rows(CC).Cells(2).Value = " "
        ' Column 3 shows RO, which equals the sum of every Qnt value written above, and column 12
        ' shows the formatted MO. Columns 14 to 18 show the person totals in header order, and
        ' every other cell holds a single space.
        DataGridView2.Rows(CC).Cells(3).Value = RO
        DataGridView2.Rows(CC).Cells(4).Value = " "
        DataGridView2.Rows(CC).Cells(5).Value = " "
        DataGridView2.Rows(CC).Cells(6).Value = " "
        DataGridView2.Rows(CC).Cells(7).Value = " "
        DataGridView2.Rows(CC).Cells(8).Value = " "
        DataGridView2.Rows(CC).Cells(9).Value = " "
        DataGridView2.Rows(CC).Cells(10).Value = " "
        DataGridView2.Rows(CC).Cells(11).Value = " "
        DataGridView2.Rows(CC).Cells(12).Value = FormatCurrency(MO, 2)
        DataGridView2.Rows(CC).Cells(13).Value = " "
        DataGridView2.Rows(CC).Cells(14).Value = PERR
        DataGridView2.Rows(CC).Cells(15).Value = PERB
        DataGridView2.Rows(CC).Cells(16).Value = PERH
        DataGridView2.Rows(CC).Cells(17).Value = PERF
        DataGridView2.Rows(CC).Cells(18).Value = PERI
        ' Each count is right-aligned to three characters and the amount to eight. For example, RO
        ' = 7 gives "  7" and MO = 1234.5 gives " 1234.50". A longer count or amount is not padded.
        StrApp = Space(83) & Space(Math.Max(0, 3 - Len(Trim(Str(RO))))) & Trim(Str(RO)) & Space(74) & " €" &
        Space(Math.Max(0, 8 - Len(Format(MO, "0.00")))) & Format(MO, "0.00") & "|        |" &
        Space(Math.Max(0, 3 - Len(Trim(Str(PERR))))) & PERR & "|" &
        Space(Math.Max(0, 3 - Len(Trim(Str(PERB))))) & PERB & "|" & Space(Math.Max(0, 3 - Len(Trim(Str(PERH))))) & PERH & "|" & Space(Math.Max(0, 3 - Len(Trim(Str(PERF))))) & PERF & "|" &
        Space(Math.Max(0, 3 - Len(Trim(Str(PERI))))) & PERI & "|"
        DataGridView2.Rows(CC).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(CC).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(CC).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleRight
        DataGridView2.Rows(CC).Cells(14).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(CC).Cells(15).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(CC).Cells(16).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(CC).Cells(17).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView2.Rows(CC).Cells(18).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' The databases stay open until every section and the totals are done, since every lookup
        ' above reads from them.
        DBHRCL5.Close()
        ' All ten databases are closed once the totals row is written. Nothing after this point
        ' reads a recordset, since the remaining rows carry only fixed text and colours.
        DBHRCL4.Close()
        DBHRCL6.Close()
        DBHRCL9.Close()
        DBHRCL8.Close()

        DBHRCL7.Close()
        DBHRCL2.Close()
        DBHRCL1.Close()
        DBHRCL10.Close()
        DBHRCLAL.Close()
        DataGridView2.Rows.Add()
        ' Another spacer row separates the totals from the button row.
        CC = CC + 1
        For c = 0 To 18
            DataGridView2.Rows(CC).Cells(c).Style.BackColor = Color.Beige
        Next
        DataGridView2.Rows.Add()
        ' This row becomes the button row, and CC still points at it for the cells written next.
        CC = CC + 1
        For c = 0 To 18
            DataGridView2.Rows(CC).Cells(c).Style.BackColor = Color.Beige
        Next
        ' Exit sits in column 0 and Refresh in column 2 of the last filled row.
        DataGridView2.Rows(CC).Cells(0).Value = TM("Esci")
        ' Only columns 0 and 2 of this row change colour; column 1 and columns 3 to 18 stay Beige
        ' and empty.
        DataGridView2.Rows(CC).Cells(0).Style.BackColor = Color.GreenYellow
        DataGridView2.Rows(CC).Cells(2).Value = TM("Aggiorna")
        DataGridView2.Rows(CC).Cells(2).Style.BackColor = Color.GreenYellow
        ' Fifty empty rows pad the grid below the buttons, and CC keeps counting so it still
        ' equals the last row index.
        For c = 1 To 50
            ' Each padding row is coloured Beige in all nineteen cells, like the data rows.
            DataGridView2.Rows.Add()
            CC = CC + 1
            ' RO is reused as the column index. The room total has already been written to the
            ' totals row, so its count is lost from here on and must not be read after this loop.
            For RO = 0 To 18
                DataGridView2.Rows(CC).Cells(RO).Style.BackColor = Color.Beige
            Next
        Next
    End Sub

End Class
