Imports System.Drawing
Imports System.IO
Imports Xunit

' Rebuild of the availability, print, help and backup.
Public Class ServiziTests
    Implements IDisposable

    Private ReadOnly F As SPHERA.SPHERA_Main

    Public Sub New()
        Prepara()
        F = Finestra()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete("IMPOSTAZIONI/1Parametri.txt")
        Chiudi()
    End Sub

    ' The text of an open MsgBox: Mono's message box paints it, from this field.
    Private Function Messaggio(ByVal Dialogo As Form) As String
        Return CStr(Dialogo.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Dialogo))
    End Function

    ' Day N of next month as the archives write it.
    Private Function Giorno(ByVal N As Integer) As String
        Return Format(DateSerial(Now.Year, Now.Month + 1, N), "yyyyMMdd")
    End Function

    ' Room 101 (one of two DBL): guest BIANCHI in it for the nights of the 10th to the 12th of next
    ' month, then NERI's booking for the 13th and 14th, a hold on the 17th and an out-of-service
    ' period on the 20th and 21st. The month row on the room plan is blank. Two runs give the same.
    <Fact>
    Public Sub RipristinoRiscriveIGiorniDaPrenotazioniEOspiti()
        Aggiungi("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "DBL", "Tipologia", "C", "Quantita", 2)
        Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 1, "NumeroCamera", "101", "TipoCamera", "DBL")
        Aggiungi("Scheda_Cliente", "Scheda_Cliente", "NumeroHotel", 1, "NumeroProgressivo", 5, "NumeroCamera", "101", "NomeCliente", "BIANCHI", "Partito", "N",
                 "DataArrivo", Giorno(10), "DataPartenza", Giorno(13), "CodiceAgenzia", 0, "TipoCliente", " ", "Commento", " ")
        Aggiungi("Scheda_Prenotazione", "Scheda_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", 7, "TipoPrenotazione", "C", "NomeCliente", "NERI",
                 "Ditta", " ", "Agenzia", " ", "DataScadenza", " ", "Commento", " ", "CodiceAgenzia", 0, "CodiceDitta", 0, "CodiceAllotment", 0)
        Aggiungi("Camere_Prenotazione", "Camere_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", 7, "TipoPrenotazione", "C", "TipoCamera", "DBL",
                 "NumeroCamera", "101", "QuantitàCamere", 1, "NumeroPersone", 2, "DataArrivo", Giorno(13), "DataPartenza", Giorno(15))
        Dim Mese As String = Left(Giorno(1), 6)
        Aggiungi("Disponibilita", "Monitor", "NumeroHotel", 1, "AMC", Mese & "101", "Uso", Space(31), "Codice", Space(155),
                 "Cliente", Space(93), "Red", Space(93), "Green", Space(93), "Blue", Space(93))
        Aggiungi("Generico1", "Camere_Riserva", "NumeroHotel", 1, "NumeroCamera", "101", "DataInizio", Giorno(17), "DataFine", Giorno(17), "Note", "GRUPPO")
        Aggiungi("Generico", "Camere_Inagibili", "NumeroHotel", 1, "NumeroCamera", "101", "DataInizio", Giorno(20), "DataFine", Giorno(21), "Note", "GUASTO")

        For Volta As Integer = 1 To 2
            Clic(F.Button11)

            Dim Monitor As String = "Select * From Monitor Where AMC = '" & Mese & "101'"
            Assert.Equal(Space(9) & "OOOCC  Y  XX" & Space(10), Leggi("Disponibilita", Monitor, "Uso").Single())
            Assert.Equal(Space(45) & "    5    5    5    7    7", Left(Leggi("Disponibilita", Monitor, "Codice").Single(), 70))
            Assert.Equal(Space(27) & " BIANCHI  NERI ", Left(Leggi("Disponibilita", Monitor, "Cliente").Single(), 42))
            Dim Libere As String = Leggi("Disponibilita", "Select * From DisponibilitàTipi Where AMT = '" & Mese & "DBL'", "Libere").Single()
            Assert.Equal("    1    1    1    1    1    2    2    2    2    2    1    1", Mid(Libere, 46, 60))
        Next
    End Sub

    ' Setting 52 "S" (no rooming list on the plan): NERI's booking shows its holder, not VERDI of
    ' the room's guest list.
    <Fact>
    Public Sub RipristinoColParametro52MostraIlTitolareDellaPrenotazione()
        File.WriteAllLines("IMPOSTAZIONI/1Parametri.txt", {"S,52,", "N,90,"})
        Aggiungi("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "DBL", "Tipologia", "C", "Quantita", 2)
        Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 1, "NumeroCamera", "101", "TipoCamera", "DBL")
        Aggiungi("Scheda_Prenotazione", "Scheda_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", 7, "TipoPrenotazione", "C", "NomeCliente", "NERI",
                 "Ditta", " ", "Agenzia", " ", "DataScadenza", " ", "Commento", " ", "CodiceAgenzia", 0, "CodiceDitta", 0, "CodiceAllotment", 0)
        Aggiungi("Camere_Prenotazione", "Camere_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", 7, "TipoPrenotazione", "C", "TipoCamera", "DBL",
                 "NumeroCamera", "101", "QuantitàCamere", 1, "NumeroPersone", 2, "DataArrivo", Giorno(13), "DataPartenza", Giorno(15))
        Aggiungi("ListaClienti_Prenotazione", "ListaClienti_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", 7, "NumeroCamera", "101", "NomeCliente", "VERDI")

        Clic(F.Button11)

        Assert.Equal(" NERI ", Mid(Leggi("Disponibilita", "Select * From Monitor Where AMC = '" & Left(Giorno(1), 6) & "101'", "Cliente").Single(), 37, 6))
    End Sub

    ' "Mantiene le camere partite": NERI, departed, is kept on the plan of 101 (guests) and 102
    ' (guests' history) for the 10th and 11th, each day three characters of " NERI ", the row at
    ' its full length.
    <Fact>
    Public Sub RipristinoMantieneLeCamerePartite()
        File.WriteAllLines("IMPOSTAZIONI/1Parametri.txt", {"S,Mantiene le camere partite,"})
        Aggiungi("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "DBL", "Tipologia", "C", "Quantita", 2)
        For Each Camera As String In {"101", "102"}
            Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 1, "NumeroCamera", Camera, "TipoCamera", "DBL")
            Aggiungi(If(Camera = "101", "Scheda_Cliente", "SchedaStoricoClienti"), "Scheda_Cliente", "NumeroHotel", 1, "NumeroProgressivo", 5, "NumeroCamera", Camera, "NomeCliente", "NERI", "Partito", "S",
                     "DataArrivo", Giorno(10), "DataPartenza", Giorno(12), "DataPartenzaReale", Giorno(12), "CodiceAgenzia", 0, "TipoCliente", " ", "Commento", " ")
        Next

        Clic(F.Button11)

        For Each Camera As String In {"101", "102"}
            Dim Cliente As String = Leggi("Disponibilita", "Select * From Monitor Where AMC = '" & Left(Giorno(1), 6) & Camera & "'", "Cliente").Single()
            Assert.Equal(Space(27) & " NERI " & Space(60), Cliente)
        Next
    End Sub

    <Fact>
    Public Sub RipristinoSiFermaSuUnaPrenotazioneConUnaDataImpossibile()
        Aggiungi("Scheda_Prenotazione", "Scheda_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", 8, "TipoPrenotazione", "C", "NomeCliente", "NERI",
                 "Ditta", " ", "Agenzia", " ", "DataScadenza", " ", "Commento", " ", "CodiceAgenzia", 0, "CodiceDitta", 0, "CodiceAllotment", 0)
        Aggiungi("Camere_Prenotazione", "Camere_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", 8, "TipoPrenotazione", "C", "TipoCamera", "DBL",
                 "NumeroCamera", "101", "QuantitàCamere", 1, "NumeroPersone", 2, "DataArrivo", Now.Year + 1 & "0231", "DataPartenza", Now.Year + 1 & "0302")
        Dim Testo As String = Nothing
        Rispondi(Sub(D)
                     Testo = Messaggio(D)
                     Premi("OK")(D)
                 End Sub)

        Clic(F.Button11)

        Assert.Equal("Errore riscontrato nella Prenotazione n. 8", Testo)
        Assert.Empty(Leggi("Disponibilita", "Select * From Monitor", "AMC"))
    End Sub

    ' The page gets the calendar as the grid draws itself, and the same picture is kept as a BMP.
    <Fact>
    Public Sub StampaDisegnaIlCalendarioESalvaBook()
        File.Delete("IMMAGINI/Book1.BMP")
        Dim W As Integer = F.DataGridView1.Width, H As Integer = F.DataGridView1.Height
        Dim Pagina As New Bitmap(W, H), Griglia As New Bitmap(W, H)
        Using G As Graphics = Graphics.FromImage(Pagina)
            Evento(F.PrintDocument1, "OnPrintPage", New Printing.PrintPageEventArgs(G, New Rectangle(0, 0, W, H), New Rectangle(0, 0, W, H), New Printing.PageSettings()))
        End Using
        F.DataGridView1.DrawToBitmap(Griglia, New Rectangle(0, 0, W, H))

        Using Foto As New Bitmap("IMMAGINI/Book1.BMP")
            Assert.Equal(New Size(W, H), Foto.Size)
            For X As Integer = 5 To W - 5 Step 50
                For Y As Integer = 5 To H - 5 Step 50
                    Assert.Equal({Griglia.GetPixel(X, Y).ToArgb(), Griglia.GetPixel(X, Y).ToArgb()}, {Foto.GetPixel(X, Y).ToArgb(), Pagina.GetPixel(X, Y).ToArgb()})
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AiutoMostraIlFileDiHelpRigaPerRiga()
        Dim Titolo As String = Nothing, Testo As String = Nothing
        Rispondi(Sub(D)
                     Titolo = D.Text
                     Testo = Messaggio(D)
                     Premi("OK")(D)
                 End Sub)

        Clic(F.Button13)

        Assert.Equal("Informazioni di supporto", Titolo)
        Assert.Equal(String.Concat(File.ReadAllLines("HELP/SPHERA_Main.txt").Select(Function(R) R & vbCrLf)), Testo)
    End Sub

    ' The backup program here is a script that leaves a file beside itself.
    <Fact>
    Public Sub BackupAvviaIlProgrammaIndicato()
        Dim Programma As String = NuovaCartella() & "backup.sh"
        File.WriteAllText(Programma, "#!/bin/sh" & vbLf & "touch """ & Programma & ".fatto""" & vbLf)
        Process.Start("chmod", "+x " & Programma).WaitForExit()
        Rispondi(Scrivi(Programma))

        Clic(F.Button14)

        Dim Limite As Date = Now.AddSeconds(10)
        While Not File.Exists(Programma & ".fatto") And Now < Limite
            Threading.Thread.Sleep(100)
        End While
        Assert.True(File.Exists(Programma & ".fatto"))
    End Sub

    ' A path with no program, and no path at all (Cancel), start nothing and raise nothing.
    <Fact>
    Public Sub BackupNonFaNullaSenzaUnProgramma()
        Rispondi(Scrivi(NuovaCartella() & "manca.sh"))
        Clic(F.Button14)
        Rispondi(Premi("Cancel", "Annulla"))
        Clic(F.Button14)
    End Sub
End Class
