' Shared state and helper routines for bookings at one hotel, the one chosen by HotelRif. Each
' routine opens its own Access databases under the folder named by the SHDATI environment
' variable, through the shared DAO engine. Every query or search is limited to HotelRif, and each
' routine closes what it opened before returning. Dates stored in the databases are yyyymmdd
' strings, while callers pass either dd/mm/yyyy text or separate day, month and year numbers.
' CtrlDispo1 fills GiorniMese only for February, so the other months must already be set before it
' runs.
Imports System.Net.Mail
Imports System.Drawing
Imports System.Drawing.Imaging

Imports System.Threading

Imports System.Media
Imports System.Speech.Synthesis

Imports System.Speech.Recognition

Partial Module SPHERA_Routine

    Public r As Rectangle
    Public DBLog As DAO.Database  'Database presenze
    Public DBHot As DAO.Database  'Database Hotel rif
    Public RSHot As DAO.Recordset
    Public DBAlt As DAO.Database  'Database ArchivioAlert
    Public RSAlt As DAO.Recordset

    Public VolSpeak As Integer
    '------------------------------------------------
    'Flags speach recognition
    Public BK_1 As Integer
    Public BKT_1 As String
    Public BK_2 As Integer
    Public BKT_2 As String
    Public BK_3 As Integer
    Public BKT_3 As String
    Public Riga As String
    Public dataNote As String

    '------------------------------------------------
    Public nrowcam As Integer
    Public TotCam As Integer
    Public TotPax As Integer
    Public Rich1 As String
    Public Rich2 As String
    'Dati Tipologie
    Public TipoIR As String
    Public CameraIR As String
    Public D1IR As String
    Public D2IR As String

    Public StrApp As String
    '--------------------------------------------------------
    '-** Variabili per GeneralManager
    Public DBCMC As DAO.Database
    Public RSCMC As DAO.Recordset
    '-**
    '-------------------------------------------------------
    'Dichiarazione Variabili per MENU'
    Public nreven1 As Integer = -1
    Public nreven2 As Integer = -1
    Public nreven3 As Integer = -1
    Public nrmese As Integer = -1
    Public nrgstt As Integer = -1
    Public nrngg As Integer = -1

    Public nrdispo As Integer = -1

    '--------------------------------------------------------
    '-** Variabili per OVERVIEW
    Public DMon As DAO.Database
    Public RMon As DAO.Recordset
    '-**

    Public RDis As DAO.Recordset

    Public ActivePwd As String

    Public IntApp As Integer
    Public NPaxCV As Integer

    Friend DAODBEngine_definst As New DAO.DBEngine

    ''' <summary>
    ''' Read once when the module first initializes. The PCLocal environment variable must hold a
    ''' whole number, because CInt of any other text throws during initialization.
    ''' </summary>
    Public PCLocal As Integer = CInt(Environ("PCLocal"))
    Public SHLingua As String = ""
    ''' <summary>
    ''' Every database search in this module filters on this hotel number.
    ''' </summary>
    Public HotelRif As Integer = 1
    Public Utente As String = ""
    Public Utente_blocco_c As Integer = 0
    Public Utente_blocco_d As Integer = 0
    Public PrimoUt As Integer = 0
    Public FlagMic As Integer = 0
    Public FlagSpeak As Integer = 1
    Public FlagOp As Integer = 0
    Public FlagBook As Integer = 0

    ''' <summary>
    ''' The four icons load from the IMMAGINI folder relative to the working directory when the
    ''' module initializes. A missing file makes the Bitmap constructor throw.
    ''' </summary>
    Public bm1 As New Bitmap("IMMAGINI/microphone1.jpg")
    Public bm2 As New Bitmap("IMMAGINI/microphone2.jpg")
    Public bm3 As New Bitmap("IMMAGINI/speaker_on.jpeg")
    Public bm4 As New Bitmap("IMMAGINI/speaker_off.jpg")

    Public Engine As New SpeechRecognitionEngine
    Public Synt As New SpeechSynthesizer

    '-** Dichiarazioni patti
    'Dichiarazione dimensione Book
    Public ngg As Integer = -1
    Public start_col_calen As Integer = -1
    Public nrnote As Integer = -1

    '---------------------------------------------------------------
    'Variabili tipo Book (frazionato/giornaliero)
    Public TipoBook As Integer = 1
    Public OrdineBook As Integer = 1
    ''' <summary>
    ''' Takes the first ten characters of the current date-time as text, so its layout follows the
    ''' machine's culture settings.
    ''' </summary>
    Public DataRif As String = Left(Now.ToString, 10)
    Public BookGM As String = "M"

    Public FlagViewBook As Boolean = True


    ''' <summary>
    ''' VB array bounds are upper limits, so both grids run from index 0 to 300 by 0 to 200.
    ''' </summary>
    Public TabBooking(300, 200) As String
    Public TabBookingT(300, 200) As String

    ''' <summary>
    ''' Built once at module initialization from HotelRif's starting value 1. A later change to
    ''' HotelRif does not change this string.
    ''' </summary>
    Public FiltroCam As String = "NumeroHotel = " & HotelRif
    ''' <summary>
    ''' Returns 1 when room Camera may be used for every day from G1/M1/A1 up to, but not including,
    ''' G2/M2/A2, and 0 otherwise. Each month of a room is one Monitor row keyed by AMC: a
    ''' four-digit year, a two-digit month and the trimmed room. For month 3 and room "105" that is
    ''' the year followed by "03105". In that row, Uso holds one character per day and Codice holds
    ''' five characters per day. If the start is not before the end, no row is read and the result
    ''' is 1.
    ''' </summary>
    Public Function CtrlDispo1(ByVal Camera As String, ByVal G1 As Integer, ByVal M1 As Integer, ByVal A1 As Integer, ByVal G2 As Integer, ByVal M2 As Integer, ByVal A2 As Integer, ByVal Codice As Long, ByVal CodPreno As Long, ByVal Tipo As String) As Integer
        Dim DBDispo As DAO.Database
        Dim RSDispo As DAO.Recordset
        Dim ChiaRif As String
        Dim Prosegui As Integer = 1
        Dim AnnoInt As Integer
        Dim MeseInt As Integer
        Dim GiornoInt As Integer
        ' Makes the allotment question appear at most once for the whole range, whatever the
        ' answer.
        Dim FlagP As Integer = 0

        DBDispo = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Disponibilita.mdb")
        RSDispo = DBDispo.OpenRecordset("Monitor", DAO.RecordsetTypeEnum.dbOpenDynaset)

        GiornoInt = G1
        MeseInt = M1
        AnnoInt = A1
        ' Compares year, then month, then day, so the loop stops on the end date itself.
        While (AnnoInt < A2) Or (AnnoInt = A2 And MeseInt < M2) Or (AnnoInt = A2 And MeseInt = M2 And GiornoInt < G2)
            ChiaRif = Trim(Format(AnnoInt, "0000")) & Trim(Format(MeseInt, "00")) & Trim(Camera)
            RSDispo.FindFirst("NumeroHotel = " & HotelRif & " and AMC = '" & Replace(ChiaRif, "'", "''") & "'")
            ' A month with no Monitor row counts as free on all its days.
            If Not RSDispo.NoMatch Then
                ' A blank day is free. Any character above a space means the day is taken.
                If Mid(RSDispo.Fields("Uso").Value, GiornoInt, 1) > " " Then
                    ' When a day marked "R" meets a booking of type "D", the user decides with a
                    ' yes/no question. Answering no makes the result 0, but the later days are
                    ' still walked.
                    If Mid(RSDispo.Fields("Uso").Value, GiornoInt, 1) = "R" And Tipo = "D" Then
                        If FlagP = 0 Then
                            IntApp = MsgBox(TM("Utilizzare questo Allotment?"), vbYesNo, TM("Riserve"))
                            If IntApp = vbNo Then
                                Prosegui = 0
                            End If
                            FlagP = 1
                        End If
                    Else
                        ' When CodPreno equals Codice, a day taken for a use other than Tipo
                        ' blocks the range.
                        If Mid(RSDispo.Fields("Uso").Value, GiornoInt, 1) <> Tipo And CodPreno = Codice Then
                            Prosegui = 0
                        Else
                            ' The day's code starts at character 1 + (day - 1) * 5, so day 3 reads
                            ' characters 11 to 15. A code that matches neither Codice nor CodPreno
                            ' means another booking holds the day.
                            If Val(Mid(RSDispo.Fields("Codice").Value, 1 + (GiornoInt - 1) * 5, 5)) <> Codice And Val(Mid(RSDispo.Fields("Codice").Value, 1 + (GiornoInt - 1) * 5, 5)) <> CodPreno Then
                                Prosegui = 0
                            Else
                                ' The day holds the booking's own code, so it passes, unless it is a
                                ' guest's stay ("O"), whose code is a guest number.
                                If Mid(RSDispo.Fields("Uso").Value, GiornoInt, 1) = "O" Then
                                    Prosegui = 0
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            GiornoInt = GiornoInt + 1

            ' February's length is set for the current year on every pass. Other months come
            ' straight from GiorniMese.
            If MeseInt = 2 Then
                If Bisestile(AnnoInt) = 1 Then
                    GiorniMese(2) = 29
                Else
                    GiorniMese(2) = 28
                End If
            End If

            If GiornoInt > GiorniMese(MeseInt) Then
                GiornoInt = 1
                MeseInt = MeseInt + 1
                ' After December the walk moves to January of the next year.
                If MeseInt > 12 Then
                    MeseInt = 1
                    AnnoInt = AnnoInt + 1
                End If
            End If
        End While

        ' Prosegui is never set back to 1, so a single failing day makes the result 0.
        CtrlDispo1 = Prosegui

        DBDispo.Close()
    End Function
    Public TastiAgg(1, 30) As String
    ''' <summary>
    ''' Days per month, read by month number 1 to 12. Index 0 is not read here.
    ''' </summary>
    Public GiorniMese(12) As Integer

    Public FlagActiveBook As Boolean = True
    Public FlagSposta As Boolean = False
    Public FlagInverti As Boolean = False

    Public Immagine As New Bitmap(1419, 804)
    ''' <summary>
    ''' Returns Cam2's room type when a grouping line holds Cam1's type without Cam2's, and an empty
    ''' string otherwise. The groups are lines of TipiCamO.txt in the working directory, with each
    ''' type written between commas. For example, the line ",X,Y," with Cam1 of type X and Cam2 of
    ''' type Z gives "Z". Once set, the result is never cleared by a later line. A room that is not
    ''' found leaves its type empty, so the search then looks for ",," in each line.
    ''' </summary>
    Public Function TipoNuovaCamera(ByVal Cam1 As String, ByVal Cam2 As String) As String
        Dim DBTipoCam As DAO.Database
        Dim RSTipoCam As DAO.Recordset

        Dim TipoCamera1 As String = ""
        Dim TipoCamera2 As String = ""
        Dim CNuova As String = ""

        Dim Riga As String
        Dim nf As Integer

        DBTipoCam = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
        RSTipoCam = DBTipoCam.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' Both lookups match the room number within HotelRif.
        RSTipoCam.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Trim(Cam1), "'", "''") & "'")
        If Not RSTipoCam.NoMatch Then
            TipoCamera1 = RSTipoCam.Fields("TipoCamera").Value
        End If
        RSTipoCam.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Trim(Cam2), "'", "''") & "'")
        If Not RSTipoCam.NoMatch Then
            TipoCamera2 = RSTipoCam.Fields("TipoCamera").Value
        End If

        ' A type at the start or end of a line matches only when the line itself begins and ends
        ' with a comma.
        If Dir("TipiCamO.txt") > "" Then
            nf = FreeFile()
            FileOpen(nf, "TipiCamO.txt", OpenMode.Input)
            While Not EOF(nf)
                Riga = LineInput(nf)
                If InStr(Riga, "," & TipoCamera1 & ",") > 0 Then
                    If InStr(Riga, "," & TipoCamera2 & ",") = 0 Then
                        CNuova = TipoCamera2
                    End If
                End If
            End While
            FileClose(nf)
        End If

        DBTipoCam.Close()

        TipoNuovaCamera = CNuova
    End Function
    ''' <summary>
    ''' Moves room-change rows from room Cam1 to room Cam2. The row dated Data1 gets Cam2 in
    ''' NumeroCameraD, and the row dated Data2 gets Cam2 in NumeroCameraP. Only the first match of
    ''' each is changed.
    ''' </summary>
    Public Sub AggiornaCambioCamera(ByVal Cam1 As String, ByVal Cam2 As String, ByVal Data1 As String, ByVal Data2 As String)
        Dim DBCambio As DAO.Database
        Dim RSCambio As DAO.Recordset
        Dim AMG1 As String
        Dim AMG2 As String

        ' Turns dd/mm/yyyy text into the yyyymmdd form stored in DataCambio. For example, "05/03/"
        ' followed by a year becomes that year followed by "0305".
        AMG1 = Mid(Data1, 7, 4) & Mid(Data1, 4, 2) & Mid(Data1, 1, 2)
        AMG2 = Mid(Data2, 7, 4) & Mid(Data2, 4, 2) & Mid(Data2, 1, 2)

        DBCambio = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Cambio_Prenotazione.mdb")
        ' The query narrows the rows to the two dates, and the FindFirst calls below add the hotel
        ' and the room.
        RSCambio = DBCambio.OpenRecordset("Select * From Cambio_Prenotazione Where DataCambio = '" & Replace(AMG1, "'", "''") & "' or DataCambio = '" & Replace(AMG2, "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)

        RSCambio.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCameraD = '" & Replace(Cam1, "'", "''") & "' and DataCambio = '" & Replace(AMG1, "'", "''") & "'")
        If Not RSCambio.NoMatch Then
            RSCambio.Edit()
            RSCambio.Fields("NumeroCameraD").Value = Cam2
            RSCambio.Update(, False)
        End If

        RSCambio.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCameraP = '" & Replace(Cam1, "'", "''") & "' and DataCambio = '" & Replace(AMG2, "'", "''") & "'")
        If Not RSCambio.NoMatch Then
            RSCambio.Edit()
            RSCambio.Fields("NumeroCameraP").Value = Cam2
            RSCambio.Update(, False)
        End If

        DBCambio.Close()

    End Sub
    ''' <summary>
    ''' Returns 1 when booking CodiceCli's row for room CCamera has "BLK" anywhere in its Note, and
    ''' 0 otherwise. For TipoOp "O" it leaves before opening any database, so the result is the
    ''' Integer default 0.
    ''' </summary>
    Public Function CameraFissa1(ByVal TipoOp As String, ByVal CCamera As String, ByVal CodiceCli As Long) As Integer
        Dim DBPren As DAO.Database
        Dim RSPren As DAO.Recordset

        Dim FlagF As Integer

        If TipoOp = "O" Then
            Exit Function
        End If

        FlagF = 0

        DBPren = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
        RSPren = DBPren.OpenRecordset("Select * From Camere_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & CodiceCli & " and NumeroCamera = '" & Replace(CCamera, "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)

        RSPren.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & CodiceCli & " and NumeroCamera = '" & Replace(CCamera, "'", "''") & "'")
        If Not RSPren.NoMatch Then
            If InStr(RSPren.Fields("Note").Value, "BLK") > 0 Then
                FlagF = 1
            End If
        End If

        DBPren.Close()

        CameraFissa1 = FlagF

    End Function
    ''' <summary>
    ''' Returns two letters, the first for Cam1 and the second for Cam2. Each is "C" when the room's
    ''' type has Tipologia "C" in TipiCamere, and "A" otherwise. A room or type that is not found
    ''' keeps its "A", so "CA" means only Cam1's type is "C".
    ''' </summary>
    Public Function VerificaTCam(ByVal Cam1 As String, ByVal Cam2 As String) As String
        Dim Flag As String = "AA"
        Dim DBTipoCam As DAO.Database
        Dim RSTipoCam As DAO.Recordset
        Dim DBTipoCam1 As DAO.Database
        Dim RSTipoCam1 As DAO.Recordset

        DBTipoCam = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
        RSTipoCam = DBTipoCam.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        DBTipoCam1 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "TipiCamere.mdb")
        RSTipoCam1 = DBTipoCam1.OpenRecordset("TipiCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        RSTipoCam.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Cam1, "'", "''") & "'")
        If Not RSTipoCam.NoMatch Then
            ' The TipoCamera code from NumeriCamere is looked up as the Sigla key in TipiCamere.
            RSTipoCam1.FindFirst("NumeroHotel = " & HotelRif & " and Sigla = '" & RSTipoCam.Fields("TipoCamera").Value & "'")
            If Not RSTipoCam1.NoMatch Then
                If RSTipoCam1.Fields("Tipologia").Value = "C" Then
                    ' The Mid statement replaces a single character of Flag in place, leaving the
                    ' other letter untouched.
                    Mid(Flag, 1, 1) = "C"
                Else
                    Mid(Flag, 1, 1) = "A"
                End If
            End If
        End If
        RSTipoCam.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Cam2, "'", "''") & "'")
        If Not RSTipoCam.NoMatch Then
            RSTipoCam1.FindFirst("NumeroHotel = " & HotelRif & " and Sigla = '" & RSTipoCam.Fields("TipoCamera").Value & "'")
            If Not RSTipoCam1.NoMatch Then
                If RSTipoCam1.Fields("Tipologia").Value = "C" Then
                    Mid(Flag, 2, 1) = "C"
                Else
                    Mid(Flag, 2, 1) = "A"
                End If
            End If
        End If

        DBTipoCam.Close()
        DBTipoCam1.Close()
        VerificaTCam = Flag
    End Function
    ''' <summary>
    ''' Writes the stays of one booking (Tipo "P", with NP as the booking number) or of one guest
    ''' card (any other Tipo, with NP as NumeroProgressivo) to a new text file, one line per row.
    ''' CtrlVett rows 1 to 50 hold room, start, end, NP, Tipo, operation and preferences in columns
    ''' 1 to 7. Row 0 and column 0 are not used.
    ''' </summary>
    Public Sub AggiornaTebaide(ByVal NP As Long, ByVal Tipo As String, ByVal Operaz As String)
        Dim CtrlVett(50, 7) As String
        Dim k As Integer
        Dim DBPren As DAO.Database
        Dim RSPren As DAO.Recordset
        Dim DBSchedaC As DAO.Database
        Dim RSSchedaC As DAO.Recordset
        Dim nf As Integer
        Dim RigaFile As String
        Dim DataUltima As String
        Dim AMGOggi As String
        Dim DBCamere As DAO.Database
        Dim RSCamere As DAO.Recordset
        Dim NotePref As String
        Dim OperazRiga As String


        If ParamGenerali(3) = "N" Then	'no aggiornamento automatico
            Exit Sub
        End If


        ReDim CtrlVett(50, 7)

        '---------------------------------------------------------------------------------------------------
        AMGOggi = Format(Now.Year, "0000") & Format(Now.Month, "00") & Format(Now.Day, "00")

        If Tipo = "P" Then
            DBPren = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
            RSPren = DBPren.OpenRecordset("Select * From Camere_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NP, DAO.RecordsetTypeEnum.dbOpenDynaset)

            RSPren.FindFirst("NumeroPrenotazione = " & NP)
            ' FindNext with the same filter walks each room row of the booking in turn, ending
            ' when no match is left.
            While Not RSPren.NoMatch
                DataUltima = RSPren.Fields("DataArrivo").Value
                ' Both strings are yyyymmdd, so text order is date order. A stay that began
                ' earlier is written as starting today.
                If DataUltima < AMGOggi Then
                    DataUltima = AMGOggi
                End If

                k = 1
                ' Places the row in the first empty slot. Once all 50 slots are filled, further
                ' rows are dropped without notice.
                While k < 51
                    If CtrlVett(k, 1) = "" Then
                        CtrlVett(k, 1) = Trim(RSPren.Fields("NumeroCamera").Value)
                        CtrlVett(k, 2) = DataUltima
                        CtrlVett(k, 3) = Trim(RSPren.Fields("DataPartenza").Value)
                        CtrlVett(k, 4) = NP
                        CtrlVett(k, 5) = Tipo
                        CtrlVett(k, 6) = Operaz
                        ' In parentheses the field goes as a copy: Sistema writes its ByRef
                        ' argument back, which a field out of Edit refuses.
                        CtrlVett(k, 7) = Trim(Sistema((RSPren.Fields("Preferenze").Value), 0))
                        k = 51
                    Else
                        k = k + 1
                    End If
                End While

                RSPren.FindNext("NumeroPrenotazione = " & NP)
            End While

            DBPren.Close()
        Else    'Dati della Scheda Cliente
            '---------------------------------------------------------------------------------
            DBSchedaC = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
            RSSchedaC = DBSchedaC.OpenRecordset("Select * From Scheda_Cliente Where NumeroHotel = " & HotelRif & " and NumeroProgressivo = " & NP, DAO.RecordsetTypeEnum.dbOpenDynaset)

            RSSchedaC.FindFirst("NumeroProgressivo = " & NP)
            While Not RSSchedaC.NoMatch
                'Controllo se la prenotazione sia presente nel Camere_Prenotazione
                DBCamere = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
                ' The guest row's booking is looked up in Camere_Prenotazione for its preferences.
                ' This database is opened and closed again for every guest row.
                RSCamere = DBCamere.OpenRecordset("Select * From Camere_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RSSchedaC.Fields("NumeroPrenotazione").Value, DAO.RecordsetTypeEnum.dbOpenDynaset)

                RSCamere.FindFirst("NumeroPrenotazione = " & RSSchedaC.Fields("NumeroPrenotazione").Value)
                If Not RSCamere.NoMatch Then
                    NotePref = Trim(RSCamere.Fields("Preferenze").Value)
                    OperazRiga = Operaz
                Else
                    NotePref = " "
                    ' A booking without room rows is written as "Add" for this row only.
                    OperazRiga = "Add"
                End If
                DBCamere.Close()

                DataUltima = RSSchedaC.Fields("DataArrivo").Value
                If DataUltima < AMGOggi Then
                    DataUltima = AMGOggi
                End If

                k = 1
                While k < 51
                    If CtrlVett(k, 1) = "" Then
                        CtrlVett(k, 1) = Trim(RSSchedaC.Fields("NumeroCamera").Value)
                        CtrlVett(k, 2) = DataUltima
                        CtrlVett(k, 3) = Trim(RSSchedaC.Fields("DataPartenza").Value)
                        CtrlVett(k, 4) = NP
                        CtrlVett(k, 5) = Tipo
                        CtrlVett(k, 6) = OperazRiga
                        CtrlVett(k, 7) = NotePref
                        k = 51
                    Else
                        k = k + 1
                    End If
                End While

                RSSchedaC.FindNext("NumeroProgressivo = " & NP)
            End While

            DBSchedaC.Close()
        End If

        If CtrlVett(1, 1) > "" Then
            nf = FreeFile()
            ' The name is WBValuesRooms followed by year, month, day, hour, minute and second. The
            ' "00" format still writes the full four-digit year.
            FileOpen(nf, "WBValuesRooms" & Format(Now.Year, "00") & Format(Now.Month, "00") & Format(Now.Day, "00") & Format(Now.Hour, "00") & Format(Now.Minute, "00") & Format(Second(Now), "00") & ".txt", OpenMode.Output)
            k = 1
            ' Slots fill in order, so the first empty room marks the end of the list.
            While k < 51 AndAlso CtrlVett(k, 1) > ""
                ' Each line reads start,end,room,NP,Tipo,operation,preferences, followed by a
                ' trailing comma. Dates turn back from yyyymmdd into dd/mm/yyyy. Val turns the
                ' room into a number, so "0105" is written as 105.
                RigaFile = Mid(CtrlVett(k, 2), 7, 2) & "/" & Mid(CtrlVett(k, 2), 5, 2) & "/" & Mid(CtrlVett(k, 2), 1, 4) & "," & Mid(CtrlVett(k, 3), 7, 2) & "/" & Mid(CtrlVett(k, 3), 5, 2) & "/" & Mid(CtrlVett(k, 3), 1, 4) & "," & Val(CtrlVett(k, 1)) & "," & CtrlVett(k, 4) & "," & CtrlVett(k, 5) & "," & CtrlVett(k, 6) & "," & CtrlVett(k, 7) & ","
                Print(nf, RigaFile & vbCrLf)
                k = k + 1
            End While
            FileClose(nf)
        End If

    End Sub
End Module
