Imports System.IO
Imports Xunit

' The operations menu of the booking calendar (right click on DataGridView1, then an entry of
' ListBox2), on bookings that the program's own AggDispoMon writes on the monitor.
Public Class MenuTests
    Implements IDisposable

    Private ReadOnly F As SPHERA.SPHERA_Main

    ' The routines need the month lengths that Load sets, so the window opens first and its
    ' calendar is shown again (Button3) once booking 7 is in.
    Public Sub New()
        Prepara()
        F = Finestra()
        Camere()
        Prenota(7, "101", "ROSSI")
        Clic(F.Button3)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ChiudiDialoghi()
        For Each F As String In Directory.GetFiles(".", "WBValuesRooms*.txt").Concat({"TipiCamO.txt", "IMPOSTAZIONI/1Parametri.txt"})
            File.Delete(F)
        Next
    End Sub

    <Fact>
    Public Sub TastoDestroApreIlMenuConLeSueTrediciVoci()
        Seleziona(F, "101", 1, 1)
        Assert.False(F.ListBox2.Visible)

        Evento(F.DataGridView1, "OnMouseClick", New MouseEventArgs(MouseButtons.Right, 1, 200, 200, 0))

        Assert.True(F.ListBox2.Visible)
        Assert.Equal({"Crea riserva", "Inserisci inagibilità", "Prenotazione veloce", "Nuova prenotazione", "Trasferisci singolo Ospite", "Modifica", "Annulla", "Sposta", "Inverti", "Check-in", "Pre Check-in", "Check-in veloce", "Accedi al conto"}, F.ListBox2.Items.Cast(Of String)())
    End Sub

    ' Two selected nights of booking 7 give its first day and a departure two days later.
    <Theory>
    <InlineData("Nuova prenotazione", "Preno_ins")>
    <InlineData("Modifica", "Preno_pass")>
    <InlineData("Annulla", "Preno_canc")>
    <InlineData("Check-in", "Checkin_ins")>
    <InlineData("Accedi al conto", "Conto_ins")>
    Public Sub LaVoceScriveIlFileDiPassaggioEAvviaIlNucleo(ByVal Voce As String, ByVal Nome As String)
        Seleziona(F, "101", 1, 2)
        If Voce = "Annulla" Then Rispondi(Premi("Sì", "Si", "Yes"))

        Dim Avviato As Boolean = Avvia("HCoreManager.exe", Sub() Scegli(F, Voce))

        Assert.Equal({"7", "101", Giorno(1), Giorno(3)}, File.ReadAllLines(Nome & "1.txt").Select(Function(R) R.Trim()))
        Assert.True(Avviato)
    End Sub

    <Fact>
    Public Sub PreCheckInCreaGliOspitiEUnSecondoAvvisaEPassaAlCheckIn()
        Seleziona(F, "101", 1, 2)
        Rispondi(Premi("OK"))
        Scegli(F, "Pre Check-in")
        Assert.Equal({"ROSSI 1", "ROSSI 2"}, Leggi("Scheda_Cliente", "Select * From Scheda_Cliente Where NumeroPrenotazione = 7 and NumeroCamera = '101' and DataArrivo = '" & Amg(1) & "' and DataPartenza = '" & Amg(3) & "'", "NomeCliente"))
        Assert.False(File.Exists("Checkin_ins1.txt"))

        Rispondi(Premi("OK"))
        Scegli(F, "Pre Check-in")

        Assert.Equal(2, Leggi("Scheda_Cliente", "Select * From Scheda_Cliente", "NomeCliente").Count)
        Assert.Equal({"7", "101", Giorno(1), Giorno(3)}, File.ReadAllLines("Checkin_ins1.txt").Select(Function(R) R.Trim()))
    End Sub

    <Fact>
    Public Sub SpostaPoiUnClicSuUnAltraCameraViPortaLaPrenotazione()
        Seleziona(F, "101", 1, 2)
        Scegli(F, "Sposta")
        Clicca(F, "103", 1)

        Assert.Equal({"103"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione Where NumeroPrenotazione = 7", "NumeroCamera"))
        Assert.Equal({"7", "7", ""}, {Numero(F, "103", 1), Numero(F, "103", 2), Numero(F, "101", 1)})

        ' A workstation written with a leading zero: the move file is read under the name it was written.
        Environment.SetEnvironmentVariable("PCLocal", "01")
        Seleziona(F, "103", 1, 2)
        Scegli(F, "Sposta")
        Clicca(F, "102", 1)

        Assert.Equal({"102"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione Where NumeroPrenotazione = 7", "NumeroCamera"))
        Assert.False(File.Exists("Book01.pss"))
    End Sub

    ' The selection takes in night 3, where booking 7 already stays in 103: the nights of the same
    ' booking are no clash.
    <Fact>
    Public Sub SpostaSulleNottiDellaStessaPrenotazioneLaPorta()
        Stanza(7, "103", 3, 5)
        SPHERA.AggDispoMon("P", 7, 1)
        Clic(F.Button3)
        Seleziona(F, "101", 1, 3)
        Scegli(F, "Sposta")
        Clicca(F, "103", 1)

        Assert.Equal({"103", "103"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione Where NumeroPrenotazione = 7", "NumeroCamera"))
    End Sub

    ' Hotel 2 has a room 104 of type DBL too: hotel 1's 104 is a SUI, which the move asks about.
    <Fact>
    Public Sub SpostaInUnaCameraDiAltroTipoLoChiedeAncheSeUnAltroHotelHaLoStessoNumero()
        File.WriteAllText("TipiCamO.txt", ",DBL," & vbCrLf)
        Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 2, "NumeroCamera", "104", "TipoCamera", "DBL", "PostiLetto", 2, "TipoCamera1", "", "Attributi", "")
        Aggiungi("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "SUI", "Tipologia", "C", "Quantita", 1)
        Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 1, "NumeroCamera", "104", "TipoCamera", "SUI", "PostiLetto", 2, "TipoCamera1", "", "Attributi", "")
        Clic(F.Button3)
        Seleziona(F, "101", 1, 2)
        Scegli(F, "Sposta")
        Rispondi(Premi("No"))
        Clicca(F, "104", 1)

        Assert.Equal({"101"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione Where NumeroPrenotazione = 7", "NumeroCamera"))
    End Sub

    ' With the export on (setting 3), a move of one of the fifty rooms of a booking writes them all,
    ' one a line.
    <Fact>
    Public Sub SpostaDiUnaPrenotazioneDiCinquantaCamereLeEsportaTutte()
        File.WriteAllText("IMPOSTAZIONI/1Parametri.txt", "S,3,Aggiornamento automatico," & vbCrLf)
        For N As Integer = 201 To 249
            Stanza(7, CStr(N), 1, 3)
        Next
        Clic(F.Button3)
        Seleziona(F, "101", 1, 2)
        Scegli(F, "Sposta")
        Clicca(F, "103", 1)

        Assert.Equal(50, File.ReadAllLines(Directory.GetFiles(".", "WBValuesRooms*.txt").Single()).Length)
    End Sub

    ' A settings file without setting 3 leaves the export off.
    <Fact>
    Public Sub SpostaSenzaLImpostazioneDellEsportazioneNonEsporta()
        File.WriteAllText("IMPOSTAZIONI/1Parametri.txt", "S,1,Colloquio PC," & vbCrLf)
        Seleziona(F, "101", 1, 2)
        Scegli(F, "Sposta")
        Clicca(F, "103", 1)

        Assert.Equal({"103"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione Where NumeroPrenotazione = 7", "NumeroCamera"))
        Assert.Empty(Directory.GetFiles(".", "WBValuesRooms*.txt"))
    End Sub

    <Fact>
    Public Sub SpostaDiUnOspitePortaLeSueNottiNellaCameraCliccata()
        Ospite(3, "102", "GIALLI")
        Clic(F.Button3)
        Seleziona(F, "102", 0, 2)
        Scegli(F, "Sposta")
        Clicca(F, "103", 0)

        Assert.Equal({"103"}, Leggi("Scheda_Cliente", "Select * From Scheda_Cliente Where NumeroProgressivo = 3", "NumeroCamera"))
        Assert.Equal({"3", "3", "", ""}, {Numero(F, "103", 0), Numero(F, "103", 1), Numero(F, "102", 0), Numero(F, "102", 1)})

        ' Refused: 102 now holds NERI, beside a guest of booking 3 (the moving guest's number).
        Ospite(4, "102", "NERI")
        Aggiungi("Scheda_Cliente", "Scheda_Cliente", "NumeroHotel", 1, "NumeroProgressivo", 5, "NumeroCamera", "102", "DataArrivo", Amg(0), "DataPartenza", Amg(2), "NomeCliente", "BIANCHI", "Partito", "N", "CodiceAgenzia", 0, "TipoCliente", "", "Commento", "", "NumeroPrenotazione", 3, "CodiceClienteAbituale", 0)
        Clic(F.Button3)
        Seleziona(F, "103", 0, 2)
        Scegli(F, "Sposta")
        Clicca(F, "102", 0)

        Assert.Equal({"103"}, Leggi("Scheda_Cliente", "Select * From Scheda_Cliente Where NumeroProgressivo = 3", "NumeroCamera"))
    End Sub

    ' A room of booking 11 drawn from an allotment of type SGL (one room): the SGL month row that
    ' its counts create holds the one SGL room free, not the three DBL ones.
    <Fact>
    Public Sub UnaCameraDaAllotmentDiAltroTipoCreaLaRigaDelSuoTipo()
        Aggiungi("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "SGL", "Tipologia", "C", "Quantita", 1)
        Aggiungi("RifAllot_Prenotazione", "RifAllot_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", 11, "NumeroCamera", "102", "TipoCameraAll", "SGL")
        Prenota(11, "102", "VERDI", Stato:="D")

        Dim Libere As String = Leggi("Disponibilita", "Select * From DisponibilitàTipi Where AMT = '" & Left(Amg(1), 6) & "SGL'", "Libere").Single()
        Assert.Equal("    1", Left(Libere, 5))
    End Sub

    ' ROSSI for the nights of the 12th and 13th of January, then NERI for the 10th and 11th: NERI's
    ' last piece of name, "RI", keeps its 3 characters, so ROSSI's nights stay in place.
    <Fact>
    Public Sub UnNomeCortoNonSpostaLeNottiDopo()
        Dim Anno As Integer = Today.Year + 1
        Prenota(12, "103", "ROSSI", (DateSerial(Anno, 1, 12) - Today).Days, (DateSerial(Anno, 1, 14) - Today).Days)
        Prenota(13, "103", "NERI", (DateSerial(Anno, 1, 10) - Today).Days, (DateSerial(Anno, 1, 12) - Today).Days)

        Assert.Equal(" NERI  ROSSI", Mid(Leggi("Disponibilita", "Select * From Monitor Where AMC = '" & Anno & "01103'", "Cliente").Single(), 28, 12))
    End Sub

    ' Card 3 has a row of no booking, then a row of booking 7: the export of its move adds the first
    ' and changes the second.
    <Fact>
    Public Sub SpostaDiUnOspiteEsportaComeAggiuntaSoloLaRigaSenzaPrenotazione()
        File.WriteAllText("IMPOSTAZIONI/1Parametri.txt", "S,3,Aggiornamento automatico," & vbCrLf)
        Ospite(3, "102", "GIALLI")
        Aggiungi("Scheda_Cliente", "Scheda_Cliente", "NumeroHotel", 1, "NumeroProgressivo", 3, "NumeroCamera", "102", "DataArrivo", Amg(0), "DataPartenza", Amg(2), "NomeCliente", "ROSSI", "Partito", "N", "CodiceAgenzia", 0, "TipoCliente", "", "Commento", "", "NumeroPrenotazione", 7, "CodiceClienteAbituale", 0)
        Clic(F.Button3)
        Seleziona(F, "102", 0, 2)
        Scegli(F, "Sposta")
        Clicca(F, "103", 0)

        Assert.Equal({"Add", "Mod"}, File.ReadAllLines(Directory.GetFiles(".", "WBValuesRooms*.txt").Single()).Select(Function(R) R.Split(","c)(5)))
    End Sub

    <Fact>
    Public Sub InvertiPoiUnClicSuUnAltraPrenotazioneScambiaLeCamere()
        Prenota(8, "102", "BIANCHI")
        Clic(F.Button3)
        Seleziona(F, "101", 1, 2)
        Scegli(F, "Inverti")
        Clicca(F, "102", 2)

        Assert.Equal({"102"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione Where NumeroPrenotazione = 7", "NumeroCamera"))
        Assert.Equal({"101"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione Where NumeroPrenotazione = 8", "NumeroCamera"))
        Assert.Equal({"8", "8", "7", "7"}, {Numero(F, "101", 1), Numero(F, "101", 2), Numero(F, "102", 1), Numero(F, "102", 2)})

        ' Refused: the clicked stay (9, three nights) does not fit in 102, taken by 10 on its third.
        Prenota(9, "103", "VERDI", 1, 4)
        Prenota(10, "102", "NERI", 3, 5)
        Clic(F.Button3)
        Seleziona(F, "102", 1, 2)
        Scegli(F, "Inverti")
        Clicca(F, "103", 1)

        Assert.Equal({"103"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione Where NumeroPrenotazione = 9", "NumeroCamera"))
        Assert.Equal({"102"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione Where NumeroPrenotazione = 7", "NumeroCamera"))
        Assert.Equal({"7", "10", "9"}, {Numero(F, "102", 1), Numero(F, "102", 3), Numero(F, "103", 3)})

        ' A workstation written with a leading zero: the book file is read under the name it was written.
        Environment.SetEnvironmentVariable("PCLocal", "01")
        Seleziona(F, "101", 1, 2)
        Scegli(F, "Inverti")
        Clicca(F, "102", 2)

        Assert.Equal({"101"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione Where NumeroPrenotazione = 7", "NumeroCamera"))
        Assert.False(File.Exists("Book01.pss"))
    End Sub

    <Fact>
    Public Sub UnUtenteBloccatoNonPuoAnnullare()
        SPHERA.Utente_blocco_c = 1
        Seleziona(F, "101", 1, 2)
        Rispondi(Premi("OK", "Sì", "Si", "Yes"))
        Scegli(F, "Annulla")

        Assert.False(File.Exists("Preno_canc1.txt"))
        Assert.Equal("7", Numero(F, "101", 1))
    End Sub

End Class

' What both test files put on the calendar of today (DataRif): rooms, bookings and guests, through
' the program's own availability routines, and the user's ways of reaching the grid.
Friend Module Calendario
    ' Day k from today, as the program writes it (dd/mm/yyyy) and stores it (yyyymmdd).
    Public Function Giorno(ByVal k As Integer) As String
        Return Today.AddDays(k).ToString("dd/MM/yyyy")
    End Function

    Public Function Amg(ByVal k As Integer) As String
        Return Today.AddDays(k).ToString("yyyyMMdd")
    End Function

    ' Rooms 101, 102 and 103 with two beds, of type DBL (three rooms, shown on the calendar).
    Public Sub Camere()
        Aggiungi("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "DBL", "Tipologia", "C", "Quantita", 3)
        For Each N As String In {"101", "102", "103"}
            Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 1, "NumeroCamera", N, "TipoCamera", "DBL", "PostiLetto", 2, "TipoCamera1", "", "Attributi", "")
        Next
        Aggiungi("Contatori", "Contatori", "NumeroHotel", 1, "ClientiCasa", 0)
    End Sub

    ' A booking for two in a room, confirmed unless Stato says otherwise, from tomorrow for two nights.
    Public Sub Prenota(ByVal Numero As Integer, ByVal Camera As String, ByVal Nome As String, Optional ByVal Dal As Integer = 1, Optional ByVal Al As Integer = 3, Optional ByVal Stato As String = "C")
        Aggiungi("Scheda_Prenotazione", "Scheda_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", Numero, "TipoPrenotazione", Stato, "NomeCliente", Nome, "Ditta", "", "Agenzia", "", "DataScadenza", "", "CodiceCliente", 0, "Commento", "", "CodiceAgenzia", 0, "CodiceDitta", 0, "CodiceAllotment", 0, "CodiceAgente", 0, "EMail", "", "NVoucher", "", "TipoCliente", "", "OraArrivo", "", "OffertaS", "", "Pagamento", "", "ContoExtra", 0)
        Stanza(Numero, Camera, Dal, Al, Stato)
        SPHERA.AggDispoMon("P", Numero, 1)
    End Sub

    ' A room of a booking for two, from day Dal to day Al.
    Public Sub Stanza(ByVal Numero As Integer, ByVal Camera As String, ByVal Dal As Integer, ByVal Al As Integer, Optional ByVal Stato As String = "C")
        Aggiungi("Camere_Prenotazione", "Camere_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", Numero, "DataArrivo", Amg(Dal), "DataPartenza", Amg(Al), "TipoCamera", "DBL", "TipoCameraOrig", "DBL", "QuantitàCamere", 1, "NumeroCamera", Camera, "Trattamento", "BB", "NumeroPersone", 2, "DataRegistrazione", Amg(0), "DataModifica", Amg(0), "OraRegistrazione", "", "TipoPrenotazione", Stato, "Note", "", "Prezzo", 100, "GiorniTariffa", 2, "OffertaS", "", "CodiceAllotment", 0, "Food", 1, "Beverage", 1, "Allestimento", "", "Preferenze", "")
    End Sub

    ' A guest in a room from today for two nights; the first guest of a room (Capo) writes it on
    ' the plan, as a check-in does.
    Public Sub Ospite(ByVal Progressivo As Integer, ByVal Camera As String, ByVal Nome As String, Optional ByVal Capo As Boolean = True)
        Aggiungi("Scheda_Cliente", "Scheda_Cliente", "NumeroHotel", 1, "NumeroProgressivo", Progressivo, "NumeroCamera", Camera, "DataArrivo", Amg(0), "DataPartenza", Amg(2), "NomeCliente", Nome, "Partito", "N", "CodiceAgenzia", 0, "TipoCliente", "", "Commento", "", "NumeroPrenotazione", 0, "CodiceClienteAbituale", 0)
        If Capo Then SPHERA.AggDispoMonO("O", Progressivo, 1)
    End Sub

    ' The menu's dialogs are default instances that ShowDialog leaves undisposed: they are disposed
    ' with the window, not left to the finalizer at the end of the run (which fails there).
    Public Sub ChiudiDialoghi()
        SPHERA.My.MyProject.Forms.SPHERA_RisInaRoom = Nothing
        SPHERA.My.MyProject.Forms.SPHERA_TrasfOspite = Nothing
        SPHERA.My.MyProject.Forms.NPax = Nothing
        Chiudi()
    End Sub

    ' The grid's row of a room and column of day k.
    Public Function Riga(ByVal F As SPHERA.SPHERA_Main, ByVal Camera As String) As Integer
        For Each R As DataGridViewRow In F.DataGridView1.Rows
            If (R.Cells(0).Value & "").ToString().Trim() = Camera Then Return R.Index
        Next
        Throw New ArgumentException("Camera assente: " & Camera)
    End Function

    Public Function Colonna(ByVal k As Integer) As Integer
        Return SPHERA.start_col_calen + 1 + k
    End Function

    ' The booking number and the type letter the calendar shows on day k of a room.
    Public Function Numero(ByVal F As SPHERA.SPHERA_Main, ByVal Camera As String, ByVal k As Integer) As String
        Return SPHERA.TabBooking(Riga(F, Camera), Colonna(k)).Trim()
    End Function

    Public Function Tipo(ByVal F As SPHERA.SPHERA_Main, ByVal Camera As String, ByVal k As Integer) As String
        Return SPHERA.TabBookingT(Riga(F, Camera), Colonna(k)).Trim()
    End Function

    ' Nights of a room selected with the left button from day k, the first being the current cell.
    Public Sub Seleziona(ByVal F As SPHERA.SPHERA_Main, ByVal Camera As String, ByVal k As Integer, ByVal Notti As Integer)
        Dim G As DataGridView = F.DataGridView1
        G.CurrentCell = G(Colonna(k), Riga(F, Camera))
        G.ClearSelection()
        For i As Integer = 0 To Notti - 1
            G(Colonna(k + i), Riga(F, Camera)).Selected = True
        Next
    End Sub

    ' A right click on the grid opens the menu; then a click on one of its entries.
    Public Sub Scegli(ByVal F As SPHERA.SPHERA_Main, ByVal Voce As String)
        Evento(F.DataGridView1, "OnMouseClick", New MouseEventArgs(MouseButtons.Right, 1, 200, 200, 0))
        Assert.True(F.ListBox2.Visible)
        F.ListBox2.SelectedIndex = F.ListBox2.Items.IndexOf(Voce)
        Clic(F.ListBox2)
    End Sub

    ' A left click on day k of a room (the second click of Sposta and Inverti).
    Public Sub Clicca(ByVal F As SPHERA.SPHERA_Main, ByVal Camera As String, ByVal k As Integer)
        Dim G As DataGridView = F.DataGridView1
        G.CurrentCell = G(Colonna(k), Riga(F, Camera))
        G.ClearSelection()
        G.CurrentCell.Selected = True
        Evento(G, "OnCellMouseClick", New DataGridViewCellMouseEventArgs(Colonna(k), Riga(F, Camera), 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
    End Sub
End Module
