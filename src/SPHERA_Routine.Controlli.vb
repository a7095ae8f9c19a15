' These routines check hotel-management input. They test whether a guest or a reservation clashes
' with a habitual client's fixed room, whether a room's bed count covers its occupants, and
' whether day-month-year strings are valid or in order. They also read one-letter general
' parameters from a per-hotel text file and pull a colour tag out from between asterisks. The
' database routines open Access files from the folder named by the SHDATI environment variable,
' filter on the shared HotelRif, and close what they open before returning.
Imports DAO

Partial Module SPHERA_Routine


    'FUNZIONE VERIFICA SE LA CAMERA IMMESSA E' GIA' OCCUPATA DA ALTRI CLIENTI ABITUALI
    Public Function CameraFissa(ByVal TipoOp As String, ByVal CCamera As String, ByVal CodiceCli As Long, ByRef PCamera As String) As Integer
        Dim DBP As Database
        Dim TSP As Recordset
        Dim DBCA As Database
        Dim TSCA As Recordset

        ' TipoOp "O" resolves CodiceCli as a guest card's NumeroProgressivo. Any other value
        ' treats it as a reservation number. Either way it returns 1 and fills PCamera only when
        ' the linked habitual client has a non-blank Camera that differs from CCamera; otherwise
        ' it returns 0.
        If TipoOp = "O" Then
            ' SHDATI is joined straight to the file name, so it must already end with a path
            ' separator.
            DBP = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
            TSP = DBP.OpenRecordset("Select * From Scheda_Cliente Where NumeroHotel = " & HotelRif & " and NumeroProgressivo = " & CodiceCli, RecordsetTypeEnum.dbOpenDynaset)
            ' The query is already filtered, so FindFirst only positions on the first row, and
            ' NoMatch shows whether any row exists.
            TSP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroProgressivo = " & CodiceCli)
            If TSP.NoMatch = False Then
                DBCA = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "ClientiAbituali.mdb")
                TSCA = DBCA.OpenRecordset("Select * From ClientiAbituali Where NumeroHotel = " & HotelRif & " and Codice = " & TSP.Fields("CodiceClienteAbituale").Value, RecordsetTypeEnum.dbOpenDynaset)
                TSCA.FindFirst("NumeroHotel = " & HotelRif & " and Codice = " & TSP.Fields("CodiceClienteAbituale").Value)
                If TSCA.NoMatch = False Then
                    ' Comparing the trimmed field with "" as text is true only when Camera holds
                    ' at least one non-space character.
                    If Trim(TSCA.Fields("Camera").Value) > "" And CCamera <> TSCA.Fields("Camera").Value Then
                        CameraFissa = 1
                        PCamera = TSCA.Fields("Camera").Value
                    Else
                        CameraFissa = 0
                    End If
                Else
                    CameraFissa = 0
                End If
                DBCA.Close()
            Else
                CameraFissa = 0
            End If
            DBP.Close()
        Else
            ' The result is preset to 0 here because the inner test below has no Else branch.
            CameraFissa = 0
            DBP = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Prenotazione.mdb")
            TSP = DBP.OpenRecordset("Select * From Scheda_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & CodiceCli, RecordsetTypeEnum.dbOpenDynaset)
            TSP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & CodiceCli)
            If TSP.NoMatch = False Then
                DBCA = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "ClientiAbituali.mdb")
                TSCA = DBCA.OpenRecordset("Select * From ClientiAbituali Where NumeroHotel = " & HotelRif & " and Codice = " & TSP.Fields("CodiceCliente").Value, RecordsetTypeEnum.dbOpenDynaset)
                TSCA.FindFirst("NumeroHotel = " & HotelRif & " and Codice = " & TSP.Fields("CodiceCliente").Value)
                If TSCA.NoMatch = False Then
                    If Trim(TSCA.Fields("Camera").Value) > "" And CCamera <> TSCA.Fields("Camera").Value Then
                        CameraFissa = 1
                        PCamera = TSCA.Fields("Camera").Value
                    End If
                Else
                    CameraFissa = 0
                End If
                DBCA.Close()
            Else
                CameraFissa = 0
            End If
            DBP.Close()
        End If

    End Function

    'FUNZIONE CALCOLO DEL NUMERO PRECISO DI POSTI LETTO DISPONIBILI PER EPLICAZIONE MULTIPLA DA UN'ADDIZIONALE
    Public Function PostiLetto(ByVal Tipo As String, ByVal NCamera As String, ByVal VCamera As String, ByVal Codice As Long) As Integer
        Dim DBP As Database
        Dim TSP As Recordset
        Dim Posti As Integer

        ' The bed count comes from room NCamera, while the occupants are counted for room VCamera.
        ' An unknown NCamera leaves Posti at 0, so any occupant makes the result 0.
        DBP = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
        TSP = DBP.OpenRecordset("Select * From NumeriCamere Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(NCamera, "'", "''") & "'", RecordsetTypeEnum.dbOpenDynaset)
        TSP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(NCamera, "'", "''") & "'")
        If TSP.NoMatch = False Then
            Posti = TSP.Fields("PostiLetto").Value
        Else
            Posti = 0
        End If
        DBP.Close()


        If Tipo = "O" Then
            DBP = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
            TSP = DBP.OpenRecordset("Select * From Scheda_Cliente Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(VCamera, "'", "''") & "' and Partito <> 'S'", RecordsetTypeEnum.dbOpenDynaset)
            Dim CampiPieni As Integer
            CampiPieni = 0
            TSP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(VCamera, "'", "''") & "' and Partito <> 'S'")
            ' Every guest still in room VCamera whose Partito is not 'S' adds one, so 3 guests
            ' against 2 beds gives 0.
            Do While TSP.NoMatch = False
                CampiPieni = CampiPieni + 1
                TSP.FindNext("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(VCamera, "'", "''") & "' and Partito <> 'S'")
            Loop
            ' The test is strictly greater, so occupants equal to beds still returns 1.
            If CampiPieni > Posti Then
                PostiLetto = 0
            Else
                PostiLetto = 1
            End If
            DBP.Close()
        Else
            DBP = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
            ' In the reservation case, the reserved NumeroPersone for that room is compared with
            ' the beds. If the reservation has no row for the room, the result is 0.
            TSP = DBP.OpenRecordset("Select * From Camere_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice & " and NumeroCamera = '" & Replace(VCamera, "'", "''") & "'", RecordsetTypeEnum.dbOpenDynaset)
            TSP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice & " and NumeroCamera = '" & Replace(VCamera, "'", "''") & "'")
            If TSP.NoMatch = False Then
                If TSP.Fields("NumeroPersone").Value > Posti Then
                    PostiLetto = 0
                Else
                    PostiLetto = 1
                End If
            Else
                PostiLetto = 0
            End If
            DBP.Close()
        End If
    End Function

    'FUNZIONE DI LETTURA DEI PARAMETRI GENERALI
    Public Function ParamGenerali(Indice As String) As String
        Dim Titolo As String
        Dim NumeroFile As Integer
        Dim Stessi As Integer
        Titolo = ""
        Stessi = 0

        ' The path is relative to the current directory and prefixed by the hotel number, e.g.
        ' hotel 3 reads "IMPOSTAZIONI/3Parametri.txt".
        If Dir("IMPOSTAZIONI/" & HotelRif & "Parametri.txt") > "" Then
            NumeroFile = FreeFile()
            FileOpen(NumeroFile, "IMPOSTAZIONI/" & HotelRif & "Parametri.txt", OpenMode.Input)

            ' The scan stops at the first line whose TagliaTesto result equals Indice, so later
            ' lines with the same key are never read.
            Do While EOF(NumeroFile) = False And Stessi = 0
                Titolo = LineInput(NumeroFile)
                If TagliaTesto(Titolo, 2) = Indice Then
                    Stessi = 1
                End If
            Loop
            FileClose(NumeroFile)
            ' A key that no line holds reads as "N", as a missing file does.
            If Stessi = 0 Then Titolo = "N"

            ' Only the first character of the matched line is returned.
            ParamGenerali = Microsoft.VisualBasic.Left(Titolo, 1)
        Else
            ParamGenerali = "N"
        End If
    End Function


    'FUNZIONE DI CONTROLLO SUL VALORE DELLE DATE
    Public Function ControllaDate(DataRif1 As String, DataRif2 As String) As Integer
        Dim Mese As Integer
        Dim Giorno As Integer
        Dim Anno As Integer
        Dim Mese2 As Integer
        Dim Giorno2 As Integer
        Dim Anno2 As Integer

        ' Both strings are read as day in characters 1-2, month in 4-5 and year in the last four
        ' of the first ten characters; Val turns non-numeric parts into 0.
        DataRif1 = Microsoft.VisualBasic.Left(DataRif1, 10)
        DataRif2 = Microsoft.VisualBasic.Left(DataRif2, 10)

        Giorno = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Left(DataRif1, 2))
        Mese = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Mid(DataRif1, 4, 2))
        Anno = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(DataRif1, 4))

        Giorno2 = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Left(DataRif2, 2))
        Mese2 = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Mid(DataRif2, 4, 2))
        Anno2 = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(DataRif2, 4))


        ' Year, then month, then day decide the order. With the same month and year, day 15
        ' against day 10 gives 0, while equal dates give 1. So 1 means the first date is not after
        ' the second.
        If Anno > Anno2 Or (Anno = Anno2 And Mese > Mese2) Or (Anno = Anno2 And Mese = Mese2 And Giorno > Giorno2) Then
            ControllaDate = 0
        Else
            ControllaDate = 1
        End If

    End Function


    'FUNZIONE DI CONTROLLO PER L'INSERIMENTO DI UNA DATA
    Public Function ControllaData(DataRif As String) As Integer

        Dim Mese As Integer
        Dim Giorno As Integer
        Dim Anno As Integer
        Dim DataCorr As String
        DataCorr = DataRif.Trim()

        ' Only trimmed input of exactly ten characters goes on to be checked. Shorter or longer
        ' text, including an empty string, returns 0.
        If Microsoft.VisualBasic.Len(DataCorr) <> 10 Then
            ControllaData = 0
        Else
            DataCorr = Microsoft.VisualBasic.Left(DataCorr, 10)
            DataRif = DataCorr
            Giorno = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Left(DataRif, 2))
            Mese = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Mid(DataRif, 4, 2))
            Anno = Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(DataRif, 4))


            ' A non-numeric month reads as 0 through Val, so it falls into this rejection along
            ' with years before 1900.
            If Anno < 1900 Or Mese < 1 Or Mese > 12 Then
                ControllaData = 0
            Else
                ' Element 2 of the shared GiorniMese array is overwritten on every call from
                ' Bisestile's answer, so February's limit always matches the year being checked.
                If Bisestile(Anno) Then
                    GiorniMese(2) = 29
                Else
                    GiorniMese(2) = 28
                End If

                If Giorno < 1 Or Giorno > GiorniMese(Mese) Then
                    ControllaData = 0
                Else
                    ControllaData = 1
                End If
            End If
        End If

    End Function

    'FUNZIONE DI CONTROLLO PER LA TIPOLOGIA DEL COLORE DELLA CATEGORIA 
    Public Function CercaTipoColore(Testo As String) As String

        Dim i As Integer
        Dim Asterisco As String
        Asterisco = ""
        i = 1
        ' This loop stops at the last character even when there is no asterisk, which is why the
        ' next test looks at the character again instead of assuming it found one.
        Do While i < Len(Testo) And Mid(Testo, i, 1) <> "*"
            i = i + 1
        Loop
        If Mid(Testo, i, 1) = "*" Then
            i = i + 1
            ' The text between the first asterisk and the next one is collected, so "Cat *Blu*"
            ' yields "Blu".
            Do While i <= Len(Testo) And Mid(Testo, i, 1) <> "*"
                Asterisco = Asterisco + Mid(Testo, i, 1)
                i = i + 1
            Loop
            ' Running past the end means no closing asterisk was found. The partial text is then
            ' dropped, as it is when the only asterisk is the last character.
            If i > Len(Testo) Then
                Asterisco = ""
            End If
        End If
        CercaTipoColore = Asterisco.Trim()

    End Function

End Module
