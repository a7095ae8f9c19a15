Partial Module SPHERA_Routine


    ''' <summary>
    ''' Swaps the rooms of two selections read from Book&lt;n&gt;.pss. The pair is either two
    ''' in-house stays ("O") or two reservations. Both branches go through the placeholder room 9999
    ''' in three phases. First, the second selection's room moves to 9999. Next, the first
    ''' selection's room moves into the room just emptied. Last, 9999 moves into the first
    ''' selection's room. Every loop finds rows by room number alone, so moving one room straight
    ''' into the other would merge the two groups.
    ''' </summary>
    Public Sub InvertiCamere()


        ' 1-based cursor for Mid$ into the current line held in Salva. Each field loop stops it on
        ' the next comma, and the increment after the loop steps over that comma so the next field
        ' starts clean.
        Dim NumeroVariabili As Integer
        Dim Salva As String

        ' The connections and recordsets are reused. The in-house branch opens one set for all
        ' three of its passes, while the reservation branch closes and reopens db, db1 and the
        ' others in each of its three phases.
        Dim db As DAO.Database
        Dim db1 As DAO.Database
        Dim db2 As DAO.Database
        Dim db3 As DAO.Database
        Dim db4 As DAO.Database
        Dim db5 As DAO.Database
        Dim db6 As DAO.Database

        Dim rs As DAO.Recordset
        Dim rs1 As DAO.Recordset
        Dim rs2 As DAO.Recordset
        Dim rs3 As DAO.Recordset
        Dim rs4 As DAO.Recordset
        Dim rs5 As DAO.Recordset
        Dim rs6 As DAO.Recordset

        Dim db7 As DAO.Database
        Dim db8 As DAO.Database
        Dim db9 As DAO.Database

        Dim rs7 As DAO.Recordset
        Dim rs8 As DAO.Recordset
        Dim rs9 As DAO.Recordset

        ' Org* and DataOrg* hold one Camere_Prenotazione row between its Delete and the AddNew
        ' that re-creates it. The reservation branch fills them three times, once per phase, so
        ' values from an earlier phase are overwritten whenever a row is found.
        Dim OrgPreferenze As String
        Dim OrgAllestimento As String
        Dim OrgTipoCameraOrig As String
        Dim OrgGiorniTariffa As Integer
        Dim OrgNote As String
        Dim OrgTrattamento As String
        Dim OrgOffertaS As String
        ' Room types read from NumeriCamere when a Camere_Prenotazione row is rebuilt. Tipo_Camera
        ' is then written on the first reservation's ListaClienti_Prenotazione rows and
        ' Tipo_Camera2 on the second's, so each must be set before its guest loop runs.
        Dim Tipo_Camera As String = ""
        Dim Tipo_Camera2 As String = ""

        Dim OrgFood As Integer
        Dim OrgBeverage As Integer

        ' Line one of the file fills appoggio (number), appoggio1 (kind), camera (room), AppoData4
        ' and AppoData6 (its two dates). Line two fills AppoData1, appoggio2, AppoData2,
        ' APPO_stringa3 and AppoData3 in the same order for the other selection.
        Dim AppoData1 As String
        Dim AppoData2 As String
        Dim AppoData3 As String
        Dim AppoData4 As String
        Dim OrgCodiceAllotment As Integer
        Dim AppoData6 As String
        Dim APPO_stringa3 As String
        Dim OrgNumeroPersone As Integer
        Dim OrgTipoPrenotazione As String
        Dim OrgOraRegistrazione As String
        Dim DataOrg1 As String
        Dim DataOrg2 As String
        Dim DataOrg3 As String
        Dim OrgPrezzo As Decimal
        Dim OrgDataPartenza As String
        Dim camera As String
        Dim prenotazione As Long
        Dim appoggio As String
        Dim appoggio1 As String
        Dim appoggio2 As String
        ' Starts empty and is shown in the preference prompts after each CameraFissa call. The
        ' same variable serves both rooms, so the second prompt shows whatever the second call
        ' leaves in it.
        Dim CameraPref As String = ""

        ' The name is the one the calendar writes and the Kill below deletes, PCLocal as it is
        ' set. Without the file nothing happens.
        If Dir$("Book" & Environ("PCLocal") & ".pss") <> "" Then
            ' File number 215 is used again later for the CKO and CKI files. This works only
            ' because the handle is closed as soon as both lines have been read.
            FileOpen(215, "Book" & Environ("PCLocal") & ".pss", OpenMode.Input)
            ' An empty file goes to the Else at the bottom. A non-empty one must have two lines,
            ' because the second LineInput follows with no EOF check.
            If Not EOF(215) Then
                Salva = LineInput(215)
                ' Each field is copied character by character until a comma. Every field, the
                ' fifth included, must be followed by a comma, because the scan ends only on ",".
                ' For the line "123,O,105,a,b," the five loops give appoggio "123", appoggio1 "O",
                ' camera "105", AppoData4 "a" and AppoData6 "b".
                NumeroVariabili = 1
                appoggio = ""
                While Mid$(Salva, NumeroVariabili, 1) <> ","
                    appoggio = appoggio & Mid$(Salva, NumeroVariabili, 1)
                    NumeroVariabili = NumeroVariabili + 1
                End While
                ' Val reads leading digits, so "123" gives 123. An empty or non-numeric field
                ' gives 0, which leaves prenotazione unchanged.
                If Val(appoggio) > 0 Then prenotazione = Val(appoggio)
                NumeroVariabili = NumeroVariabili + 1
                appoggio1 = ""
                While Mid$(Salva, NumeroVariabili, 1) <> ","
                    appoggio1 = appoggio1 & Mid$(Salva, NumeroVariabili, 1)
                    NumeroVariabili = NumeroVariabili + 1
                End While
                NumeroVariabili = NumeroVariabili + 1
                ' The room is kept as text exactly as read, spaces included, and that text is what
                ' every NumeroCamera filter below compares against.
                camera = ""
                While Mid$(Salva, NumeroVariabili, 1) <> ","
                    camera = camera & Mid$(Salva, NumeroVariabili, 1)
                    NumeroVariabili = NumeroVariabili + 1
                End While
                NumeroVariabili = NumeroVariabili + 1
                ' Used below as the first selection's arrival in dd/mm/yyyy form: the reservation
                ' branch matches characters 7-10, 4-5 and 1-2 of it against DataArrivo.
                AppoData4 = ""
                While Mid$(Salva, NumeroVariabili, 1) <> ","
                    AppoData4 = AppoData4 & Mid$(Salva, NumeroVariabili, 1)
                    NumeroVariabili = NumeroVariabili + 1
                End While
                NumeroVariabili = NumeroVariabili + 1
                AppoData6 = ""
                While Mid$(Salva, NumeroVariabili, 1) <> ","
                    AppoData6 = AppoData6 & Mid$(Salva, NumeroVariabili, 1)
                    NumeroVariabili = NumeroVariabili + 1
                End While
                ' Second line: the selection that trades rooms with the first, read with the same
                ' five-field layout into its own variables.
                Salva = LineInput(215)
                NumeroVariabili = 1
                AppoData1 = ""
                While Mid$(Salva, NumeroVariabili, 1) <> ","
                    AppoData1 = AppoData1 & Mid$(Salva, NumeroVariabili, 1)
                    NumeroVariabili = NumeroVariabili + 1
                End While
                ' When the second number is positive it replaces the first one in prenotazione, so
                ' the value left there comes from line two whenever that line carries a number.
                If Val(AppoData1) > 0 Then prenotazione = Val(AppoData1)
                NumeroVariabili = NumeroVariabili + 1
                appoggio2 = ""
                While Mid$(Salva, NumeroVariabili, 1) <> ","
                    appoggio2 = appoggio2 & Mid$(Salva, NumeroVariabili, 1)
                    NumeroVariabili = NumeroVariabili + 1
                End While
                NumeroVariabili = NumeroVariabili + 1
                AppoData2 = ""
                While Mid$(Salva, NumeroVariabili, 1) <> ","
                    AppoData2 = AppoData2 & Mid$(Salva, NumeroVariabili, 1)
                    NumeroVariabili = NumeroVariabili + 1
                End While
                NumeroVariabili = NumeroVariabili + 1
                APPO_stringa3 = ""
                While Mid$(Salva, NumeroVariabili, 1) <> ","
                    APPO_stringa3 = APPO_stringa3 & Mid$(Salva, NumeroVariabili, 1)
                    NumeroVariabili = NumeroVariabili + 1
                End While
                NumeroVariabili = NumeroVariabili + 1
                AppoData3 = ""
                While Mid$(Salva, NumeroVariabili, 1) <> ","
                    AppoData3 = AppoData3 & Mid$(Salva, NumeroVariabili, 1)
                    NumeroVariabili = NumeroVariabili + 1
                End While
                ' The file is closed and deleted before any check below. Every outcome, including
                ' the refused mixed pair, therefore leaves no file, and another attempt needs the
                ' file written again.
                FileClose(215)
                Kill("Book" & Environ("PCLocal") & ".pss")
                ' Exactly one side marked "O" is refused. In-house stays and reservations are kept
                ' in different tables below, so a mixed pair cannot be exchanged by either branch.
                If (appoggio1 = "O" And appoggio2 <> "O") Or (appoggio2 = "O" And appoggio1 <> "O") Then
                    MsgBox(TM("L'inversione può essere fatta solo tra due camere di alloggiati o tra due camere prenotate!"), vbCritical, TM("Inverti Camere"))
                    'Errore inversione
                ElseIf appoggio1 = "O" And camera <> AppoData2 Then
                    'Controllo che La Camera inserita in Arrivo non sia stata Bloccata
                    If CameraFissa1("O", camera, Val(appoggio)) = 1 Then
                        ' Only OK is offered. The routine then ends with nothing changed, and the file
                        ' is already gone.
                        IntApp = MsgBox(TM("La camera ") & camera & TM(" è stata bloccata per questo Cliente!"), vbOKOnly, TM("Camera Bloccata"))
                        Exit Sub
                    End If
                    ' The second room is checked with the second selection's number, so each
                    ' room's block is judged for the guest who holds it now.
                    If CameraFissa1("O", AppoData2, Val(AppoData1)) = 1 Then
                        IntApp = MsgBox(TM("La camera ") & AppoData2 & TM(" è stata bloccata per questo Cliente!"), vbOKOnly, TM("Camera Bloccata"))
                        Exit Sub
                    End If

                    ' The operator may override a preference, but not a block checked above.
                    If CameraFissa("O", camera, Val(appoggio), CameraPref) = 1 Then
                        IntApp = MsgBox(TM("La preferenza del Cliente della camera ") & camera & TM(" è per la camera n.") & CameraPref & vbNewLine & TM("Continuo?"), vbYesNo, TM("Camera Richiesta"))
                        If IntApp = vbNo Then Exit Sub
                    End If
                    ' The two prompts are independent. Answering Yes to the first still shows the
                    ' second when the other room also has a preference, and No to either ends the
                    ' routine with nothing changed.
                    If CameraFissa("O", AppoData2, Val(AppoData1), CameraPref) = 1 Then
                        IntApp = MsgBox(TM("La preferenza del Cliente della camera ") & AppoData2 & TM(" è per la camera n.") & CameraPref & vbNewLine & TM("Continuo?"), vbYesNo, TM("Camera Richiesta"))
                        If IntApp = vbNo Then Exit Sub
                    End If
                    ' Each room is tested for the dates of the group that will move into it.
                    ' AppoData2 is tested over the first selection's AppoData4 to AppoData6, and
                    ' camera over the second's APPO_stringa3 to AppoData3, each with the number of
                    ' the selection holding it now. Both calls must return 1. Otherwise the branch
                    ' ends with nothing changed and no message from this routine.
                    If CtrlDispo31(AppoData2, AppoData4, AppoData6, APPO_stringa3, "O", Val(AppoData1)) = 1 And CtrlDispo31(camera, APPO_stringa3, AppoData3, AppoData4, "O", Val(appoggio)) = 1 Then
                        'Aggiorno disponibilità con il controllo in
                        AggDispoMonO("O", Val(appoggio), 0)
                        ' Both selections get the call with 0 before any row moves. Each gets its
                        ' call with 1 only after its guests reach their final room, so the pairs
                        ' bracket the whole exchange.
                        AggDispoMonO("O", Val(AppoData1), 0)
                        ' The five tables are opened once and shared by all three passes of this
                        ' branch. Every search also filters on HotelRif, so rows of other hotels
                        ' are never touched.
                        db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
                        db2 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Conto_Cliente.mdb")
                        db3 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Ditta_Intestataria.mdb")
                        db4 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Arrangiamento.mdb")
                        db6 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Argb_Prenotazione.mdb")
                        rs = db.OpenRecordset("Scheda_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        rs1 = db2.OpenRecordset("Conto_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        rs2 = db3.OpenRecordset("Ditta_Intestataria", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        rs3 = db4.OpenRecordset("Arrangiamento", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        rs6 = db6.OpenRecordset("Argb_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        ' Pass one. Partito <> 'S' leaves departed guests in their room. After
                        ' each Update the edited row no longer matches the old room, so FindFirst
                        ' from the top returns the next guest still in it, and the loop stops when
                        ' none is left.
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & AppoData2 & "' and Partito <> 'S'")
                        While Not rs.NoMatch
                            rs.Edit()
                            ' The number 9999 is stored in a text field that pass three searches
                            ' as '9999'.
                            rs.Fields("NumeroCamera").Value = 9999
                            ' With ParamGenerali(1) = "S", a three-line CKO file is written for
                            ' the room being vacated. Its second line puts CreaStringa(4 -
                            ' Len(room), "0") before the room, a count of 2 for room "12". Output
                            ' mode overwrites the file, so a room with several guests ends with
                            ' one file.
                            If ParamGenerali(1) = "S" Then

                                FileOpen(215, "CKO" & AppoData2, OpenMode.Output)
                                Print(215, "CHECKOUT?" & vbNewLine)
                                Print(215, CreaStringa(4 - Len(AppoData2), "0") & AppoData2 & vbNewLine)
                                Print(215, "'U'" & vbNewLine)
                                FileClose(215)
                                ' Dir$ returns "" for a missing file, so Kill runs only on MSG or
                                ' TMSG files that exist for the vacated room.
                                If Dir$("MSG" & AppoData2) > "" Then
                                    Kill("MSG" & AppoData2)
                                End If
                                If Dir$("TMSG" & AppoData2) > "" Then
                                    Kill("TMSG" & AppoData2)
                                End If
                            End If

                            ' Child rows are found by the guest's NumeroProgressivo in
                            ' CodiceCliente. That filter is unaffected by the room edit, so these
                            ' loops advance with FindNext, unlike the outer loop. The guest row is
                            ' still in edit mode while they run.
                            rs1.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            While Not rs1.NoMatch
                                rs1.Edit()
                                rs1.Fields("NumeroCamera").Value = 9999
                                rs1.Update(1, False)
                                rs1.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            End While

                            rs6.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            'Modifico la camera sull'arrangiamento --
                            While Not rs6.NoMatch
                                rs6.Edit()
                                rs6.Fields("NumeroCamera").Value = 9999
                                rs6.Update(1, False)
                                rs6.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            End While

                            ' Only the first matching Ditta_Intestataria row is changed. It is not
                            ' a loop like the other tables.
                            rs2.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            If Not rs2.NoMatch Then
                                rs2.Edit()
                                rs2.Fields("NumeroCamera").Value = 9999
                                rs2.Update(1, False)
                            End If
                            rs3.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            While Not rs3.NoMatch
                                rs3.Edit()
                                rs3.Fields("NumeroCamera").Value = 9999
                                rs3.Update(1, False)
                                rs3.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            End While
                            ' The guest row is saved only after all its child rows. The search
                            ' then restarts from the top of Scheda_Cliente.
                            rs.Update(1, False)
                            rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & AppoData2 & "' and Partito <> 'S'")
                        End While

                        ' History entry for the second selection's room going to 9999 over the
                        ' second selection's dates.
                        AggiornaCambioCamera(AppoData2, "9999", APPO_stringa3, AppoData3)

                        ' Pass two. Guests of camera move into AppoData2, which pass one left
                        ' without any active guest, so the two groups cannot mix.
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & camera & "' and Partito <> 'S'")
                        While Not rs.NoMatch
                            rs.Edit()
                            rs.Fields("NumeroCamera").Value = AppoData2
                            ' With ParamGenerali(1) = "S", a CKI file for the new room gets the
                            ' name, a blank line, Nazione, "Sig." when Sesso is "M" and "Signora"
                            ' for any other value, then "A" and "VDE". Each guest rewrites it, so
                            ' the last guest's data remains. A CKO file is written for camera,
                            ' which is being emptied.
                            If ParamGenerali(1) = "S" Then
                                FileOpen(215, "CKI" & AppoData2, OpenMode.Output)
                                Print(215, "CHECKIN" & vbNewLine)
                                'MODIFICATO IN DATA 02/02/2000 (lAscio da 1 a 4)
                                Print(215, CreaStringa(4 - Len(Trim(Left(AppoData2, 4))), "0") & Trim(AppoData2) & vbNewLine)
                                Print(215, rs.Fields("NomeCliente").Value & vbNewLine)
                                Print(215, " " & vbNewLine)
                                Print(215, rs.Fields("Nazione").Value & vbNewLine)

                                If rs.Fields("Sesso").Value = "M" Then
                                    Print(215, "Sig." & vbNewLine)
                                Else
                                    Print(215, "Signora" & vbNewLine)
                                End If
                                Print(215, "A" & vbNewLine)
                                Print(215, "VDE" & vbNewLine)

                                FileClose(215)

                                FileOpen(215, "CKO" & camera, OpenMode.Output)
                                Print(215, "CHECKOUT?" & vbNewLine)
                                Print(215, CreaStringa(4 - Len(camera), "0") & camera & vbNewLine)
                                Print(215, "'U'" & vbNewLine)
                                FileClose(215)
                                If Dir$("MSG" & camera) > "" Then
                                    Kill("MSG" & camera)
                                End If
                                If Dir$("TMSG" & camera) > "" Then
                                    Kill("TMSG" & camera)
                                End If
                            End If

                            ' Argb_Prenotazione rows also take the type of the new room through
                            ' TipoCamera(AppoData2). Pass one moved these rows without setting a
                            ' type.
                            rs6.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            While Not rs6.NoMatch
                                rs6.Edit()
                                rs6.Fields("NumeroCamera").Value = AppoData2
                                'Aggiorno il tipo camera come fra un po qui sotto per il tipo originale diverso dal tipo camera
                                rs6.Fields("TipoCamera").Value = TipoCamera(AppoData2)
                                rs6.Update(1, False)
                                rs6.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            End While

                            rs1.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            While Not rs1.NoMatch
                                rs1.Edit()
                                rs1.Fields("NumeroCamera").Value = AppoData2
                                rs1.Update(1, False)
                                rs1.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            End While
                            rs2.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            If Not rs2.NoMatch Then
                                rs2.Edit()
                                rs2.Fields("NumeroCamera").Value = AppoData2
                                rs2.Update(1, False)
                            End If
                            'Modifico la camera sull'arrangiamento
                            rs3.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            While Not rs3.NoMatch
                                rs3.Edit()
                                rs3.Fields("NumeroCamera").Value = AppoData2
                                rs3.Update(1, False)
                                rs3.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            End While
                            rs.Update(1, False)
                            rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & camera & "' and Partito <> 'S'")
                        End While
                        ' The first selection is now in its final room, so its availability call
                        ' with 1 comes here, before pass three.
                        AggDispoMonO("O", Val(appoggio), 1)
                        ' History for the first selection: camera to AppoData2 over its own dates
                        ' AppoData4 to AppoData6.
                        AggiornaCambioCamera(camera, AppoData2, AppoData4, AppoData6)

                        ' Pass three. Every non-departed row in 9999 returns to camera. The filter
                        ' names no guest, so 9999 must hold no in-house rows other than those
                        ' moved in pass one.
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '9999' and Partito <> 'S'")
                        'Ripristino la prima camera
                        While Not rs.NoMatch
                            rs.Edit()
                            rs.Fields("NumeroCamera").Value = camera
                            ' Only a CKI file is written in this pass. 9999 gets no CKO file,
                            ' unlike the rooms emptied in passes one and two.
                            If ParamGenerali(1) = "S" Then
                                FileOpen(215, "CKI" & camera, OpenMode.Output)
                                Print(215, "CHECKIN" & vbNewLine)
                                'modificato in data 02/02/2000
                                Print(215, CreaStringa(4 - Len(Trim(Left(camera, 4))), "0") & Trim(camera) & vbNewLine)
                                Print(215, rs.Fields("NomeCliente").Value & vbNewLine)
                                Print(215, " " & vbNewLine)
                                Print(215, rs.Fields("Nazione").Value & vbNewLine)
                                If rs.Fields("Sesso").Value = "M" Then
                                    Print(215, "Sig." & vbNewLine)
                                Else
                                    Print(215, "Signora" & vbNewLine)
                                End If
                                Print(215, "A" & vbNewLine)
                                Print(215, "VDE" & vbNewLine)
                                FileClose(215)
                            End If

                            'Modifico il tipo camera con la camera di Arrivo

                            rs6.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            While Not rs6.NoMatch
                                rs6.Edit()
                                rs6.Fields("NumeroCamera").Value = camera
                                ' The type is looked up again for camera, so each
                                ' Argb_Prenotazione row ends with the type of the room its guest
                                ' finally occupies.
                                rs6.Fields("TipoCamera").Value = TipoCamera(camera)
                                rs6.Update(1, False)
                                rs6.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            End While

                            ' The same child updates as in pass two, now from 9999 to camera. They
                            ' still advance with FindNext because they are keyed on the guest
                            ' code.
                            rs1.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            While Not rs1.NoMatch
                                rs1.Edit()
                                rs1.Fields("NumeroCamera").Value = camera
                                rs1.Update(1, False)
                                rs1.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            End While
                            rs2.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            If Not rs2.NoMatch Then
                                rs2.Edit()
                                rs2.Fields("NumeroCamera").Value = camera
                                rs2.Update(1, False)
                            End If
                            'Modifico la camera sull'arrangiamento
                            rs3.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            While Not rs3.NoMatch
                                rs3.Edit()
                                rs3.Fields("NumeroCamera").Value = camera
                                rs3.Update(1, False)
                                rs3.FindNext("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs.Fields("NumeroProgressivo").Value)
                            End While
                            rs.Update(1, False)
                            rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '9999' and Partito <> 'S'")
                        End While
                        ' Availability call with 1 for the second selection, after its guests
                        ' reach camera.
                        AggDispoMonO("O", Val(AppoData1), 1)
                        ' History closing the detour: 9999 to camera over APPO_stringa3 to
                        ' AppoData3.
                        AggiornaCambioCamera("9999", camera, APPO_stringa3, AppoData3)
                        ' Only the five databases opened in this branch are closed here.
                        db2.Close()
                        db3.Close()
                        db4.Close()
                        db.Close()
                        db6.Close()
                    End If
                Else
                    ' Reservation branch: the same block and preference checks as for in-house
                    ' stays, with kind "P" and the reservation numbers.
                    If CameraFissa1("P", camera, Val(appoggio)) = 1 Then
                        IntApp = MsgBox(TM("La camera ") & camera & TM(" è stata bloccata per questo Cliente!"), vbOKOnly, TM("Camera Bloccata"))
                        Exit Sub
                    End If
                    If CameraFissa1("P", AppoData2, Val(AppoData1)) = 1 Then
                        IntApp = MsgBox(TM("La camera ") & AppoData2 & TM(" è stata bloccata per questo Cliente!"), vbOKOnly, TM("Camera Bloccata"))
                        Exit Sub
                    End If
                    If CameraFissa("P", camera, Val(appoggio), CameraPref) = 1 Then
                        IntApp = MsgBox(TM("La preferenza del Cliente della camera ") & camera & TM(" è per la camera n.") & CameraPref & vbNewLine & TM("Continuo?"), vbYesNo, TM("Camera Richiesta"))
                        If IntApp = vbNo Then Exit Sub
                    End If
                    If CameraFissa("P", AppoData2, Val(AppoData1), CameraPref) = 1 Then
                        IntApp = MsgBox(TM("La preferenza del Cliente della camera ") & AppoData2 & TM(" è per la camera n.") & CameraPref & vbNewLine & TM("Continuo?"), vbYesNo, TM("Camera Richiesta"))
                        If IntApp = vbNo Then Exit Sub
                    End If
                    ' Same availability test as the in-house one, with kind "P". If either call
                    ' returns something other than 1, nothing below runs.
                    If CtrlDispo31(AppoData2, AppoData4, AppoData6, APPO_stringa3, "P", Val(AppoData1)) = 1 And CtrlDispo31(camera, APPO_stringa3, AppoData3, AppoData4, "P", Val(appoggio)) = 1 Then
                        ' AggDispoMon brackets this branch the way AggDispoMonO brackets the
                        ' other: 0 for both reservations before any change, then 1 for each once
                        ' its rows are placed.
                        AggDispoMon("P", Val(appoggio), 0)
                        AggDispoMon("P", Val(AppoData1), 0)
                        db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
                        rs = db.OpenRecordset("Select * From Camere_Prenotazione Where NumeroPrenotazione = " & Val(AppoData1), DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db1 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
                        rs4 = db1.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        ' The recordset already holds only the second reservation. FindFirst
                        ' narrows it to room AppoData2 with DataArrivo equal to APPO_stringa3
                        ' turned from dd/mm/yyyy into yyyymmdd: characters 7-10 give the year, 4-5
                        ' the month and 1-2 the day.
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '" & AppoData2 & "' and DataArrivo = '" & Mid(APPO_stringa3, 7, 4) & Mid(APPO_stringa3, 4, 2) & Mid(APPO_stringa3, 1, 2) & "'")
                        ' Only the row with that arrival is rebuilt. Without a match no
                        ' Camere_Prenotazione row moves, yet the guest-level loops below still
                        ' run.
                        If Not rs.NoMatch Then
                            ' The row is copied into variables, deleted and added again with the
                            ' same values except the room, the type and DataModifica. Null
                            ' TipoCameraOrig, Allestimento and Preferenze become a single space,
                            ' and a null Food sets both Food and Beverage to 1.
                            OrgTrattamento = rs.Fields("Trattamento").Value
                            OrgNumeroPersone = rs.Fields("NumeroPersone").Value
                            OrgNote = rs.Fields("Note").Value
                            ' The price passes through FormatCurrency with two decimals before it
                            ' is held in a Decimal and written back.
                            OrgPrezzo = FormatCurrency(rs.Fields("Prezzo").Value, 2)
                            DataOrg3 = rs.Fields("DataRegistrazione").Value
                            DataOrg2 = rs.Fields("DataModifica").Value
                            DataOrg1 = rs.Fields("DataArrivo").Value
                            OrgDataPartenza = rs.Fields("DataPartenza").Value
                            OrgOraRegistrazione = rs.Fields("OraRegistrazione").Value
                            OrgTipoPrenotazione = rs.Fields("TipoPrenotazione").Value
                            If IsDBNull(rs.Fields("TipoCameraOrig").Value) Then
                                OrgTipoCameraOrig = " "
                            Else
                                OrgTipoCameraOrig = rs.Fields("TipoCameraOrig").Value
                            End If
                            OrgGiorniTariffa = rs.Fields("GiorniTariffa").Value
                            OrgOffertaS = rs.Fields("OffertaS").Value
                            OrgCodiceAllotment = rs.Fields("CodiceAllotment").Value
                            If IsDBNull(rs.Fields("Allestimento").Value) = False Then
                                OrgAllestimento = rs.Fields("Allestimento").Value
                            Else
                                OrgAllestimento = " "
                            End If
                            If IsDBNull(rs.Fields("Preferenze").Value) = False Then
                                OrgPreferenze = rs.Fields("Preferenze").Value
                            Else
                                OrgPreferenze = " "
                            End If
                            If IsDBNull(rs.Fields("Food").Value) Then
                                OrgFood = 1
                                OrgBeverage = 1
                            Else
                                OrgFood = rs.Fields("Food").Value
                                OrgBeverage = rs.Fields("Beverage").Value
                            End If
                            ' After Delete the old row is gone, and AddNew starts a fresh record.
                            ' The copied variables are all that carries over.
                            rs.Delete()
                            rs.AddNew()
                            rs.Fields("NumeroHotel").Value = HotelRif
                            rs.Fields("NumeroPrenotazione").Value = Val(AppoData1)
                            rs.Fields("DataArrivo").Value = DataOrg1
                            rs.Fields("DataPartenza").Value = OrgDataPartenza
                            ' While parked in 9999 the row carries the type "XXXXXX". Phase three
                            ' replaces it with the NumeriCamere type of camera.
                            rs.Fields("TipoCamera").Value = "XXXXXX"
                            rs.Fields("TipoCameraOrig").Value = OrgTipoCameraOrig
                            rs.Fields("QuantitàCamere").Value = 1
                            rs.Fields("NumeroCamera").Value = "9999"
                            rs.Fields("Trattamento").Value = OrgTrattamento
                            rs.Fields("NumeroPersone").Value = OrgNumeroPersone
                            rs.Fields("DataRegistrazione").Value = DataOrg3
                            ' DataModifica becomes today as yyyymmdd, built from a four-digit year
                            ' and two-digit month and day. The old value read into DataOrg2 is not
                            ' written back.
                            rs.Fields("DataModifica").Value = Format(Now.Year, "0000") & Format(Now.Month, "00") & Format(Now.Day, "00")
                            rs.Fields("OraRegistrazione").Value = OrgOraRegistrazione
                            rs.Fields("TipoPrenotazione").Value = OrgTipoPrenotazione
                            rs.Fields("Note").Value = OrgNote
                            rs.Fields("Prezzo").Value = OrgPrezzo
                            rs.Fields("GiorniTariffa").Value = OrgGiorniTariffa
                            rs.Fields("OffertaS").Value = OrgOffertaS
                            rs.Fields("CodiceAllotment").Value = OrgCodiceAllotment
                            rs.Fields("Food").Value = OrgFood
                            rs.Fields("Beverage").Value = OrgBeverage
                            rs.Fields("Allestimento").Value = OrgAllestimento
                            rs.Fields("Preferenze").Value = OrgPreferenze
                            rs.Update(1, False)
                        End If
                        db1.Close()
                        db.Close()
                        ' Guest-level tables for moving the second reservation to 9999. Rows are
                        ' chosen by reservation number and room, so other reservations using 9999
                        ' are left alone.
                        db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "ListaClienti_Prenotazione.mdb")
                        rs = db.OpenRecordset("ListaClienti_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db1 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Arrangiamento.mdb")
                        rs4 = db1.OpenRecordset("Arrangiamento", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db5 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Caparre_Prenotazione.mdb")
                        rs5 = db5.OpenRecordset("Caparre_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db7 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Conto_Cliente.mdb")
                        rs7 = db7.OpenRecordset("Conto_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db8 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
                        rs8 = db8.OpenRecordset("Scheda_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db9 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Ditta_Intestataria.mdb")
                        rs9 = db9.OpenRecordset("Ditta_Intestataria", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db6 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Argb_Prenotazione.mdb")
                        rs6 = db6.OpenRecordset("Argb_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        'Controllo prima prenotazione su Caparre
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '" & AppoData2 & "'")
                        While Not rs.NoMatch
                            'modifico la camera nella presenza
                            rs.Edit()
                            rs.Fields("NumeroCamera").Value = 9999
                            rs.Update(1, False)
                            rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '" & AppoData2 & "'")
                        End While
                        'Modifico la camera con * su arrangiamento
                        rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(AppoData1) & " and NumeroCamera = '*" & AppoData2 & "'")
                        While Not rs4.NoMatch
                            rs4.Edit()
                            rs4.Fields("NumeroCamera").Value = "*" & 9999
                            rs4.Update(1, False)
                            rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(AppoData1) & " and NumeroCamera = '*" & AppoData2 & "'")
                        End While
                        ' Caparre_Prenotazione rows of this reservation and room move with their
                        ' room unprefixed, keyed by NumeroPrenotazione.
                        rs5.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '" & AppoData2 & "'")
                        While Not rs5.NoMatch
                            'Modifico la camera con * sulle caparre
                            rs5.Edit()
                            rs5.Fields("NumeroCamera").Value = 9999
                            rs5.Update(1, False)
                            rs5.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '" & AppoData2 & "'")
                        End While
                        ' Argb_Prenotazione rows keep their type while parked. Only phases two and
                        ' three set it.
                        rs6.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '" & AppoData2 & "'")
                        While Not rs6.NoMatch
                            rs6.Edit()
                            rs6.Fields("NumeroCamera").Value = 9999
                            rs6.Update(1, False)
                            rs6.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '" & AppoData2 & "'")
                        End While

                        ' Conto_Cliente also has reservation-level rows with the "*" prefix, keyed
                        ' by reservation number like those in Arrangiamento.
                        rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(AppoData1) & " and NumeroCamera = '*" & AppoData2 & "'")
                        While Not rs7.NoMatch
                            rs7.Edit()
                            rs7.Fields("NumeroCamera").Value = "*" & 9999
                            rs7.Update(1, False)
                            rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(AppoData1) & " and NumeroCamera = '*" & AppoData2 & "'")
                        End While
                        ' For each guest of the reservation in this room, the rows keyed by the
                        ' guest's NumeroProgressivo with an unprefixed room move too. That covers
                        ' Arrangiamento, Conto_Cliente and Ditta_Intestataria. The guest row stays
                        ' in edit mode until they are done and is saved afterwards.
                        rs8.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '" & AppoData2 & "'")
                        While Not rs8.NoMatch
                            rs8.Edit()
                            rs8.Fields("NumeroCamera").Value = 9999
                            rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & AppoData2 & "'")
                            While Not rs4.NoMatch
                                rs4.Edit()
                                rs4.Fields("NumeroCamera").Value = 9999
                                rs4.Update(1, False)
                                rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & AppoData2 & "'")
                            End While
                            rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & AppoData2 & "'")
                            While Not rs7.NoMatch
                                rs7.Edit()
                                rs7.Fields("NumeroCamera").Value = 9999
                                rs7.Update(1, False)
                                rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & AppoData2 & "'")
                            End While
                            ' In this branch every matching Ditta_Intestataria row is moved, and
                            ' the room is part of the filter, so rows of the same guest in other
                            ' rooms stay put.
                            rs9.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & AppoData2 & "'")
                            While Not rs9.NoMatch
                                rs9.Edit()
                                rs9.Fields("NumeroCamera").Value = 9999
                                rs9.Update(1, False)
                                rs9.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & AppoData2 & "'")
                            End While
                            rs8.Update(1, False)
                            rs8.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '" & AppoData2 & "'")
                        End While

                        ' All databases of this phase are closed before the history call and
                        ' before phase two reopens the same files.
                        db1.Close()
                        db.Close()
                        db5.Close()
                        db6.Close()
                        db7.Close()
                        db8.Close()
                        db9.Close()
                        'Aggiorno la cronologia delle sistemazioni
                        AggiornaCambioCamera(AppoData2, "9999", APPO_stringa3, AppoData3)
                        'Cambio
                        db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
                        rs = db.OpenRecordset("Select * From Camere_Prenotazione Where NumeroPrenotazione = " & Val(appoggio), DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db1 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
                        rs4 = db1.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(appoggio) & " and NumeroCamera = '" & camera & "' and DataArrivo = '" & Mid(AppoData4, 7, 4) & Mid(AppoData4, 4, 2) & Mid(AppoData4, 1, 2) & "'")
                        If Not rs.NoMatch Then
                            OrgTrattamento = rs.Fields("Trattamento").Value
                            OrgNumeroPersone = rs.Fields("NumeroPersone").Value
                            OrgNote = rs.Fields("Note").Value
                            OrgPrezzo = FormatCurrency(rs.Fields("Prezzo").Value, 2)
                            DataOrg3 = rs.Fields("DataRegistrazione").Value
                            DataOrg2 = rs.Fields("DataModifica").Value
                            DataOrg1 = rs.Fields("DataArrivo").Value
                            OrgDataPartenza = rs.Fields("DataPartenza").Value
                            OrgOraRegistrazione = rs.Fields("OraRegistrazione").Value
                            OrgTipoPrenotazione = rs.Fields("TipoPrenotazione").Value
                            If IsDBNull(rs.Fields("TipoCameraOrig").Value) Then
                                OrgTipoCameraOrig = " "
                            Else
                                OrgTipoCameraOrig = rs.Fields("TipoCameraOrig").Value
                            End If
                            OrgGiorniTariffa = rs.Fields("GiorniTariffa").Value
                            OrgOffertaS = rs.Fields("OffertaS").Value
                            OrgCodiceAllotment = rs.Fields("CodiceAllotment").Value
                            If IsDBNull(rs.Fields("Allestimento").Value) = False Then
                                OrgAllestimento = rs.Fields("Allestimento").Value
                            Else
                                OrgAllestimento = " "
                            End If
                            If IsDBNull(rs.Fields("Preferenze").Value) = False Then
                                OrgPreferenze = rs.Fields("Preferenze").Value
                            Else
                                OrgPreferenze = " "
                            End If
                            If IsDBNull(rs.Fields("Food").Value) Then
                                OrgFood = 1
                                OrgBeverage = 1
                            Else
                                OrgFood = rs.Fields("Food").Value
                                OrgBeverage = rs.Fields("Beverage").Value
                            End If
                            rs.Delete()
                            rs.AddNew()
                            rs.Fields("NumeroHotel").Value = HotelRif
                            rs.Fields("NumeroPrenotazione").Value = Val(appoggio)
                            rs.Fields("DataArrivo").Value = DataOrg1
                            rs.Fields("DataPartenza").Value = OrgDataPartenza
                            ' The type of AppoData2 is read from NumeriCamere while the new record
                            ' is being filled. It is also kept in Tipo_Camera for the guest rows
                            ' further down.
                            rs4.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & AppoData2 & "'")
                            rs.Fields("TipoCamera").Value = rs4.Fields("TipoCamera").Value
                            Tipo_Camera = rs4.Fields("TipoCamera").Value
                            rs.Fields("TipoCameraOrig").Value = OrgTipoCameraOrig
                            rs.Fields("QuantitàCamere").Value = 1
                            rs.Fields("NumeroCamera").Value = AppoData2
                            rs.Fields("Trattamento").Value = OrgTrattamento
                            rs.Fields("NumeroPersone").Value = OrgNumeroPersone
                            rs.Fields("DataRegistrazione").Value = DataOrg3
                            rs.Fields("DataModifica").Value = Format(Now.Year, "0000") & Format(Now.Month, "00") & Format(Now.Day, "00")
                            rs.Fields("OraRegistrazione").Value = OrgOraRegistrazione
                            rs.Fields("TipoPrenotazione").Value = OrgTipoPrenotazione
                            rs.Fields("Note").Value = OrgNote
                            rs.Fields("Prezzo").Value = OrgPrezzo
                            rs.Fields("GiorniTariffa").Value = OrgGiorniTariffa
                            rs.Fields("OffertaS").Value = OrgOffertaS
                            rs.Fields("CodiceAllotment").Value = OrgCodiceAllotment
                            rs.Fields("Food").Value = OrgFood
                            rs.Fields("Beverage").Value = OrgBeverage
                            rs.Fields("Allestimento").Value = OrgAllestimento
                            rs.Fields("Preferenze").Value = OrgPreferenze
                            rs.Update(1, False)
                        End If
                        db1.Close()
                        db.Close()
                        ' Guest-level tables for moving the first reservation from camera to
                        ' AppoData2. AppoData2 is clear of the second reservation since phase one.
                        db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "ListaClienti_Prenotazione.mdb")
                        rs = db.OpenRecordset("ListaClienti_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db1 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Arrangiamento.mdb")
                        rs4 = db1.OpenRecordset("Arrangiamento", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db5 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Caparre_Prenotazione.mdb")
                        rs5 = db5.OpenRecordset("Caparre_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db7 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Conto_Cliente.mdb")
                        rs7 = db7.OpenRecordset("Conto_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db8 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
                        rs8 = db8.OpenRecordset("Scheda_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db9 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Ditta_Intestataria.mdb")
                        rs9 = db9.OpenRecordset("Ditta_Intestataria", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db6 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Argb_Prenotazione.mdb")
                        rs6 = db6.OpenRecordset("Argb_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        'Controllo prima prenotazione su Caparre
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(appoggio) & " and NumeroCamera = '" & camera & "'")
                        While Not rs.NoMatch
                            'modifico la camera nella presenza
                            rs.Edit()
                            ' Unlike phase one, ListaClienti_Prenotazione rows also get the new
                            ' room's type, the one taken for the rebuilt row.
                            rs.Fields("NumeroCamera").Value = AppoData2
                            rs.Fields("TipoCamera").Value = Tipo_Camera
                            rs.Update(1, False)
                            rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(appoggio) & " and NumeroCamera = '" & camera & "'")
                        End While
                        'Modifico la camera con * su arrangiamento
                        rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(appoggio) & " and NumeroCamera = '*" & camera & "'")
                        While Not rs4.NoMatch
                            rs4.Edit()
                            rs4.Fields("NumeroCamera").Value = "*" & AppoData2
                            rs4.Update(1, False)
                            rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(appoggio) & " and NumeroCamera = '*" & camera & "'")
                        End While
                        rs5.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(appoggio) & " and NumeroCamera = '" & camera & "'")
                        While Not rs5.NoMatch
                            'Modifico la camera con * sulle caparre
                            rs5.Edit()
                            rs5.Fields("NumeroCamera").Value = AppoData2
                            rs5.Update(1, False)
                            rs5.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(appoggio) & " and NumeroCamera = '" & camera & "'")
                        End While
                        rs6.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(appoggio) & " and NumeroCamera = '" & camera & "'")
                        While Not rs6.NoMatch
                            rs6.Edit()
                            rs6.Fields("NumeroCamera").Value = AppoData2
                            ' Argb_Prenotazione takes its type from TipoCamera(AppoData2) rather
                            ' than from the NumeriCamere lookup used for the other tables.
                            rs6.Fields("TipoCamera").Value = TipoCamera(AppoData2)
                            rs6.Update(1, False)
                            rs6.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(appoggio) & " and NumeroCamera = '" & camera & "'")
                        End While

                        rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(appoggio) & " and NumeroCamera = '*" & camera & "'")
                        While Not rs7.NoMatch
                            rs7.Edit()
                            rs7.Fields("NumeroCamera").Value = "*" & AppoData2
                            rs7.Update(1, False)
                            rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(appoggio) & " and NumeroCamera = '*" & camera & "'")
                        End While
                        rs8.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(appoggio) & " and NumeroCamera = '" & camera & "'")
                        While Not rs8.NoMatch
                            rs8.Edit()
                            rs8.Fields("NumeroCamera").Value = AppoData2
                            ' Guest rows of camera move with their unprefixed Arrangiamento,
                            ' Conto_Cliente and Ditta_Intestataria rows, matched by
                            ' NumeroProgressivo and the old room.
                            rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & camera & "'")
                            While Not rs4.NoMatch
                                rs4.Edit()
                                rs4.Fields("NumeroCamera").Value = AppoData2
                                rs4.Update(1, False)
                                rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & camera & "'")
                            End While
                            rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & camera & "'")
                            While Not rs7.NoMatch
                                rs7.Edit()
                                rs7.Fields("NumeroCamera").Value = AppoData2
                                rs7.Update(1, False)
                                rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & camera & "'")
                            End While
                            rs9.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & camera & "'")
                            While Not rs9.NoMatch
                                rs9.Edit()
                                rs9.Fields("NumeroCamera").Value = AppoData2
                                rs9.Update(1, False)
                                rs9.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '" & camera & "'")
                            End While
                            rs8.Update(1, False)
                            rs8.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(appoggio) & " and NumeroCamera = '" & camera & "'")
                        End While
                        db.Close()
                        db1.Close()
                        db5.Close()
                        db6.Close()
                        db7.Close()
                        db8.Close()
                        db9.Close()
                        ' The first reservation is placed, so its AggDispoMon call with 1 comes
                        ' before phase three.
                        AggDispoMon("P", Val(appoggio), 1)
                        ' History for the first reservation: camera to AppoData2 over AppoData4 to
                        ' AppoData6.
                        AggiornaCambioCamera(camera, AppoData2, AppoData4, AppoData6)

                        db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
                        rs = db.OpenRecordset("Select * From Camere_Prenotazione Where NumeroPrenotazione = " & Val(AppoData1), DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db1 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
                        rs4 = db1.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        ' Phase three finds the row parked in phase one by room '9999' and the
                        ' same yyyymmdd arrival built from APPO_stringa3, and rebuilds it for
                        ' camera.
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '9999' and DataArrivo = '" & Mid(APPO_stringa3, 7, 4) & Mid(APPO_stringa3, 4, 2) & Mid(APPO_stringa3, 1, 2) & "'")
                        If Not rs.NoMatch Then
                            OrgTrattamento = rs.Fields("Trattamento").Value
                            OrgNumeroPersone = rs.Fields("NumeroPersone").Value
                            OrgNote = rs.Fields("Note").Value
                            OrgPrezzo = FormatCurrency(rs.Fields("Prezzo").Value, 2)
                            DataOrg3 = rs.Fields("DataRegistrazione").Value
                            DataOrg2 = rs.Fields("DataModifica").Value
                            DataOrg1 = rs.Fields("DataArrivo").Value
                            OrgDataPartenza = rs.Fields("DataPartenza").Value
                            OrgOraRegistrazione = rs.Fields("OraRegistrazione").Value
                            OrgTipoPrenotazione = rs.Fields("TipoPrenotazione").Value
                            If IsDBNull(rs.Fields("TipoCameraOrig").Value) Then
                                OrgTipoCameraOrig = " "
                            Else
                                OrgTipoCameraOrig = rs.Fields("TipoCameraOrig").Value
                            End If
                            OrgGiorniTariffa = rs.Fields("GiorniTariffa").Value
                            OrgOffertaS = rs.Fields("OffertaS").Value
                            OrgCodiceAllotment = rs.Fields("CodiceAllotment").Value
                            If IsDBNull(rs.Fields("Allestimento").Value) = False Then
                                OrgAllestimento = rs.Fields("Allestimento").Value
                            Else
                                OrgAllestimento = " "
                            End If
                            OrgPreferenze = rs.Fields("Preferenze").Value
                            If IsDBNull(rs.Fields("Food").Value) Then
                                OrgFood = 1
                                OrgBeverage = 1
                            Else
                                OrgFood = rs.Fields("Food").Value
                                OrgBeverage = rs.Fields("Beverage").Value
                            End If
                            rs.Delete()
                            rs.AddNew()
                            rs.Fields("NumeroHotel").Value = HotelRif
                            rs.Fields("NumeroPrenotazione").Value = Val(AppoData1)
                            rs.Fields("DataArrivo").Value = DataOrg1
                            rs.Fields("DataPartenza").Value = OrgDataPartenza
                            ' The type of camera from NumeriCamere goes on the rebuilt row and
                            ' into Tipo_Camera2 for the second reservation's guest rows.
                            rs4.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & camera & "'")
                            rs.Fields("TipoCamera").Value = rs4.Fields("TipoCamera").Value
                            Tipo_Camera2 = rs4.Fields("TipoCamera").Value
                            rs.Fields("QuantitàCamere").Value = 1
                            rs.Fields("NumeroCamera").Value = camera
                            rs.Fields("TipoCameraOrig").Value = OrgTipoCameraOrig
                            rs.Fields("Trattamento").Value = OrgTrattamento
                            rs.Fields("NumeroPersone").Value = OrgNumeroPersone
                            rs.Fields("DataRegistrazione").Value = DataOrg3
                            rs.Fields("DataModifica").Value = Format(Now.Year, "0000") & Format(Now.Month, "00") & Format(Now.Day, "00")
                            rs.Fields("OraRegistrazione").Value = OrgOraRegistrazione
                            rs.Fields("TipoPrenotazione").Value = OrgTipoPrenotazione
                            rs.Fields("Note").Value = OrgNote
                            rs.Fields("Prezzo").Value = OrgPrezzo
                            rs.Fields("GiorniTariffa").Value = OrgGiorniTariffa
                            rs.Fields("OffertaS").Value = OrgOffertaS
                            rs.Fields("CodiceAllotment").Value = OrgCodiceAllotment
                            rs.Fields("Food").Value = OrgFood
                            rs.Fields("Beverage").Value = OrgBeverage
                            rs.Fields("Allestimento").Value = OrgAllestimento
                            rs.Fields("Preferenze").Value = OrgPreferenze
                            rs.Update(1, False)
                        End If
                        db1.Close()
                        db.Close()

                        ' Last pass over the guest-level tables. Rows of the second reservation
                        ' still in 9999 or "*9999" go to camera or "*" plus camera.
                        db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "ListaClienti_Prenotazione.mdb")
                        rs = db.OpenRecordset("ListaClienti_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db1 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Arrangiamento.mdb")
                        rs4 = db1.OpenRecordset("Arrangiamento", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db5 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Caparre_Prenotazione.mdb")
                        rs5 = db5.OpenRecordset("Caparre_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db7 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Conto_Cliente.mdb")
                        rs7 = db7.OpenRecordset("Conto_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db8 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
                        rs8 = db8.OpenRecordset("Scheda_Cliente", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db9 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Ditta_Intestataria.mdb")
                        rs9 = db9.OpenRecordset("Ditta_Intestataria", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        db6 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Argb_Prenotazione.mdb")
                        rs6 = db6.OpenRecordset("Argb_Prenotazione", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        'Controllo prima prenotazione su Caparre
                        rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '9999'")
                        While Not rs.NoMatch
                            'modifico la camera nella presenza
                            rs.Edit()
                            ' Guest rows take Tipo_Camera2, the type of camera, replacing the type
                            ' they kept while parked.
                            rs.Fields("NumeroCamera").Value = camera
                            rs.Fields("TipoCamera").Value = Tipo_Camera2
                            rs.Update(1, False)
                            rs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '9999'")
                        End While
                        'Modifico la camera con * su arrangiamento
                        rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(AppoData1) & " and NumeroCamera = '*9999'")
                        While Not rs4.NoMatch
                            rs4.Edit()
                            rs4.Fields("NumeroCamera").Value = "*" & camera
                            rs4.Update(1, False)
                            rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(AppoData1) & " and NumeroCamera = '*9999'")
                        End While
                        rs5.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '9999'")
                        While Not rs5.NoMatch
                            'Modifico la camera con * sulle caparre
                            rs5.Edit()
                            rs5.Fields("NumeroCamera").Value = camera
                            rs5.Update(1, False)
                            rs5.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '9999'")
                        End While

                        rs6.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '9999'")
                        While Not rs6.NoMatch
                            rs6.Edit()
                            rs6.Fields("NumeroCamera").Value = camera
                            ' The final type of each Argb_Prenotazione row comes from
                            ' TipoCamera(camera), as in the in-house branch.
                            rs6.Fields("TipoCamera").Value = TipoCamera(camera)
                            rs6.Update(1, False)
                            rs6.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '9999'")
                        End While

                        rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(AppoData1) & " and NumeroCamera = '*9999'")
                        While Not rs7.NoMatch
                            rs7.Edit()
                            rs7.Fields("NumeroCamera").Value = "*" & camera
                            rs7.Update(1, False)
                            rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & Val(AppoData1) & " and NumeroCamera = '*9999'")
                        End While

                        ' Guest rows parked in phase one return to camera together with their
                        ' unprefixed Arrangiamento, Conto_Cliente and Ditta_Intestataria rows.
                        rs8.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '9999'")
                        While Not rs8.NoMatch
                            rs8.Edit()
                            rs8.Fields("NumeroCamera").Value = camera
                            rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '9999'")
                            While Not rs4.NoMatch
                                rs4.Edit()
                                rs4.Fields("NumeroCamera").Value = camera
                                rs4.Update(1, False)
                                rs4.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '9999'")
                            End While
                            rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '9999'")
                            While Not rs7.NoMatch
                                rs7.Edit()
                                rs7.Fields("NumeroCamera").Value = camera
                                rs7.Update(1, False)
                                rs7.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '9999'")
                            End While
                            rs9.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '9999'")
                            While Not rs9.NoMatch
                                rs9.Edit()
                                rs9.Fields("NumeroCamera").Value = camera
                                rs9.Update(1, False)
                                rs9.FindFirst("NumeroHotel = " & HotelRif & " and CodiceCliente = " & rs8.Fields("NumeroProgressivo").Value & " and NumeroCamera = '9999'")
                            End While
                            rs8.Update(1, False)
                            rs8.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Val(AppoData1) & " and NumeroCamera = '9999'")
                        End While
                        db.Close()
                        db1.Close()
                        db5.Close()
                        db6.Close()
                        db7.Close()
                        db8.Close()
                        db9.Close()
                        ' The second reservation is placed, so its AggDispoMon call with 1 comes
                        ' here.
                        AggDispoMon("P", Val(AppoData1), 1)
                        ' History closing the detour for the second reservation: 9999 to camera
                        ' over APPO_stringa3 to AppoData3.
                        AggiornaCambioCamera("9999", camera, APPO_stringa3, AppoData3)
                    End If
                End If
            Else
                ' An empty selection file is only closed. Unlike a file that was read, it is not
                ' deleted.
                FileClose(215)
            End If
        End If
    End Sub

End Module
