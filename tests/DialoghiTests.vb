Imports Xunit

' The three dialogs that the operations menu opens: SPHERA_RisInaRoom (holds and out-of-service
' periods), SPHERA_TrasfOspite (transfer of one guest) and NPax (quick check-in).
Public Class DialoghiTests
    Implements IDisposable

    Private ReadOnly F As SPHERA.SPHERA_Main

    Public Sub New()
        Prepara()
        F = Finestra()
        Camere()
        Clic(F.Button3)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ChiudiDialoghi()
    End Sub

    ' An answer that opens another dialog (a refusal): the answers after it run from their own
    ' timer, as the first one waits inside its own tick until that dialog closes.
    Private Function Poi(ByVal Risposta As Action(Of Form), ByVal ParamArray Seguenti() As Action(Of Form)) As Action(Of Form)
        Return Sub(D)
                   Rispondi(Seguenti)
                   Risposta(D)
               End Sub
    End Function

    ' Free rooms of type DBL on day k, as DisponibilitàTipi counts them.
    Private Function Libere(ByVal k As Integer) As Integer
        Dim Righe = Leggi("Disponibilita", "Select * From DisponibilitàTipi Where AMT = '" & Today.AddDays(k).ToString("yyyyMM") & "DBL'", "Libere")
        Return CInt(Val(Mid(CStr(Righe(0)), (Today.AddDays(k).Day - 1) * 5 + 1, 5)))
    End Function

    ' Tomorrow's two nights of room 101 get a hold or an out-of-service period through the dialog,
    ' then Annulla on the same nights takes it away.
    Private Sub CreaEAnnulla(ByVal Voce As String, ByVal Testo As String, ByVal Lettera As String, ByVal Controlla As Action)
        Seleziona(F, "101", 1, 2)
        Rispondi(Scrivi(Testo))
        Scegli(F, Voce)
        Assert.Equal({Lettera, Lettera, ""}, {Tipo(F, "101", 1), Tipo(F, "101", 2), Tipo(F, "101", 3)})
        Controlla()

        Seleziona(F, "101", 1, 2)
        Rispondi(Premi("Sì", "Si", "Yes"))
        Scegli(F, "Annulla")
        Assert.Equal({"", "", ""}, {Tipo(F, "101", 1), Tipo(F, "101", 2), Tipo(F, "101", 3)})
    End Sub

    <Fact>
    Public Sub UnaRiservaDiDueNottiStaSulMonitorEAnnullaLaToglie()
        CreaEAnnulla("Crea riserva", "GRUPPO", "Y",
                     Sub() Assert.Equal({"GRUPPO"}, Leggi("Generico1", "Select * From Camere_Riserva Where NumeroCamera = '101' and DataInizio = '" & Amg(1) & "' and DataFine = '" & Amg(2) & "'", "Note")))

        Assert.Empty(Leggi("Generico1", "Select * From Camere_Riserva", "NumeroCamera"))
    End Sub

    <Fact>
    Public Sub UnInagibilitaDiDueNottiTogliedueCamereLibereEAnnullaLeRende()
        CreaEAnnulla("Inserisci inagibilità", "GUASTO", "X",
                     Sub()
                         Assert.Equal({"GUASTO"}, Leggi("Generico", "Select * From Camere_Inagibili Where NumeroCamera = '101' and DataInizio = '" & Amg(1) & "' and DataFine = '" & Amg(2) & "'", "Note"))
                         Assert.Equal({2, 2, 3}, {Libere(1), Libere(2), Libere(3)})
                     End Sub)

        Assert.Empty(Leggi("Generico", "Select * From Camere_Inagibili", "NumeroCamera"))
        Assert.Equal({3, 3, 3}, {Libere(1), Libere(2), Libere(3)})
    End Sub

    ' VERDI (whose check-in wrote the room) and BLU in room 101: VERDI goes to 102 and BLU stays on
    ' 101's nights; then BLU goes to 103 and 101 is free. Two rooms stay taken.
    <Fact>
    Public Sub LOspiteTrasferitoEnellaNuovaCameraELaVecchiaMostraChiResta()
        Ospite(1, "101", "VERDI")
        Ospite(2, "101", "BLU", False)
        Clic(F.Button3)
        Seleziona(F, "101", 0, 1)
        Rispondi(Sub(D)
                     Controllo(Of ListBox)(D).SelectedIndex = 0
                     Scrivi("102")(D)
                 End Sub)
        Scegli(F, "Trasferisci singolo Ospite")

        Assert.Equal({"102"}, Leggi("Scheda_Cliente", "Select * From Scheda_Cliente Where NumeroProgressivo = 1", "NumeroCamera"))
        Assert.Equal({"1", "1", "", "2", "2"}, {Numero(F, "102", 0), Numero(F, "102", 1), Numero(F, "102", 2), Numero(F, "101", 0), Numero(F, "101", 1)})
        Assert.Equal({1, 1, 3}, {Libere(0), Libere(1), Libere(2)})

        Seleziona(F, "101", 0, 1)
        Rispondi(Scrivi("103"))
        Scegli(F, "Trasferisci singolo Ospite")

        Assert.Equal({"2", "2", "", ""}, {Numero(F, "103", 0), Numero(F, "103", 1), Numero(F, "101", 0), Numero(F, "101", 1)})
        Assert.Equal({1, 1, 3}, {Libere(0), Libere(1), Libere(2)})
    End Sub

    ' A hold without a name and a transfer to a room the hotel does not have are refused with a
    ' message; the dialog stays open and its Cancel changes nothing.
    <Fact>
    Public Sub NomeVuotoECameraInesistenteSonoRifiutati()
        Ospite(1, "101", "VERDI")
        Clic(F.Button3)
        Seleziona(F, "103", 1, 2)
        Rispondi(Poi(Scrivi("  "), Premi("OK"), Premi("Annulla")))
        Scegli(F, "Crea riserva")
        Assert.Empty(Leggi("Generico1", "Select * From Camere_Riserva", "NumeroCamera"))
        Assert.Equal("", Tipo(F, "103", 1))

        Seleziona(F, "101", 0, 1)
        Rispondi(Poi(Scrivi("999"), Premi("OK"), Premi("Annulla")))
        Scegli(F, "Trasferisci singolo Ospite")
        Assert.Equal({"101"}, Leggi("Scheda_Cliente", "Select * From Scheda_Cliente Where NumeroProgressivo = 1", "NumeroCamera"))
    End Sub

    <Fact>
    Public Sub AnnullaInNPaxNonFaIlCheckIn()
        Prenota(7, "101", "ROSSI")
        Clic(F.Button3)
        Seleziona(F, "101", 1, 2)
        Rispondi(Premi("Annulla"))
        Scegli(F, "Check-in veloce")

        Assert.Empty(Leggi("Scheda_Cliente", "Select * From Scheda_Cliente", "NomeCliente"))
        Assert.Equal({"C"}, Leggi("Camere_Prenotazione", "Select * From Camere_Prenotazione", "TipoPrenotazione"))
    End Sub

    ' A quick check-in in hotel 2 bills the booking's regular company (kept under hotel 1) with its
    ' address.
    <Fact>
    Public Sub CheckInVeloceInUnAltroHotelIntestaLaDittaAbituale()
        SPHERA.HotelRif = 2
        Aggiungi("DitteAbituali", "DitteAbituali", "NumeroHotel", 1, "Codice", 4, "RagioneSociale", "ACME", "Indirizzo", "VIA ROMA 1", "CAP", "00100", "Localita", "ROMA", "Provincia", "RM", "Nazione", "I", "PartitaIva", "01234567890", "CodiceFiscale", "01234567890", "CodicePA", "ABC123", "SPPA", "N", "EMailPec", "")
        Aggiungi("Scheda_Prenotazione", "Scheda_Prenotazione", "NumeroHotel", 2, "NumeroPrenotazione", 7, "TipoPrenotazione", "C", "NomeCliente", "ROSSI", "Ditta", "ACME", "Agenzia", "", "CodiceDitta", 4, "CodiceAgenzia", 0, "CodiceAgente", 0, "Commento", "", "EMail", "", "NVoucher", "", "TipoCliente", "", "OraArrivo", "", "OffertaS", "", "Pagamento", "", "ContoExtra", 0)

        SPHERA.CheckInVeloce(7, "201", 1, Giorno(1), Giorno(3))

        Assert.Equal({"VIA ROMA 1"}, Leggi("Ditta_Intestataria", "Select * From Ditta_Intestataria Where NumeroHotel = 2", "Indirizzo"))
    End Sub

    ' A guest written on the plan (as a check-in does) takes a room on each night, the 1st of the
    ' next month too; a code without a guest, or a guest without a room, changes no count.
    <Fact>
    Public Sub UnOspiteTogliUnaCameraOgniNotteAncheIlPrimoDelMese()
        Dim k As Integer = DateSerial(Today.Year, Today.Month + 1, 0).Subtract(Today).Days
        Aggiungi("Scheda_Cliente", "Scheda_Cliente", "NumeroHotel", 1, "NumeroProgressivo", 5, "NumeroCamera", "101", "DataArrivo", Amg(k), "DataPartenza", Amg(k + 2), "NomeCliente", "VERDI", "Partito", "N", "CodiceAgenzia", 0, "TipoCliente", "", "Commento", "", "NumeroPrenotazione", 0, "CodiceClienteAbituale", 0)
        Aggiungi("Scheda_Cliente", "Scheda_Cliente", "NumeroHotel", 1, "NumeroProgressivo", 6, "NumeroCamera", "", "DataArrivo", Amg(k), "DataPartenza", Amg(k + 2), "NomeCliente", "BLU", "Partito", "N", "CodiceAgenzia", 0, "TipoCliente", "", "Commento", "", "NumeroPrenotazione", 0, "CodiceClienteAbituale", 0)

        SPHERA.AggDispoMonO("O", 5, 1)
        Assert.Equal({2, 2}, {Libere(k), Libere(k + 1)})

        SPHERA.AggDispoMonO("O", 99, 1)
        SPHERA.AggDispoMonO("O", 6, 1)
        Assert.Equal({2, 2}, {Libere(k), Libere(k + 1)})
    End Sub
End Class
