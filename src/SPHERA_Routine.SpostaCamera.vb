' Moves a guest stay or a booking from one room to another, using a request read from a
' per-workstation file rather than from the caller. The first comma-separated line of
' "Book<PCLocal>.pss" supplies a number, a movement type, the current room and two dates; the file
' is deleted straight after reading. Movement type "O" with a different target room takes the
' first path: bed, block and preference checks, a CtrlDispo3 availability test, then rewriting the
' room of each guest still in the old room and of that guest's linked rows, bracketed by
' AggDispoMonO calls. Every other case takes the booking path: the same checks plus a room-type
' prompt, a CtrlDispo1 test, then rewriting the room in the booking tables, bracketed by
' AggDispoMon calls. Both paths end with an optional AggiornaTebaide call chosen by VerificaTCam
' and a call to AggiornaCambioCamera.
Partial Module SPHERA_Routine


    ''' <summary>
    ''' NuovaCamera is ByVal, so the reverts to Rifer below only change the local copy. Every prompt
    ''' answered No, except the room-type one, sets NuovaCamera back to Rifer. That makes the final
    ''' "NuovaCamera &lt;&gt; Rifer" test false, so no table is written.
    ''' </summary>
    Sub SpostaCamera(ByVal NuovaCamera As String)


        ' Holds the first field as raw text. The booking path also pastes it unconverted into the
        ' SQL and FindFirst criteria for Camere_Prenotazione and Scheda_Prenotazione.
        Dim Numero As String = ""
        Dim NumC As Integer
        Dim NumP As Long

        Dim Risp As Integer

        ' Passed to CameraFissa and then shown in the preference prompt as the room number.
        Dim CameraPref As String = ""
        Dim PD As Integer
        ' Set to "*CMC*" only when the user accepts a room of a different type. When empty, the
        ' booking path strips an existing marker from the booking comment.
        Dim Messaggio As String = ""


        Dim Riga As String
        Dim Rifer As String
        Dim TipoMov As String

        Dim d1 As String
        Dim d2 As String

        ' Set from the NumeriCamere row of the new room and later copied into
        ' ListaClienti_Prenotazione. It stays empty if the Camere_Prenotazione row for the arrival
        ' date is not found.
        Dim TCamOr As String = ""


        ' A blank or all-space room code is rejected before the request file is touched, so the
        ' file stays for a later call.
        If NuovaCamera.Trim = "" Then
            MsgBox(TM("Selezionare una camera valida!"), vbCritical, TM("Sposta Camera"))
            Exit Sub
        End If

        ' The file name is built from the PCLocal environment variable, giving each workstation
        ' its own request file. If the file is absent, the sub returns without any message.
        If Dir("Book" & Environ("PCLocal") & ".pss") <> "" Then

            ' Uses the fixed file number 215 instead of FreeFile. It is closed at the end of
            ' reading or in the empty-file branch before being reused for the CKI and CKO files.
            FileOpen(215, "Book" & Environ("PCLocal") & ".pss", OpenMode.Input)
            If EOF(215) = False Then
                Riga = LineInput(215)
                ' Each field is collected one character at a time with 1-based Mid up to the next
                ' comma, and NumC + 1 then skips that comma. For a line "1234,O,105,<d1>,<d2>,"
                ' this gives Numero "1234", TipoMov "O", Rifer "105", and then d1 and d2. Every
                ' field, the last included, must be followed by a comma.
                NumC = 1
                While Mid(Riga, NumC, 1) <> ","
                    Numero = Numero & Mid(Riga, NumC, 1)
                    NumC = NumC + 1
                End While
                If Val(Numero) > 0 Then
                    NumP = Val(Numero)
                End If
                NumC = NumC + 1
                TipoMov = ""
                While Mid(Riga, NumC, 1) <> ","
                    TipoMov = TipoMov & Mid(Riga, NumC, 1)
                    NumC = NumC + 1
                End While
                NumC = NumC + 1
                Rifer = ""
                While Mid(Riga, NumC, 1) <> ","
                    Rifer = Rifer & Mid(Riga, NumC, 1)
                    NumC = NumC + 1
                End While
                NumC = NumC + 1
                d1 = ""
                While Mid(Riga, NumC, 1) <> ","
                    d1 = d1 & Mid(Riga, NumC, 1)
                    NumC = NumC + 1
                End While
                NumC = NumC + 1
                d2 = ""
                While Mid(Riga, NumC, 1) <> ","
                    d2 = d2 & Mid(Riga, NumC, 1)
                    NumC = NumC + 1
                End While

                ' The request file is closed and deleted before any check or prompt, so a move
                ' that is cancelled or reverted still uses up the request.
                FileClose(215)
                Kill("Book" & Environ("PCLocal") & ".pss")

                ' NumP becomes Val(Numero) whatever its sign, and a non-numeric first field gives
                ' 0.
                NumP = Val(Numero)

                ' Only type "O" with a room that actually changes takes this path. Type "O" with
                ' the same room, and any other type, falls to the Else branch.
                If TipoMov = "O" And NuovaCamera <> Rifer Then

                    ' A result of 0 from PostiLetto raises the insufficient-beds prompt.
                    If PostiLetto("O", NuovaCamera, Rifer, NumP) = 0 Then

                        Risp = MsgBox(TM("La camera selezionata non ha posti letto sufficienti.") & vbCrLf & TM("Continuo?"), vbYesNo, TM("Camera Richiesta"))
                        ' On No, setting the target back to Rifer makes the availability check fail,
                        ' so no record is changed, but the later checks and prompts still run.
                        If Risp = vbNo Then
                            NuovaCamera = Rifer
                        End If

                    End If

                    ' The CKS file for the old room receives NuovaCamera as it stands after the
                    ' bed prompt. It is written before the block and preference checks, which may
                    ' still revert the move.
                    PD = FreeFile()

                    FileOpen(PD, "CKS" & Rifer, OpenMode.Output)
                    Print(PD, NuovaCamera & vbCrLf)
                    FileClose(PD)

                    ' CameraFissa1 is tested on the source room. A result of 1 forces the revert
                    ' with only an informational message and offers no choice.
                    If CameraFissa1("O", Rifer, NumP) = 1 Then
                        Risp = MsgBox(TM("La camera è stata bloccata per questo Cliente!"), vbInformation, TM("Camera Bloccata"))
                        NuovaCamera = Rifer
                    End If


                    ' CameraFissa is tested on the target as it stands now. DefaultButton2 makes
                    ' No the default answer, and No reverts the move.
                    If CameraFissa("O", NuovaCamera, NumP, CameraPref) = 1 Then
                        Risp = MsgBox("La preferenza del Cliente è per la camera n." & CameraPref & vbCrLf & "Continuo?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Camera Richiesta")
                        If Risp = vbNo Then
                            NuovaCamera = Rifer
                        End If
                    End If


                    ' Both a result of 1 from CtrlDispo3, which takes the dates as the raw strings
                    ' d1 and d2, and a room that is still different are needed before any table is
                    ' touched.
                    If CtrlDispo3(NuovaCamera, d1, d2, "O", NumP) = 1 And NuovaCamera <> Rifer Then

                        ' Called with 2 before the record changes and again with 1 after the guest
                        ' loop, so the two calls bracket all the edits on this path.
                        AggDispoMonO("O", NumP, 2)

                        Dim DB_Scheda_Cliente As DAO.Database
                        Dim DB_Conto_Cliente As DAO.Database
                        Dim DB_Ditta_Intestataria As DAO.Database
                        Dim DB_Arrangiamento As DAO.Database
                        Dim DB_Argb_Prenotazione As DAO.Database

                        Dim RS_Scheda_Cliente As DAO.Recordset
                        Dim RS_Conto_Cliente As DAO.Recordset
                        Dim RS_Ditta_Intestataria As DAO.Recordset
                        Dim RS_Arrangiamento As DAO.Recordset
                        Dim RS_Argb_Prenotazione As DAO.Recordset

                        ' SHDATI is prepended as is, so it must end with a path separator for
                        ' these file names to resolve.
                        DB_Scheda_Cliente = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
                        DB_Conto_Cliente = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Conto_Cliente.mdb")
                        DB_Ditta_Intestataria = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Ditta_Intestataria.mdb")
                        DB_Arrangiamento = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Arrangiamento.mdb")
                        DB_Argb_Prenotazione = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Argb_Prenotazione.mdb")

                        RS_Scheda_Cliente = DB_Scheda_Cliente.OpenRecordset("Scheda_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        RS_Conto_Cliente = DB_Conto_Cliente.OpenRecordset("Conto_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        RS_Ditta_Intestataria = DB_Ditta_Intestataria.OpenRecordset("Ditta_Intestataria", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        RS_Arrangiamento = DB_Arrangiamento.OpenRecordset("Arrangiamento", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        RS_Argb_Prenotazione = DB_Argb_Prenotazione.OpenRecordset("Argb_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)

                        'Cambio camera dei movimenti Sospesi Arrangiamento

                        RS_Scheda_Cliente.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Rifer & "' and Partito <> 'S'")
                        ' After each guest record is saved with the new room, FindFirst restarts
                        ' from the top. The saved record no longer matches NumeroCamera = Rifer,
                        ' so the loop ends once no guest with Partito <> 'S' remains in the old
                        ' room. Rifer is quoted as text, while HotelRif is pasted unquoted.
                        Do While RS_Scheda_Cliente.NoMatch = False
                            ' The guest record stays in edit mode until its Update after the
                            ' linked tables, so its new room is committed only after those rows
                            ' are rewritten.
                            RS_Scheda_Cliente.Edit()
                            RS_Scheda_Cliente.Fields("NumeroCamera").Value = NuovaCamera

                            If ParamGenerali(1) = "S" Then 'ColloquioPC
                                ' Output mode truncates the file. When several guests are moved,
                                ' the CKI file for the new room keeps only the last guest's
                                ' details.
                                FileOpen(215, "CKI" & NuovaCamera, OpenMode.Output)
                                Print(215, "CHECKIN" & vbCrLf)
                                ' Pads the room to four characters with leading zeros, so "12" is
                                ' written as "0012". The CKO line pads Rifer by its untrimmed
                                ' length instead.
                                Print(215, CreaStringa(4 - Len(Trim(Left(NuovaCamera, 4))), "0") & Trim(NuovaCamera) & vbCrLf)
                                Print(215, RS_Scheda_Cliente.Fields("NomeCliente").Value & vbCrLf)
                                Print(215, " " & vbCrLf)
                                Print(215, RS_Scheda_Cliente.Fields("Nazione").Value & vbCrLf)
                                ' Any Sesso value other than "M" prints "Signora".
                                If RS_Scheda_Cliente.Fields("Sesso").Value = "M" Then
                                    Print(215, "Sig." & vbCrLf)
                                Else
                                    Print(215, "Signora" & vbCrLf)
                                End If
                                Print(215, "A" & vbCrLf)
                                Print(215, "VDE" & vbCrLf)
                                FileClose(215)

                                ' The CKO content depends only on Rifer, so rewriting it for each
                                ' guest leaves the same file.
                                FileOpen(215, "CKO" & Rifer, OpenMode.Output)
                                Print(215, "CHECKOUT?" & vbCrLf)
                                Print(215, CreaStringa(4 - Len(Rifer), "0") & Rifer & vbCrLf)
                                Print(215, "'U'" & vbCrLf)
                                FileClose(215)

                                ' Dir returns an empty string for a missing file, so "> """ tests
                                ' for existence before Kill, which would fail on an absent file.
                                If Dir("MSG" & Rifer) > "" Then
                                    Kill("MSG" & Rifer)
                                End If

                                If Dir("TMSG" & Rifer) > "" Then
                                    Kill("TMSG" & Rifer)
                                End If

                            End If

                            'Riassegnazione Num. Camera Ospiti
                            RS_Argb_Prenotazione.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value)
                            ' These linked-table loops can use FindNext because the criterion, the
                            ' guest's NumeroProgressivo, is not changed by the edit. FindFirst
                            ' would return the same row forever. Every row of that guest takes the
                            ' new room, whatever room it held before.
                            Do While RS_Argb_Prenotazione.NoMatch = False
                                RS_Argb_Prenotazione.Edit()
                                RS_Argb_Prenotazione.Fields("NumeroCamera").Value = NuovaCamera
                                ' The room type is recomputed from the new room for each row.
                                RS_Argb_Prenotazione.Fields("TipoCamera").Value = TipoCamera(NuovaCamera)
                                RS_Argb_Prenotazione.Update()
                                RS_Argb_Prenotazione.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value)
                            Loop

                            'Riassegnazione Num. Camera Conto
                            RS_Conto_Cliente.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value)

                            ' As with Argb_Prenotazione, all of the guest's rows are rewritten
                            ' regardless of their current room.
                            Do While RS_Conto_Cliente.NoMatch = False
                                RS_Conto_Cliente.Edit()
                                RS_Conto_Cliente.Fields("NumeroCamera").Value = NuovaCamera
                                RS_Conto_Cliente.Update()
                                RS_Conto_Cliente.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value)
                            Loop


                            'Riassegnazione Num. Camera Ditta_Intestataria
                            RS_Ditta_Intestataria.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value)

                            ' Same pattern for the company billing rows of the guest.
                            Do While RS_Ditta_Intestataria.NoMatch = False
                                RS_Ditta_Intestataria.Edit()
                                RS_Ditta_Intestataria.Fields("NumeroCamera").Value = NuovaCamera
                                RS_Ditta_Intestataria.Update()
                                RS_Ditta_Intestataria.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value)
                            Loop


                            'Riassegnazione Num. Camera Arrangiamento
                            RS_Arrangiamento.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value)
                            ' Same pattern for the guest's Arrangiamento rows.
                            Do While RS_Arrangiamento.NoMatch = False
                                RS_Arrangiamento.Edit()
                                RS_Arrangiamento.Fields("NumeroCamera").Value = NuovaCamera
                                RS_Arrangiamento.Update()
                                RS_Arrangiamento.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value)
                            Loop

                            ' Commits the guest record last, then searches again from the top for
                            ' the next guest still in the old room.
                            RS_Scheda_Cliente.Update()
                            RS_Scheda_Cliente.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Rifer & "' and Partito <> 'S'")
                        Loop

                        ' Closing call of the pair opened before the edits, with 1 instead of 2.
                        AggDispoMonO("O", NumP, 1)


                        'Aggiornamento TEBAIDE
                        If ParamGenerali(3) = "S" Then
                            ' Only the codes "CC", "AC" and "CA" lead to a Mod, Add or Canc
                            ' update. Any other result from VerificaTCam skips it.
                            Select Case VerificaTCam(Rifer, NuovaCamera)
                                Case "CC"
                                    AggiornaTebaide(NumP, "O", "Mod")
                                Case "AC"
                                    AggiornaTebaide(NumP, "O", "Add")
                                Case "CA"
                                    AggiornaTebaide(NumP, "O", "Canc")
                            End Select

                        End If

                        ' Receives both rooms and the raw date strings once all tables have been
                        ' rewritten.
                        AggiornaCambioCamera(Rifer, NuovaCamera, d1, d2)

                        DB_Conto_Cliente.Close()
                        DB_Ditta_Intestataria.Close()
                        DB_Arrangiamento.Close()

                        DB_Scheda_Cliente.Close()
                        DB_Argb_Prenotazione.Close()

                    End If

                Else

                    ' Reached for any movement type other than "O", and also for type "O" when the
                    ' room is unchanged, where the final "NuovaCamera <> Rifer" test then blocks
                    ' all writes.
                    Dim TipoNuovaC As String
                    Dim DB_Camere_Prenotazione As DAO.Database
                    Dim RS_Camere_Prenotazione As DAO.Recordset
                    Dim DB_NumeriCamere As DAO.Database
                    Dim RS_NumeriCamere As DAO.Recordset

                    Messaggio = ""
                    ' A non-empty result from TipoNuovaCamera raises the type-mismatch prompt.
                    ' Answering No here leaves the sub at once, with the request file already
                    ' deleted.
                    TipoNuovaC = TipoNuovaCamera(Rifer, NuovaCamera)

                    If TipoNuovaC <> "" Then
                        Risp = MsgBox(TM("La camera selezionata non è dello stesso tipo di quella originaria.") & vbCrLf & TM("Continuo?"), vbYesNo, TM("Camera Richiesta"))
                        If Risp = vbNo Then
                            Exit Sub
                        Else
                            ' Remembers that a different room type was accepted, so the marker is
                            ' written into the booking comment further down.
                            Messaggio = "*CMC*"
                        End If
                    End If


                    If PostiLetto("P", NuovaCamera, Rifer, NumP) = 0 Then

                        Risp = MsgBox(TM("La camera selezionata non ha posti letto sufficienti.") & vbCrLf & TM("Continuo?"), vbYesNo, TM("Camera Richiesta"))
                        If Risp = vbNo Then
                            NuovaCamera = Rifer
                        End If

                    End If

                    ' Same forced revert as on the first path, driven by the source room and shown
                    ' as a critical message.
                    If CameraFissa1("P", Rifer, NumP) = 1 Then
                        Risp = MsgBox(TM("La camera è stata bloccata per questo Cliente!"), vbCritical, TM("Camera Bloccata"))
                        NuovaCamera = Rifer
                    End If


                    ' A preference hit on the target lets the user revert. Unlike the first path,
                    ' No is not the default button here.
                    If CameraFissa("P", NuovaCamera, NumP, CameraPref) = 1 Then
                        Risp = MsgBox(TM("La preferenza del Cliente è per la camera n.") & CameraPref & vbCrLf & TM("Continuo?"), vbYesNo, TM("Camera Richiesta"))
                        If Risp = vbNo Then
                            NuovaCamera = Rifer
                        End If
                    End If

                    ' The dates are split by position: characters 1–2, 4–5 and 7–10 of d1 and d2
                    ' are passed as numbers. Both a result of 1 and a room that is still different
                    ' are required.
                    If CtrlDispo1(NuovaCamera, Val(Mid(d1, 1, 2)), Val(Mid(d1, 4, 2)), Val(Mid(d1, 7, 4)), Val(Mid(d2, 1, 2)), Val(Mid(d2, 4, 2)), Val(Mid(d2, 7, 4)), 0, NumP, "P") = 1 And NuovaCamera <> Rifer Then

                        ' Opens the AggDispoMon bracket with 0. The call with 1 after all booking
                        ' tables have been rewritten closes it.
                        AggDispoMon("P", NumP, 0)

                        DB_Camere_Prenotazione = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
                        RS_Camere_Prenotazione = DB_Camere_Prenotazione.OpenRecordset("Select * From Camere_Prenotazione where NumeroPrenotazione = " & Numero, DAO.RecordsetTypeEnum.dbOpenDynaset)

                        DB_NumeriCamere = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
                        RS_NumeriCamere = DB_NumeriCamere.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

                        ' Only the single room row whose DataArrivo equals characters 7–10, 4–5
                        ' and 1–2 of d1 joined into one eight-digit string is changed here. This
                        ' is not a loop.
                        RS_Camere_Prenotazione.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Numero & " and NumeroCamera = '" & Rifer & "' and DataArrivo = '" & Mid(d1, 7, 4) & Mid(d1, 4, 2) & Mid(d1, 1, 2) & "'")
                        If RS_Camere_Prenotazione.NoMatch = False Then
                            RS_Camere_Prenotazione.Edit()

                            ' The new room's type is read from NumeriCamere, written to the
                            ' booking row and kept in TCamOr for the guest list rows.
                            RS_NumeriCamere.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & NuovaCamera & "'")
                            RS_Camere_Prenotazione.Fields("TipoCamera").Value = RS_NumeriCamere.Fields("TipoCamera").Value
                            TCamOr = RS_NumeriCamere.Fields("TipoCamera").Value
                            RS_Camere_Prenotazione.Fields("NumeroCamera").Value = NuovaCamera
                            ' Stores today as a four-digit year followed by a two-digit month and
                            ' a two-digit day, so month 3, day 7 ends in "0307".
                            RS_Camere_Prenotazione.Fields("DataModifica").Value = Format(Now.Year, "0000") & Format(Now.Month, "00") & Format(Now.Day, "00")
                            RS_Camere_Prenotazione.Update()

                        End If
                        ' Both databases are closed here because the same variables are reopened
                        ' for other files just below.
                        DB_NumeriCamere.Close()
                        DB_Camere_Prenotazione.Close()


                        ' DB_Camere_Prenotazione and RS_Camere_Prenotazione are reused here for
                        ' Scheda_Prenotazione.
                        DB_Camere_Prenotazione = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Prenotazione.mdb")
                        RS_Camere_Prenotazione = DB_Camere_Prenotazione.OpenRecordset("Select * From Scheda_Prenotazione where NumeroPrenotazione = " & Numero, DAO.RecordsetTypeEnum.dbOpenDynaset)

                        RS_Camere_Prenotazione.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Numero)
                        If RS_Camere_Prenotazione.NoMatch = False Then
                            ' With the marker set and not yet present, "*CMC* " is prepended and
                            ' the comment cut to 100 characters, so "late arrival" becomes "*CMC*
                            ' late arrival". Without it, a leading marker is removed together with
                            ' the following character: Right(x, Len(x) - 6) turns "*CMC* late
                            ' arrival" back into "late arrival".
                            If Trim(Messaggio) > "" Then
                                If InStr(RS_Camere_Prenotazione.Fields("Commento").Value, Messaggio) = 0 Then
                                    RS_Camere_Prenotazione.Edit()
                                    RS_Camere_Prenotazione.Fields("Commento").Value = Left(Messaggio & " " & RS_Camere_Prenotazione.Fields("Commento").Value, 100)
                                    RS_Camere_Prenotazione.Update()
                                End If
                            Else
                                If Left(RS_Camere_Prenotazione.Fields("Commento").Value, 5) = "*CMC*" Then
                                    RS_Camere_Prenotazione.Edit()
                                    RS_Camere_Prenotazione.Fields("Commento").Value = Right(RS_Camere_Prenotazione.Fields("Commento").Value, Len(RS_Camere_Prenotazione.Fields("Commento").Value) - 6)
                                    RS_Camere_Prenotazione.Update()
                                End If
                            End If

                        End If
                        DB_Camere_Prenotazione.Close()

                        ' From here RS_Camere_Prenotazione points to ListaClienti_Prenotazione and
                        ' RS_NumeriCamere points to Arrangiamento, despite their names.
                        DB_Camere_Prenotazione = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "ListaClienti_Prenotazione.mdb")
                        RS_Camere_Prenotazione = DB_Camere_Prenotazione.OpenRecordset("ListaClienti_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        DB_NumeriCamere = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Arrangiamento.mdb")
                        RS_NumeriCamere = DB_NumeriCamere.OpenRecordset("Arrangiamento", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        Dim DB_Caparre_Prenotazione As DAO.Database
                        Dim RS_Caparre_Prenotazione As DAO.Recordset
                        DB_Caparre_Prenotazione = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Caparre_Prenotazione.mdb")
                        RS_Caparre_Prenotazione = DB_Caparre_Prenotazione.OpenRecordset("Caparre_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        Dim DB_Argb_Prenotazione As DAO.Database
                        Dim RS_Argb_Prenotazione As DAO.Recordset
                        DB_Argb_Prenotazione = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Argb_Prenotazione.mdb")
                        RS_Argb_Prenotazione = DB_Argb_Prenotazione.OpenRecordset("Argb_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        Dim DB_Conto_Cliente As DAO.Database
                        Dim RS_Conto_Cliente As DAO.Recordset
                        DB_Conto_Cliente = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Conto_Cliente.mdb")
                        RS_Conto_Cliente = DB_Conto_Cliente.OpenRecordset("Conto_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        Dim DB_Scheda_Cliente As DAO.Database
                        Dim RS_Scheda_Cliente As DAO.Recordset
                        DB_Scheda_Cliente = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
                        RS_Scheda_Cliente = DB_Scheda_Cliente.OpenRecordset("Scheda_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        Dim DB_Ditta_Intestataria As DAO.Database
                        Dim RS_Ditta_Intestataria As DAO.Recordset
                        DB_Ditta_Intestataria = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Ditta_Intestataria.mdb")
                        RS_Ditta_Intestataria = DB_Ditta_Intestataria.OpenRecordset("Ditta_Intestataria", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        ' Each booking-level loop restarts FindFirst after every Update. The
                        ' edited row leaves the criterion because its room changes, and the loop
                        ' ends when no row with Rifer remains. These loops match on NumP, not on
                        ' the text Numero.
                        RS_Camere_Prenotazione.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumP & " and NumeroCamera = '" & Rifer & "'")
                        Do While RS_Camere_Prenotazione.NoMatch = False
                            RS_Camere_Prenotazione.Edit()
                            RS_Camere_Prenotazione.Fields("NumeroCamera").Value = NuovaCamera

                            ' Receives the type read from NumeriCamere earlier, or an empty string
                            ' if that lookup was skipped.
                            RS_Camere_Prenotazione.Fields("TipoCamera").Value = TCamOr
                            RS_Camere_Prenotazione.Update()

                            RS_Camere_Prenotazione.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumP & " and NumeroCamera = '" & Rifer & "'")

                        Loop

                        ' Arrangiamento rows keyed by the booking number store the room with a
                        ' leading "*". The prefix is matched and kept, so "*105" becomes "*"
                        ' followed by the new room.
                        RS_NumeriCamere.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & NumP & " and NumeroCamera = '*" & Rifer & "'")
                        Do While RS_NumeriCamere.NoMatch = False
                            RS_NumeriCamere.Edit()
                            RS_NumeriCamere.Fields("NumeroCamera").Value = "*" & NuovaCamera
                            RS_NumeriCamere.Update()

                            RS_NumeriCamere.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & NumP & " and NumeroCamera = '*" & Rifer & "'")

                        Loop

                        'Caparre_Prenotazione
                        RS_Caparre_Prenotazione.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumP & " and NumeroCamera = '" & Rifer & "'")
                        ' Rewrites the room on every deposit row of this booking held in the old
                        ' room.
                        Do While RS_Caparre_Prenotazione.NoMatch = False
                            RS_Caparre_Prenotazione.Edit()
                            RS_Caparre_Prenotazione.Fields("NumeroCamera").Value = NuovaCamera
                            RS_Caparre_Prenotazione.Update()
                            RS_Caparre_Prenotazione.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumP & " and NumeroCamera = '" & Rifer & "'")

                        Loop

                        'Conto_Cliente
                        RS_Conto_Cliente.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & NumP & " and NumeroCamera = '*" & Rifer & "'")
                        ' Booking-level Conto_Cliente rows use the same "*"-prefixed room form as
                        ' Arrangiamento.
                        Do While RS_Conto_Cliente.NoMatch = False
                            RS_Conto_Cliente.Edit()
                            RS_Conto_Cliente.Fields("NumeroCamera").Value = "*" & NuovaCamera
                            RS_Conto_Cliente.Update()
                            RS_Conto_Cliente.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & NumP & " and NumeroCamera = '*" & Rifer & "'")

                        Loop

                        'Scheda_Cliente
                        RS_Scheda_Cliente.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumP & " and NumeroCamera = '" & Rifer & "'")
                        ' For each guest of the booking still in the old room, the guest's own
                        ' rows in Arrangiamento, Conto_Cliente and Ditta_Intestataria are
                        ' rewritten first. These rows hold the plain room without "*", so the
                        ' starred rows handled above are not matched again. The guest record is
                        ' committed after them.
                        Do While RS_Scheda_Cliente.NoMatch = False
                            RS_Scheda_Cliente.Edit()
                            RS_Scheda_Cliente.Fields("NumeroCamera").Value = NuovaCamera

                            ' RS_NumeriCamere is the Arrangiamento recordset here and is keyed by
                            ' the guest's NumeroProgressivo.
                            RS_NumeriCamere.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & Rifer & "'")

                            Do While RS_NumeriCamere.NoMatch = False
                                RS_NumeriCamere.Edit()
                                RS_NumeriCamere.Fields("NumeroCamera").Value = NuovaCamera
                                RS_NumeriCamere.Update()

                                RS_NumeriCamere.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & Rifer & "'")
                            Loop

                            RS_Conto_Cliente.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & Rifer & "'")

                            Do While RS_Conto_Cliente.NoMatch = False
                                RS_Conto_Cliente.Edit()
                                RS_Conto_Cliente.Fields("NumeroCamera").Value = NuovaCamera
                                RS_Conto_Cliente.Update()

                                RS_Conto_Cliente.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & Rifer & "'")
                            Loop

                            RS_Ditta_Intestataria.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & Rifer & "'")

                            Do While RS_Ditta_Intestataria.NoMatch = False
                                RS_Ditta_Intestataria.Edit()
                                RS_Ditta_Intestataria.Fields("NumeroCamera").Value = NuovaCamera
                                RS_Ditta_Intestataria.Update()

                                RS_Ditta_Intestataria.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & RS_Scheda_Cliente.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & Rifer & "'")
                            Loop


                            ' Saves the guest record last, then searches again for the next guest
                            ' of the booking still in Rifer.
                            RS_Scheda_Cliente.Update()
                            RS_Scheda_Cliente.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumP & " and NumeroCamera = '" & Rifer & "'")

                        Loop


                        ' Rewrites the room on each Argb_Prenotazione row of this booking still in
                        ' Rifer, with the type recomputed through TipoCamera.
                        RS_Argb_Prenotazione.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumP & " and NumeroCamera = '" & Rifer & "'")
                        Do While RS_Argb_Prenotazione.NoMatch = False
                            RS_Argb_Prenotazione.Edit()
                            RS_Argb_Prenotazione.Fields("NumeroCamera").Value = NuovaCamera
                            RS_Argb_Prenotazione.Fields("TipoCamera").Value = TipoCamera(NuovaCamera)
                            RS_Argb_Prenotazione.Update()
                            RS_Argb_Prenotazione.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumP & " and NumeroCamera = '" & Rifer & "'")
                        Loop

                        ' These two variables now hold the ListaClienti_Prenotazione and
                        ' Arrangiamento databases opened last.
                        DB_Camere_Prenotazione.Close()
                        DB_NumeriCamere.Close()


                        DB_Caparre_Prenotazione.Close()

                        DB_Conto_Cliente.Close()
                        DB_Scheda_Cliente.Close()

                        DB_Ditta_Intestataria.Close()

                        DB_Argb_Prenotazione.Close()

                        ' Sottoconto_Prenotazione is optional and is updated only when its file
                        ' exists under SHDATI.
                        If Dir(Environ("SHDATI") & "Sottoconto_Prenotazione.mdb") > "" Then

                            Dim RS_Pren_Cli As DAO.Recordset
                            Dim DB_Pren_Cli As DAO.Database

                            DB_Pren_Cli = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Sottoconto_Prenotazione.mdb")
                            RS_Pren_Cli = DB_Pren_Cli.OpenRecordset("Sottoconto_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)

                            RS_Pren_Cli.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumP & " and NumeroCamera = '" & Rifer & "'")
                            Do While RS_Pren_Cli.NoMatch = False
                                RS_Pren_Cli.Edit()
                                RS_Pren_Cli.Fields("NumeroCamera").Value = NuovaCamera
                                RS_Pren_Cli.Update()
                                RS_Pren_Cli.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumP & " and NumeroCamera = '" & Rifer & "'")
                            Loop

                            DB_Pren_Cli.Close()

                        End If

                        ' Closes the bracket opened before the first booking edit.
                        AggDispoMon("P", NumP, 1)

                        'Aggiornamento TEBAIDE
                        If ParamGenerali(3) = "S" Then
                            ' Same code-to-action mapping as on the first path, with the movement
                            ' type "P".
                            Select Case VerificaTCam(Rifer, NuovaCamera)
                                Case "CC"
                                    AggiornaTebaide(NumP, "P", "Mod")


                                Case "AC"
                                    AggiornaTebaide(NumP, "P", "Add")

                                Case "CA"
                                    AggiornaTebaide(NumP, "P", "Canc")
                            End Select
                        End If

                        ' Called only after every booking table has been rewritten, with the
                        ' original date strings.
                        AggiornaCambioCamera(Rifer, NuovaCamera, d1, d2)

                    End If

                End If

            Else

                ' An empty request file is closed but not deleted, so it is still there on the
                ' next call, and nothing is changed.
                FileClose(215)

            End If

        End If

    End Sub

End Module
