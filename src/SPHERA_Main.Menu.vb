' Handles a pick from the pop-up list ListBox2 over the booking grid DataGridView1, turning the
' selected cells of the current row into a room and a date range. The room comes from column 0 of
' that row. The booking value and type code come from TabBooking and TabBookingT at the current
' cell. The range goes into the shared fields D1IR and D2IR. Depending on the choice, the handler
' does one of four things. It sets TipoIR and CameraIR, opens a modal form and reloads the grid
' through CaricaBooking. Or it writes a small text file and starts HCoreManager.exe. Or it writes
' the Book .pss file and raises FlagSposta or FlagInverti for later handling. Or it deletes a
' reservation or out-of-order row directly through DAO.
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Speech.Synthesis
Imports System.Globalization.CultureInfo
Imports DAO
Imports System.Runtime.InteropServices

Partial Public Class SPHERA_Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Dispatches on the text of the clicked ListBox2 item. Every branch that needs dates rebuilds
    ''' the same D1IR/D2IR range from the current row's selection before acting.
    ''' </summary>
    Private Sub ListBox2_Click(sender As Object, e As EventArgs) Handles ListBox2.Click
        ' JJ walks the grid columns, NF holds a file number from FreeFile, and Risposta holds the
        ' answer to the Yes/No confirmations.
        Dim JJ As Integer
        Dim db2 As DAO.Database
        Dim rs As DAO.Recordset
        Dim Risposta, NF As Integer

        ' The list is hidden first so it disappears even when a branch leaves early through Exit
        ' Sub, which skips the second hiding at the end.
        ListBox2.Visible = False

        ' Each case label is the TM result for a menu string, so the match is against what TM
        ' returns. An item that matches no case only hides the list.
        Select Case ListBox2.Text


            ' Sets TipoIR to "R", then CameraIR and the date range, all before the modal form
            ' opens.
            Case TM("Crea riserva")

                TipoIR = "R"
                ' Column 0 of the current row holds the room, trimmed of spaces; all branches read
                ' the room from this same cell.
                CameraIR = DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim
                ' Column start_col_calen + 1 is day DataRif, so the current cell's day is DataRif
                ' plus (ColumnIndex - start_col_calen - 1). The loops below turn that into the
                ' selected range. Each selected cell to the left moves D1IR back one day. Each
                ' selected cell from start_col_calen onward moves D2IR one day past D1IR, so
                ' D2IR is the day after the last selected night. Example: the current column is
                ' start_col_calen + 5 and columns +3 to +5 are selected. That gives D1IR = DataRif
                ' + 2 and D2IR = DataRif + 5, three nights. Only the current row is read, and a
                ' selected cell counts whether or not it touches the current cell.
                D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                JJ = DataGridView1.CurrentCell.ColumnIndex
                Do While JJ > start_col_calen
                    JJ = JJ - 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D1IR = DateAdd("d", -1, D1IR)
                    End If
                Loop
                ' The second loop starts at the column where the first one stopped, not at the
                ' current column. So it counts the current cell and every selected cell to its
                ' left as well as those to its right.
                D2IR = D1IR
                ' JJ steps back one because the loop adds one before it tests. Example: if the
                ' first loop stopped at start_col_calen, JJ becomes start_col_calen - 1 and the
                ' first cell tested is start_col_calen.
                JJ = JJ - 1
                ' The loop runs through the last column, ColumnCount - 1, so selected cells to the
                ' right of the current one extend D2IR too.
                Do While JJ < DataGridView1.ColumnCount - 1
                    JJ = JJ + 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D2IR = DateAdd("d", 1, D2IR)
                    End If
                Loop


                ' ShowDialog blocks until the form closes, so the reload below runs only after the
                ' form has finished.
                SPHERA_RisInaRoom.ShowDialog()

                ' Rebuilds the grid for the current view, with a filter text built as "NumeroHotel
                ' = " followed by HotelRif.
                CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)


            ' Same steps as the reservation branch above, with TipoIR set to "I" instead of "R".
            Case TM("Inserisci inagibilità")

                TipoIR = "I"
                CameraIR = DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim

                D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                JJ = DataGridView1.CurrentCell.ColumnIndex
                Do While JJ > start_col_calen
                    JJ = JJ - 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D1IR = DateAdd("d", -1, D1IR)
                    End If
                Loop
                D2IR = D1IR
                JJ = JJ - 1
                Do While JJ < DataGridView1.ColumnCount - 1
                    JJ = JJ + 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D2IR = DateAdd("d", 1, D2IR)
                    End If
                Loop


                SPHERA_RisInaRoom.ShowDialog()

                CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)

            Case TM("Prenotazione veloce")

                ' Hands the work to the Label18_Click handler with Me as sender and no event
                ' arguments; no range or room is computed here.
                Label18_Click(Me, Nothing)

            Case TM("Nuova prenotazione")

                ' A new booking needs the range but not CameraIR. The room is written straight
                ' into the file below instead.
                D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                JJ = DataGridView1.CurrentCell.ColumnIndex
                Do While JJ > start_col_calen
                    JJ = JJ - 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D1IR = DateAdd("d", -1, D1IR)
                    End If
                Loop
                D2IR = D1IR
                JJ = JJ - 1
                Do While JJ < DataGridView1.ColumnCount - 1
                    JJ = JJ + 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D2IR = DateAdd("d", 1, D2IR)
                    End If
                Loop

                ' FreeFile returns a file number not in use, so the FileOpen below doesn't clash
                ' with another open file.
                NF = FreeFile()


                ' OpenMode.Output creates or overwrites the file, so each request replaces the
                ' previous one. The path is relative, so the file lands in the current directory,
                ' and its name carries the value of the PCLocal environment variable.
                FileOpen(NF, "Preno_ins" & Environ("PCLocal") & ".txt", OpenMode.Output)

                ' The file gets four lines in this order: the TabBooking value at the current
                ' cell, the room, D1IR and D2IR. Print adds no line end itself, hence the vbCrLf
                ' on each.
                Print(NF, TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex) & vbCrLf)
                Print(NF, DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim & vbCrLf)
                Print(NF, D1IR & vbCrLf)
                Print(NF, D2IR & vbCrLf)
                ' The file is closed before Shell so that its content is fully written when the
                ' other program starts.
                FileClose(NF)

                ' Shell starts HCoreManager.exe and returns without waiting. That is why this
                ' branch doesn't reload the grid: a change made there shows only after a later
                ' reload.
                Shell("HCoreManager.exe", AppWinStyle.NormalFocus)


            ' Transfer of one guest: the range is built first, then CameraIR, both before
            ' SPHERA_TrasfOspite opens, and the grid is reloaded after it closes.
            Case TM("Trasferisci singolo Ospite")

                D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                JJ = DataGridView1.CurrentCell.ColumnIndex
                Do While JJ > start_col_calen
                    JJ = JJ - 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D1IR = DateAdd("d", -1, D1IR)
                    End If
                Loop
                D2IR = D1IR
                JJ = JJ - 1
                Do While JJ < DataGridView1.ColumnCount - 1
                    JJ = JJ + 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D2IR = DateAdd("d", 1, D2IR)
                    End If
                Loop

                CameraIR = DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim

                SPHERA_TrasfOspite.ShowDialog()

                CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)


            Case TM("Modifica")

                ' The action depends on the type code at the current cell; codes other than O, C,
                ' P, T, Y and X do nothing.
                Select Case TabBookingT(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex)

                    ' Code "O" writes the Checkin_ins file with "0" as its first line in place of
                    ' the TabBooking value. The Check-in branch further down uses the same file
                    ' name.
                    Case "O"

                        D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                        JJ = DataGridView1.CurrentCell.ColumnIndex
                        Do While JJ > start_col_calen
                            JJ = JJ - 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D1IR = DateAdd("d", -1, D1IR)
                            End If
                        Loop
                        D2IR = D1IR
                        JJ = JJ - 1
                        Do While JJ < DataGridView1.ColumnCount - 1
                            JJ = JJ + 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D2IR = DateAdd("d", 1, D2IR)
                            End If
                        Loop

                        NF = FreeFile()

                        FileOpen(NF, "Checkin_ins" & Environ("PCLocal") & ".txt", OpenMode.Output)

                        Print(NF, "0" & vbCrLf)
                        Print(NF, DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim & vbCrLf)
                        Print(NF, D1IR & vbCrLf)
                        Print(NF, D2IR & vbCrLf)
                        FileClose(NF)
                        Shell("HCoreManager.exe", AppWinStyle.NormalFocus)

                    ' Codes C, P and T share one path and write the Preno_pass file in the same
                    ' four-line layout as a new booking.
                    Case "C", "P", "T"

                        D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                        JJ = DataGridView1.CurrentCell.ColumnIndex
                        Do While JJ > start_col_calen
                            JJ = JJ - 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D1IR = DateAdd("d", -1, D1IR)
                            End If
                        Loop
                        D2IR = D1IR
                        JJ = JJ - 1
                        Do While JJ < DataGridView1.ColumnCount - 1
                            JJ = JJ + 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D2IR = DateAdd("d", 1, D2IR)
                            End If
                        Loop

                        NF = FreeFile()

                        FileOpen(NF, "Preno_pass" & Environ("PCLocal") & ".txt", OpenMode.Output)

                        Print(NF, TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex) & vbCrLf)
                        Print(NF, DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim & vbCrLf)
                        Print(NF, D1IR & vbCrLf)
                        Print(NF, D2IR & vbCrLf)
                        FileClose(NF)
                        Shell("HCoreManager.exe", AppWinStyle.NormalFocus)

                    ' Code "Y" repeats the reservation steps, so editing reopens SPHERA_RisInaRoom
                    ' with TipoIR "R".
                    Case "Y"

                        TipoIR = "R"
                        CameraIR = DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim
                        D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                        JJ = DataGridView1.CurrentCell.ColumnIndex
                        Do While JJ > start_col_calen
                            JJ = JJ - 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D1IR = DateAdd("d", -1, D1IR)
                            End If
                        Loop
                        D2IR = D1IR
                        JJ = JJ - 1
                        Do While JJ < DataGridView1.ColumnCount - 1
                            JJ = JJ + 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D2IR = DateAdd("d", 1, D2IR)
                            End If
                        Loop

                        SPHERA_RisInaRoom.ShowDialog()
                        CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)

                    ' Code "X" repeats the out-of-order steps with TipoIR "I".
                    Case "X"

                        TipoIR = "I"
                        CameraIR = DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim
                        D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                        JJ = DataGridView1.CurrentCell.ColumnIndex
                        Do While JJ > start_col_calen
                            JJ = JJ - 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D1IR = DateAdd("d", -1, D1IR)
                            End If
                        Loop
                        D2IR = D1IR
                        JJ = JJ - 1
                        Do While JJ < DataGridView1.ColumnCount - 1
                            JJ = JJ + 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D2IR = DateAdd("d", 1, D2IR)
                            End If
                        Loop

                        SPHERA_RisInaRoom.ShowDialog()
                        CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)

                End Select

            Case TM("Annulla")

                ' A value of 1 in Utente_blocco_c blocks every kind of cancellation before any
                ' prompt; any other value goes on.
                If Utente_blocco_c = 1 Then
                    MsgBox(TM("Utente non autorizzato!"), vbExclamation, TM("Cancella"))
                    Exit Sub
                End If

                ' Only codes C, P, T, Y and X are handled; a cell with any other code falls
                ' through with nothing done.
                Select Case TabBookingT(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex)

                    Case "C", "P", "T"

                        ' The question is both spoken and shown. vbDefaultButton2 makes No the
                        ' default button, and No leaves at once with nothing changed.
                        Synt.SpeakAsync(TM("Confermi la cancellazione della prenotazione?"))
                        Risposta = MsgBox(TM("Confermi la cancellazione della prenotazione?"), vbYesNo + vbQuestion + vbDefaultButton2, TM("Eliminazione dato"))
                        If Risposta = vbNo Then Exit Sub

                        ' The range is built only after the user confirms, so a refusal leaves
                        ' D1IR and D2IR as they were.
                        D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                        JJ = DataGridView1.CurrentCell.ColumnIndex
                        Do While JJ > start_col_calen
                            JJ = JJ - 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D1IR = DateAdd("d", -1, D1IR)
                            End If
                        Loop
                        D2IR = D1IR
                        JJ = JJ - 1
                        Do While JJ < DataGridView1.ColumnCount - 1
                            JJ = JJ + 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D2IR = DateAdd("d", 1, D2IR)
                            End If
                        Loop

                        NF = FreeFile()

                        ' Booking cancellations change no data here: the request goes to
                        ' HCoreManager.exe through the Preno_canc file.
                        FileOpen(NF, "Preno_canc" & Environ("PCLocal") & ".txt", OpenMode.Output)

                        Print(NF, TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex) & vbCrLf)
                        Print(NF, DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim & vbCrLf)
                        Print(NF, D1IR & vbCrLf)
                        Print(NF, D2IR & vbCrLf)
                        FileClose(NF)
                        Shell("HCoreManager.exe", AppWinStyle.NormalFocus)

                    ' Reservations, unlike bookings, are deleted in this handler itself, straight
                    ' from the database.
                    Case "Y"

                        Synt.SpeakAsync(TM("Confermi la cancellazione della riserva?"))
                        Risposta = MsgBox(TM("Confermi la cancellazione della riserva?"), vbYesNo + vbQuestion + vbDefaultButton2, TM("Eliminazione dato"))
                        If Risposta = vbNo Then Exit Sub

                        TipoIR = "R"
                        CameraIR = DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim
                        D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                        JJ = DataGridView1.CurrentCell.ColumnIndex
                        Do While JJ > start_col_calen
                            JJ = JJ - 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D1IR = DateAdd("d", -1, D1IR)
                            End If
                        Loop
                        D2IR = D1IR
                        JJ = JJ - 1
                        Do While JJ < DataGridView1.ColumnCount - 1
                            JJ = JJ + 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D2IR = DateAdd("d", 1, D2IR)
                            End If
                        Loop

                        ' Mid takes characters 7–10, 4–5 and 1–2 of the date's text, so a
                        ' ten-character text in dd/mm/yyyy order becomes yyyymmdd. This relies on
                        ' the date text having exactly that layout.
                        D1IR = Mid(D1IR, 7, 4) & Mid(D1IR, 4, 2) & Mid(D1IR, 1, 2)
                        D2IR = Mid(D2IR, 7, 4) & Mid(D2IR, 4, 2) & Mid(D2IR, 1, 2)

                        ' Reservations live in Generico1.mdb in the folder named by the SHDATI
                        ' environment variable. The folder is joined without a separator, so the
                        ' variable must end with one.
                        db2 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Generico1.mdb")
                        ' A dynaset is opened so that rows can be deleted. Apostrophes in the room
                        ' are doubled so they don't end the quoted text in the SQL.
                        rs = db2.OpenRecordset("Select * from Camere_Riserva Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(CameraIR, "'", "''") & "' Order by DataInizio;", RecordsetTypeEnum.dbOpenDynaset)
                        ' FindFirst repeats the hotel and room conditions and adds DataInizio,
                        ' compared as quoted text in yyyymmdd form. So only a reservation that
                        ' starts on the first selected day matches, and only the first such row.
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(CameraIR, "'", "''") & "' and DataInizio = '" & D1IR & "'")
                        ' When no row starts on D1IR nothing is deleted, yet the availability
                        ' update and the reload below still run with this range.
                        If rs.NoMatch = False Then
                            rs.Delete()
                        End If
                        ' Closing the database ends the session before the availability update
                        ' opens its own data.
                        db2.Close()

                        ' Passes the yyyymmdd range, a single space and zeros to AggDispoMonR,
                        ' together with the room and hotel.
                        AggDispoMonR(CameraIR, D1IR, D2IR, " ", 0, HotelRif, 0)

                        CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)

                    ' Out-of-order cancellations follow the reservation path, but use Generico.mdb
                    ' and the Camere_Inagibili table.
                    Case "X"

                        Synt.SpeakAsync(TM("Confermi la cancellazione della camera inagibile?"))
                        Risposta = MsgBox(TM("Confermi la cancellazione della camera inagibile?"), vbYesNo + vbQuestion + vbDefaultButton2, TM("Eliminazione dato"))
                        If Risposta = vbNo Then Exit Sub

                        TipoIR = "I"
                        CameraIR = DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim
                        D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                        JJ = DataGridView1.CurrentCell.ColumnIndex
                        Do While JJ > start_col_calen
                            JJ = JJ - 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D1IR = DateAdd("d", -1, D1IR)
                            End If
                        Loop
                        D2IR = D1IR
                        JJ = JJ - 1
                        Do While JJ < DataGridView1.ColumnCount - 1
                            JJ = JJ + 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D2IR = DateAdd("d", 1, D2IR)
                            End If
                        Loop

                        D1IR = Mid(D1IR, 7, 4) & Mid(D1IR, 4, 2) & Mid(D1IR, 1, 2)
                        D2IR = Mid(D2IR, 7, 4) & Mid(D2IR, 4, 2) & Mid(D2IR, 1, 2)

                        db2 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Generico.mdb")
                        rs = db2.OpenRecordset("Select * from Camere_Inagibili Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(CameraIR, "'", "''") & "' Order by DataInizio;", RecordsetTypeEnum.dbOpenDynaset)
                        ' The match rule is the same as for reservations: same hotel, same room
                        ' and a DataInizio equal to the first selected day.
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(CameraIR, "'", "''") & "' and DataInizio = '" & D1IR & "'")
                        If rs.NoMatch = False Then
                            rs.Delete()
                        End If
                        db2.Close()

                        ' Out-of-order rooms take two updates, AggDispoMonI and
                        ' AggiornamentoDisponibilitàI, both with the same yyyymmdd range and a
                        ' zero.
                        AggDispoMonI(CameraIR, D1IR, D2IR, 0, HotelRif)

                        AggiornamentoDisponibilitàI(CameraIR, D1IR, D2IR, 0, HotelRif)

                        CaricaBooking(TipoBook, OrdineBook, DataRif, "NumeroHotel = " & HotelRif)

                End Select

            Case TM("Sposta")

                ' Dir returns an empty string when the file is missing. The old Book .pss file is
                ' removed first so no earlier pending move survives, even when row 0 below leads
                ' to no new file.
                If Dir("Book" & Environ("PCLocal") & ".pss") <> "" Then
                    Kill("Book" & Environ("PCLocal") & ".pss")
                End If

                D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                JJ = DataGridView1.CurrentCell.ColumnIndex
                Do While JJ > start_col_calen
                    JJ = JJ - 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D1IR = DateAdd("d", -1, D1IR)
                    End If
                Loop
                D2IR = D1IR
                JJ = JJ - 1
                Do While JJ < DataGridView1.ColumnCount - 1
                    JJ = JJ + 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D2IR = DateAdd("d", 1, D2IR)
                    End If
                Loop

                ' Row 0 is skipped. No file is written and FlagSposta is left as it was.
                If DataGridView1.CurrentCell.RowIndex > 0 Then

                    NF = FreeFile()

                    ' The .pss file holds one comma-separated line, with a comma after every field
                    ' including the last, then CRLF.
                    FileOpen(NF, "Book" & Environ("PCLocal") & ".pss", OpenMode.Output)


                    Print(NF, TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex) & ",")
                    ' The second field collapses C, P and T into "P", and writes "O" for O. Any
                    ' other code writes no field, so that line has one field fewer.
                    Select Case TabBookingT(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex)
                        Case "C", "P", "T"
                            Print(NF, "P" & ",")
                        Case "O"
                            Print(NF, "O" & ",")
                    End Select
                    Print(NF, DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim & ",")
                    Print(NF, D1IR & ",")
                    Print(NF, D2IR & "," & vbCrLf)
                    FileClose(NF)
                    ' FlagSposta is set only after the file is closed, so whatever reads the flag
                    ' finds the file complete.
                    FlagSposta = True
                End If


            ' Swap uses the same Book .pss file and layout as move, so either one replaces the
            ' other's pending data. Neither branch clears the other's flag.
            Case TM("Inverti")
                If Dir("Book" & Environ("PCLocal") & ".pss") <> "" Then
                    Kill("Book" & Environ("PCLocal") & ".pss")
                End If

                D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                JJ = DataGridView1.CurrentCell.ColumnIndex
                Do While JJ > start_col_calen
                    JJ = JJ - 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D1IR = DateAdd("d", -1, D1IR)
                    End If
                Loop
                D2IR = D1IR
                JJ = JJ - 1
                Do While JJ < DataGridView1.ColumnCount - 1
                    JJ = JJ + 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D2IR = DateAdd("d", 1, D2IR)
                    End If
                Loop

                If DataGridView1.CurrentCell.RowIndex > 0 Then
                    NF = FreeFile()

                    FileOpen(NF, "Book" & Environ("PCLocal") & ".pss", OpenMode.Output)

                    Print(NF, TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex) & ",")

                    Select Case TabBookingT(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex)
                        Case "C", "P", "T"
                            Print(NF, "P" & ",")
                        Case "O"
                            Print(NF, "O" & ",")
                    End Select

                    Print(NF, DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim & ",")
                    Print(NF, D1IR & ",")
                    Print(NF, D2IR & "," & vbCrLf)
                    FileClose(NF)
                    ' FlagInverti, like FlagSposta, is raised only when a row other than 0 was
                    ' written.
                    FlagInverti = True
                End If

            ' Both check-in labels take the same path; unlike Modifica on an "O" cell, the first
            ' line here is the TabBooking value.
            Case TM("Check-in"), TM("Check-in completo")
                D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                JJ = DataGridView1.CurrentCell.ColumnIndex
                Do While JJ > start_col_calen
                    JJ = JJ - 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D1IR = DateAdd("d", -1, D1IR)
                    End If
                Loop
                D2IR = D1IR
                JJ = JJ - 1
                Do While JJ < DataGridView1.ColumnCount - 1
                    JJ = JJ + 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D2IR = DateAdd("d", 1, D2IR)
                    End If
                Loop

                NF = FreeFile()

                FileOpen(NF, "Checkin_ins" & Environ("PCLocal") & ".txt", OpenMode.Output)


                Print(NF, TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex) & vbCrLf)
                Print(NF, DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim & vbCrLf)
                Print(NF, D1IR & vbCrLf)
                Print(NF, D2IR & vbCrLf)
                FileClose(NF)
                Shell("HCoreManager.exe", AppWinStyle.NormalFocus)


            Case TM("Pre Check-in")

                ' Pre check-in accepts only codes C and P. A T cell or any other code gets the
                ' message in the Else.
                If TabBookingT(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex) = "C" Or TabBookingT(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex) = "P" Then

                    D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                    JJ = DataGridView1.CurrentCell.ColumnIndex
                    Do While JJ > start_col_calen
                        JJ = JJ - 1
                        If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                            D1IR = DateAdd("d", -1, D1IR)
                        End If
                    Loop
                    D2IR = D1IR
                    JJ = JJ - 1
                    Do While JJ < DataGridView1.ColumnCount - 1
                        JJ = JJ + 1
                        If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                            D2IR = DateAdd("d", 1, D2IR)
                        End If
                    Loop

                    ' Val takes the leading number of the TabBooking text (0 if there is none). A
                    ' nonzero result with last argument 2 sends the flow to the "already done"
                    ' path.
                    NPaxCV = CercaPaxCamPreno(Val(TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex)), DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim, D1IR, 2)

                    If NPaxCV = 0 Then
                        ' With 2 giving zero, the call is repeated with last argument 1. Only a
                        ' count above zero leads to CheckInVeloce; if both calls return zero,
                        ' nothing happens and no message is shown.
                        NPaxCV = CercaPaxCamPreno(Val(TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex)), DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim, D1IR, 1)

                        If NPaxCV > 0 Then
                            ' CheckInVeloce gets the booking number, the room, the count found by
                            ' CercaPaxCamPreno and the selected range.
                            CheckInVeloce(Val(TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex)), DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim, NPaxCV, D1IR, D2IR)
                            Synt.SpeakAsync(TM("Pre check-in effettuato!"))
                            MsgBox(TM("Pre check-in effettuato!"), vbOKOnly, TM("Pre check-in"))
                        End If

                    Else
                        ' After the warning the handler doesn't stop: it goes on to open the full
                        ' check-in in HCoreManager.exe for the same cell.
                        Synt.SpeakAsync(TM("Pre check-in già fatto sulla camera selezionata!"))
                        MsgBox(TM("Pre check-in già fatto sulla camera selezionata!"), vbCritical, TM("Pre check-in"))

                        ' The range is built again before the Checkin_ins file is written, in the
                        ' same four-line layout as the Check-in branch.
                        D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                        JJ = DataGridView1.CurrentCell.ColumnIndex
                        Do While JJ > start_col_calen
                            JJ = JJ - 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D1IR = DateAdd("d", -1, D1IR)
                            End If
                        Loop
                        D2IR = D1IR
                        JJ = JJ - 1
                        Do While JJ < DataGridView1.ColumnCount - 1
                            JJ = JJ + 1
                            If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                                D2IR = DateAdd("d", 1, D2IR)
                            End If
                        Loop


                        NF = FreeFile()

                        FileOpen(NF, "Checkin_ins" & Environ("PCLocal") & ".txt", OpenMode.Output)

                        Print(NF, TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex) & vbCrLf)
                        Print(NF, DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim & vbCrLf)
                        Print(NF, D1IR & vbCrLf)
                        Print(NF, D2IR & vbCrLf)
                        FileClose(NF)
                        Shell("HCoreManager.exe", AppWinStyle.NormalFocus)
                    End If

                Else
                    ' Reached for any type code other than C or P; nothing is written or started.
                    Synt.SpeakAsync(TM("Pre check-in non utilizzabile sul dato selezionato!"))
                    MsgBox(TM("Pre check-in non utilizzabile sul dato selezionato!"), vbOKOnly + vbCritical, TM("Pre check-in"))
                End If

            Case TM("Check-in veloce")
                D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                JJ = DataGridView1.CurrentCell.ColumnIndex
                Do While JJ > start_col_calen
                    JJ = JJ - 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D1IR = DateAdd("d", -1, D1IR)
                    End If
                Loop
                D2IR = D1IR
                JJ = JJ - 1
                Do While JJ < DataGridView1.ColumnCount - 1
                    JJ = JJ + 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D2IR = DateAdd("d", 1, D2IR)
                    End If
                Loop

                ' NPaxCV is preset to 1 before the NPax form opens and is read again after it
                ' closes.
                NPaxCV = 1

                NPax.ShowDialog()

                ' CheckInVeloce runs only if NPaxCV is still above zero once the form is closed;
                ' zero or less skips the check-in.
                If NPaxCV > 0 Then
                    CheckInVeloce(Val(TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex)), DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim, NPaxCV, D1IR, D2IR)
                End If


            ' Opening the account writes the same four lines as a new booking, to the Conto_ins
            ' file, then starts HCoreManager.exe.
            Case TM("Accedi al conto")

                D1IR = DateAdd("d", DataGridView1.CurrentCell.ColumnIndex - start_col_calen - 1, DataRif)
                JJ = DataGridView1.CurrentCell.ColumnIndex
                Do While JJ > start_col_calen
                    JJ = JJ - 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D1IR = DateAdd("d", -1, D1IR)
                    End If
                Loop
                D2IR = D1IR
                JJ = JJ - 1
                Do While JJ < DataGridView1.ColumnCount - 1
                    JJ = JJ + 1
                    If DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(JJ).Selected = True Then
                        D2IR = DateAdd("d", 1, D2IR)
                    End If
                Loop


                NF = FreeFile()

                FileOpen(NF, "Conto_ins" & Environ("PCLocal") & ".txt", OpenMode.Output)

                Print(NF, TabBooking(DataGridView1.CurrentCell.RowIndex, DataGridView1.CurrentCell.ColumnIndex) & vbCrLf)
                Print(NF, DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(0).Value.ToString.Trim & vbCrLf)
                Print(NF, D1IR & vbCrLf)
                Print(NF, D2IR & vbCrLf)
                FileClose(NF)
                Shell("HCoreManager.exe", AppWinStyle.NormalFocus)

        End Select

        ' Hides the list again; this is reached only by branches that didn't leave through Exit
        ' Sub.
        ListBox2.Visible = False

    End Sub

End Class
