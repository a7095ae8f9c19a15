Imports Xunit

' The calendar by room and by room type, the date change and the day situation.
Public Class CalendarioTests
    Implements IDisposable

    Private F As SPHERA.SPHERA_Main

    ' Two rooms of type DBL, 1 and 101, and ROSSI booked in 101 for tonight and tomorrow night,
    ' put on the calendar by the program's own rebuild (which needs the month lengths of Load).
    Public Sub New()
        Prepara()
        F = Finestra()
        Aggiungi("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "DBL", "Tipologia", "C", "Quantita", 2)
        Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 1, "NumeroCamera", "1", "TipoCamera", "DBL")
        Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 1, "NumeroCamera", "101", "TipoCamera", "DBL")
        Aggiungi("Arrangiamenti", "NomiArrangiamenti", "NumeroHotel", 1, "Sigla", "BB", "Tipo", "C")
        Prenota(7, "C", "ROSSI", "101")
        SPHERA.RipristinoDisponibilita(Format(Now, "yyyyMMdd"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Chiudi()
    End Sub

    ' A booking of two persons in BB at 80 a night, for tonight and tomorrow night.
    Private Sub Prenota(ByVal Numero As Integer, ByVal Tipo As String, ByVal Nome As String, ByVal Camera As String, Optional ByVal Prezzo As Decimal = 80)
        Aggiungi("Scheda_Prenotazione", "Scheda_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", Numero, "TipoPrenotazione", Tipo, "NomeCliente", Nome,
                 "Ditta", " ", "Agenzia", " ", "DataScadenza", " ", "Commento", " ", "CodiceAgenzia", 0, "CodiceDitta", 0, "CodiceAllotment", 0)
        Aggiungi("Camere_Prenotazione", "Camere_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", Numero, "TipoPrenotazione", Tipo, "TipoCamera", "DBL",
                 "NumeroCamera", Camera, "QuantitàCamere", 1, "NumeroPersone", 2, "Trattamento", "BB", "Prezzo", Prezzo,
                 "DataArrivo", Format(Today, "yyyyMMdd"), "DataPartenza", Format(Today.AddDays(2), "yyyyMMdd"))
    End Sub

    ' The calendar's column of DataRif (the first day column shows the day before).
    Private Function Stasera() As Integer
        Return SPHERA.start_col_calen + 1
    End Function

    Private Function Riga(ByVal Colonna As Integer, ByVal Testo As String) As Integer
        For R As Integer = 0 To F.DataGridView1.RowCount - 1
            If Trim(F.DataGridView1.Rows(R).Cells(Colonna).Value & "") = Testo Then Return R
        Next
        Return -1
    End Function

    Private Function Cella(ByVal R As Integer, ByVal C As Integer) As String
        Return F.DataGridView1.Rows(R).Cells(C).Value & ""
    End Function

    Private Sub Clicca(ByVal R As Integer, ByVal C As Integer, Optional ByVal Tasto As MouseButtons = MouseButtons.Left)
        Evento(F.DataGridView1, "OnCellMouseClick", New DataGridViewCellMouseEventArgs(C, R, 1, 1, New MouseEventArgs(Tasto, 1, 1, 1, 0)))
    End Sub

    ' The customers of the bookings that the day situation lists.
    Private Function Elencati() As List(Of String)
        Return F.DataGridView2.Rows.Cast(Of DataGridViewRow).Where(Function(R) R.Cells(8).Value & "" = "Pren").Select(Function(R) CStr(R.Cells(0).Value)).ToList()
    End Function

    Private Function RigaDi(ByVal Testo As String) As DataGridViewRow
        Return F.DataGridView2.Rows.Cast(Of DataGridViewRow).First(Function(R) R.Cells(0).Value & "" = Testo)
    End Function

    ' Room 1 gets nothing of room 101's booking although 101 ends with 1. One room is taken tonight.
    <Fact>
    Public Sub AvvioMostraLeCamereEIlClienteDellaNottePrenotata()
        Chiudi()
        F = Finestra()

        Dim R1 As Integer = Riga(0, "1"), R101 As Integer = Riga(0, "101")
        Assert.Equal(SPHERA.nrowcam + 1, R1)
        Assert.Equal(R1 + 1, R101)
        Assert.Equal("> RO", Cella(R101, Stasera()))
        Assert.Equal("SSI", Cella(R101, Stasera() + 1))
        Assert.Equal("", Cella(R101, Stasera() + 2))
        Assert.Equal("", Cella(R1, Stasera()))
        Assert.Equal({"1", "1", "2"}, {Cella(SPHERA.nrdispo, Stasera()), Cella(SPHERA.nrdispo, Stasera() + 1), Cella(SPHERA.nrdispo, Stasera() + 2)})
        Assert.Equal("Camere : 1", F.Label11.Text)
    End Sub

    ' Without the free-rooms row (VDISPO off) the calendar by room is built all the same.
    <Fact>
    Public Sub AvvioSenzaRigaDelleLibereMostraLeCamere()
        Dim Db As DAO.Database = SPHERA.DAODBEngine_definst.OpenDatabase(Environment.GetEnvironmentVariable("SHDATI") & "Colori.mdb")
        Db.CreateQueryDef("", "Update Colori Set A = 0 Where Utente = 'VDISPO'").Execute()
        Db.Close()
        Clic(F.Button3)

        Assert.Equal(-1, SPHERA.nrdispo)
        Assert.Equal("SSI", Cella(Riga(0, "101"), Stasera() + 1))
        Assert.Equal("Camere : 1", F.Label11.Text)
    End Sub

    <Fact>
    Public Sub VistaPerTipologieContaLeCamereLibereDiOgniGiorno()
        Clic(F.Button22)

        Dim Tipo As Integer = Riga(1, "DBL"), Totale As Integer = Riga(1, "Libere")
        Assert.Equal({"1", "1", "2"}, {Cella(Tipo, Stasera()), Cella(Tipo, Stasera() + 1), Cella(Tipo, Stasera() + 2)})
        Assert.Equal("1", Cella(Riga(1, "Confermate"), Stasera()))
        For C As Integer = SPHERA.start_col_calen To F.DataGridView1.ColumnCount - 1
            Assert.Equal(Cella(Tipo, C), Cella(Totale, C))
        Next
    End Sub

    ' A group of types (MARE, with DBL) takes a header row with the group's free rooms over its
    ' type's row; the row that the view counts in for SGL, a type of no group, stays blank.
    <Fact>
    Public Sub VistaPerTipologieRaggruppaITipiDiUnaMacro()
        Aggiungi("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "SGL", "Tipologia", "C", "Quantita", 1)
        Aggiungi("TipiCamere_Macro", "TipiCamere_Macro", "NumeroHotel", 1, "Sigla", "MARE", "TipoCamera", "DBL")
        Clic(F.Button22)

        Dim Gruppo As Integer = Riga(0, "MARE")
        Assert.Equal(Gruppo + 1, Riga(1, "DBL"))
        Assert.Equal({"1", "1", "2"}, {Cella(Gruppo, Stasera()), Cella(Gruppo, Stasera() + 1), Cella(Gruppo, Stasera() + 2)})
        Assert.Equal("1", Cella(Riga(1, "Libere"), Stasera()))
    End Sub

    ' The event rows show an event of level 1 on the last day shown; one on the day after, which
    ' the query still reads, is not shown.
    <Fact>
    Public Sub VistaPerTipologieMostraGliEventiFinoAllUltimoGiorno()
        Aggiungi("Colori", "Colori", "NumeroHotel", 1, "NTerminale", 0, "Codice", 0, "Tipo", "CALEN", "Utente", "VDEVEN", "A", 1)
        Aggiungi("Manifestazioni", "Manifestazioni", "NumeroHotel", 1, "AMC", Format(Today.AddDays(28), "yyyyMMdd"), "Livello", 1, "Rosso", 255, "Verde", 200, "Blu", 0, "DescrEstesa", "FIERA")
        Aggiungi("Manifestazioni", "Manifestazioni", "NumeroHotel", 1, "AMC", Format(Today.AddDays(29), "yyyyMMdd"), "Livello", 1, "Rosso", 255, "Verde", 200, "Blu", 0, "DescrEstesa", "SAGRA")
        Clic(F.Button22)

        Assert.Equal("FIERA", Cella(1, F.DataGridView1.ColumnCount - 1))
    End Sub

    ' The date change keeps the view it finds: by room the booking moves one column to the left;
    ' by type, forty days back (a month with no availability rows), every room is free.
    <Fact>
    Public Sub CambioDataSpostaIlPrimoGiornoInOgniVista()
        F.DateTimePicker1.Value = Today.AddDays(1)
        Dim R101 As Integer = Riga(0, "101")
        Assert.Equal(Format(Today, "dd"), Cella(SPHERA.nrngg, Stasera() - 1))
        Assert.Equal("> RO", Cella(R101, Stasera() - 1))
        Assert.Equal("SSI", Cella(R101, Stasera()))

        Clic(F.Button22)
        F.DateTimePicker1.Value = Today.AddDays(-40)
        Assert.Equal(Format(Today.AddDays(-41), "dd"), Cella(SPHERA.nrngg, Stasera() - 1))
        For C As Integer = SPHERA.start_col_calen To F.DataGridView1.ColumnCount - 1
            Assert.Equal({"2", "2"}, {Cella(Riga(1, "DBL"), C), Cella(Riga(1, "Libere"), C)})
        Next
    End Sub

    <Fact>
    Public Sub SituazioneDelGiornoElencaLaPrenotazioneConITotaliEAggiorna()
        Clic(F.Button22)
        Clicca(Riga(1, "DBL"), Stasera())

        Assert.True(F.DataGridView2.Visible)
        Dim Rossi As DataGridViewRow = RigaDi("ROSSI")
        Dim Attesi As Object() = {1, "DBL", "101", Format(Today, "dd/MM/yyyy"), Format(Today.AddDays(2), "dd/MM/yyyy"), "Pren", 7, "Confermata", " ", FormatCurrency(80, 2), "BB", 0, 2, 0, 0, 0}
        Assert.Equal(Attesi, Enumerable.Range(3, 16).Select(Function(C) Rossi.Cells(C).Value).ToArray())
        Dim Totali As DataGridViewRow = F.DataGridView2.Rows(RigaDi("Esci").Index - 2)
        Assert.Equal(New Object() {1, FormatCurrency(80, 2), 0, 2, 0, 0, 0}, {Totali.Cells(3).Value, Totali.Cells(12).Value, Totali.Cells(14).Value, Totali.Cells(15).Value, Totali.Cells(16).Value, Totali.Cells(17).Value, Totali.Cells(18).Value})

        ' A day's total of six figures is listed too.
        Prenota(8, "O", "NERI", "1", 99920)
        ' "Aggiorna" is in column 2 of the row that starts with "Esci".
        Evento(F.DataGridView2, "OnCellClick", New DataGridViewCellEventArgs(2, RigaDi("Esci").Index))
        Assert.Equal({"ROSSI", "NERI"}, Elencati())
        Assert.Equal(New Object() {2, FormatCurrency(100000, 2)}, {F.DataGridView2.Rows(RigaDi("Esci").Index - 2).Cells(3).Value, F.DataGridView2.Rows(RigaDi("Esci").Index - 2).Cells(12).Value})

        Evento(F.DataGridView2, "OnCellClick", New DataGridViewCellEventArgs(0, RigaDi("Esci").Index))
        Assert.False(F.DataGridView2.Visible)
    End Sub

    ' A status row lists the bookings of its status; a header row, a right click or the view by
    ' room open nothing.
    <Fact>
    Public Sub SituazioneDiUnaRigaDiStatoElencaSoloQuelloStato()
        Prenota(8, "O", "NERI", "1")
        Prenota(9, "R", "VERDI", "1")
        ' VERDI's hold is kept by room type alone: its quantity is still found.
        Aggiungi("Allotments", "Riserva", "NumeroHotel", 1, "NumeroPrenotazione", 9, "DataAllotments", Format(Today, "yyyyMMdd"), "TipoCamere", "DBL", "NumeroCamera", " ", "CamereNonUtilizzate", 2)
        Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 1, "NumeroCamera", "202", "TipoCamera", "SGL")
        Aggiungi("Generico", "Camere_Inagibili", "NumeroHotel", 1, "NumeroCamera", "202", "DataInizio", Format(Today, "yyyyMMdd"), "DataFine", Format(Today, "yyyyMMdd"), "Note", "GUASTO")
        Clic(F.Button3)
        Clicca(Riga(0, "101"), Stasera())
        Clic(F.Button22)
        Clicca(SPHERA.nrowcam, Stasera())
        Clicca(Riga(1, "DBL"), Stasera(), MouseButtons.Right)
        Assert.False(F.DataGridView2.Visible)

        Clicca(Riga(1, "Opzionate"), Stasera())
        Assert.Equal({"NERI"}, Elencati())
        Clicca(Riga(1, "Confermate"), Stasera())
        Assert.Equal({"ROSSI"}, Elencati())
        Clicca(Riga(1, "Allotment"), Stasera())
        Assert.Equal({"VERDI"}, Elencati())
        Assert.Equal(2, RigaDi("VERDI").Cells(3).Value)

        ' The out-of-service room of type SGL: whole and counted among the occupied, not in DBL.
        Clicca(Riga(1, "Occupate"), Stasera())
        Dim Inagibile As DataGridViewRow = RigaDi("Inagibile")
        Assert.Equal(New Object() {"202", "Camera inag."}, {Inagibile.Cells(5).Value, Inagibile.Cells(10).Value})
        Assert.Equal(1, F.DataGridView2.Rows(RigaDi("Esci").Index - 2).Cells(3).Value)
        Clicca(Riga(1, "DBL"), Stasera())
        Assert.DoesNotContain("Inagibile", F.DataGridView2.Rows.Cast(Of DataGridViewRow).Select(Function(R) CStr(R.Cells(0).Value & "")))
    End Sub
End Class
