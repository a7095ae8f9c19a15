Imports System.IO
Imports Xunit

' Typed commands, the module buttons, change of hotel and of user, the microphone and the exit.
Public Class ComandiTests
    Implements IDisposable

    Public Sub New()
        Prepara()
        For Each F As String In {"UT" & SPHERA.PCLocal, "SS" & SPHERA.PCLocal}
            ' The UT and SS files named after this workstation (PCLocal) are removed so that the
            ' exact ReadAllLines checks see only what the test's own command wrote.
            If File.Exists(F) Then File.Delete(F)
        Next
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for every test, so this runs after each one and pairs with the
    ''' Prepara call in the constructor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Chiudi()
    End Sub

    ' Types a text in the command box and presses Enter.
    Private Sub Digita(ByVal F As SPHERA.SPHERA_Main, ByVal Testo As String)
        F.TextBox1.Text = Testo
        Evento(F.TextBox1, "OnKeyPress", New KeyPressEventArgs(Chr(13)))
    End Sub

    ' What the action says (the speech stand-in writes each phrase to standard output).
    Private Function Detto(ByVal Azione As Action) As String
        ' The Finally block puts the previous writer back even if the action throws, so a failing
        ' test does not leave Console redirected for the tests after it.
        Dim Prima As TextWriter = Console.Out
        Dim Uscita As New StringWriter
        Console.SetOut(Uscita)
        Try
            Azione()
        Finally
            Console.SetOut(Prima)
        End Try
        ' All phrases spoken during the action come back as one string, which is why callers check
        ' with Assert.Contains rather than equality.
        Return Uscita.ToString()
    End Function

    Private Function Camere(ByVal F As SPHERA.SPHERA_Main) As List(Of String)
        ' Appending "" turns an empty cell's Nothing into an empty string before Trim, so rows
        ' without a room number give "" instead of failing.
        Return F.DataGridView1.Rows.Cast(Of DataGridViewRow)().Select(Function(R) Trim(R.Cells(0).Value & "")).ToList()
    End Function

    <Fact>
    Public Sub ComandoDelDizionarioScriveIlFileEAvviaIlProgramma()
        Aggiungi("Dizionario", "Dizionario", "Comando", "clienti", "Operazione", "UT Clienti")
        Dim F = Finestra()

        ' The word "clienti" is looked up in Dizionario and gives "UT Clienti": the UT file then
        ' holds only the part after the prefix, "Clienti".
        Assert.True(Avvia("APPLICAZIONI/HUTApp.exe", Sub() Digita(F, "clienti")))
        Assert.Equal({"Clienti"}, File.ReadAllLines("UT" & SPHERA.PCLocal))
        ' The command box is emptied after a command is handled.
        Assert.Equal("", F.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub ComandoConApostrofoTrovaLaSuaRiga()
        Aggiungi("Dizionario", "Dizionario", "Comando", "l'arrivo", "Operazione", "SS Arrivi")
        Dim F = Finestra()

        Assert.True(Avvia("APPLICAZIONI/HSSApp.exe", Sub() Digita(F, "l'arrivo")))
        Assert.Equal({"Arrivi"}, File.ReadAllLines("SS" & SPHERA.PCLocal))
    End Sub

    ' In English, a command that the translations do not list is looked up as typed.
    <Fact>
    Public Sub ComandoInIngleseSenzaTraduzioneCercaIlDizionario()
        Aggiungi("Multilingua", "Multilingua", "NumeroHotel", 1, "Testo1", "Riduci", "Testo2", "Minimize")
        Aggiungi("Dizionario", "Dizionario", "Comando", "clienti", "Operazione", "UT Clienti")
        Dim F = Finestra()
        ' The language is switched only after the window has opened, so the lookup runs with "UK"
        ' active.
        SPHERA.SHLingua = "UK"

        Assert.True(Avvia("APPLICAZIONI/HUTApp.exe", Sub() Digita(F, "clienti")))
        ' The window stays Normal, so the typed word was not taken for the one translated command
        ' (Riduci/Minimize) and went on to the dictionary.
        Assert.Equal(FormWindowState.Normal, F.WindowState)
    End Sub

    <Fact>
    Public Sub ComandoSconosciutoNonScriveFileEDiceDiRiprovare()
        Dim F = Finestra()
        ' This snapshot of the directory is compared as an ordered sequence after the command, so
        ' any file created by the unknown command would fail the check.
        Dim Prima = Directory.GetFiles(".")

        Assert.Contains("Non ho capito la richiesta, riprova", Detto(Sub() Digita(F, "prenota la luna")))
        Assert.Equal(Prima, Directory.GetFiles("."))
        Assert.Equal("", F.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub CambiaHotelScrittoInMinuscoloCaricaIlCalendarioDelNuovoHotel()
        Aggiungi("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "SIN", "Tipologia", "C", "Quantita", 1)
        Aggiungi("TipiCamere", "TipiCamere", "NumeroHotel", 2, "Sigla", "DOP", "Tipologia", "C", "Quantita", 1)
        Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 1, "NumeroCamera", "101", "TipoCamera", "SIN", "PostiLetto", 1)
        Aggiungi("NumeriCamere", "NumeriCamere", "NumeroHotel", 2, "NumeroCamera", "201", "TipoCamera", "DOP", "PostiLetto", 2)
        Dim F = Finestra()
        Assert.Contains("101", Camere(F))

        ' The answer "2" is registered before the command that opens the hotel prompt.
        Rispondi(Scrivi("2"))
        ' The spaces and the capital H check that the command is trimmed and matched regardless of
        ' case.
        Digita(F, " cambia Hotel ")
        Assert.Equal(2, SPHERA.HotelRif)
        Assert.Contains("201", Camere(F))
        Assert.DoesNotContain("101", Camere(F))
        Assert.Equal("", F.TextBox1.Text)

        ' Cancel keeps the hotel.
        Rispondi(Premi("Cancel", "Annulla"))
        Clic(F.Button1)
        Assert.Equal(2, SPHERA.HotelRif)
    End Sub

    <Fact>
    Public Sub GestioneStrutturaRifiutaChiNonHaArchiviDiBase()
        Aggiungi("Proprietari", "Proprietari", "NumeroHotel", 1, "Utente", "Rossi", "Accesso", "Prenotazioni")
        SPHERA.Utente = "Rossi"
        Dim F = Finestra()
        Dim Visti As New List(Of String)

        ' Mono's message box keeps its text in the field msgbox_text.
        Rispondi(Sub(D)
                     ' Each box shown adds "title: text", so the one expected entry also proves
                     ' that exactly one box appeared.
                     Visti.Add(D.Text & ": " & CStr(D.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(D)))
                     Premi("OK")(D)
                 End Sub)
        Clic(F.Button7)
        Assert.Equal({"Accesso negato: Utente non autorizzato!"}, Visti)
    End Sub

    <Fact>
    Public Sub CambiaUtenteEGestioneStrutturaAvviaHSSAppPerChiHaArchiviDiBase()
        Aggiungi("Proprietari", "Proprietari", "NumeroHotel", 1, "Utente", "D'Amico", "Accesso", "Archivi di base")
        Dim F = Finestra()

        Rispondi(Scrivi("D'Amico"))
        ' Button4 asks for the user name; the apostrophe in D'Amico must survive into
        ' SPHERA.Utente.
        Clic(F.Button4)
        Assert.Equal("D'Amico", SPHERA.Utente)
        ' Cancel keeps the user.
        Rispondi(Premi("Cancel", "Annulla"))
        Clic(F.Button4)
        Assert.Equal("D'Amico", SPHERA.Utente)

        ' With access "Archivi di base", Button7 launches HSSApp instead of refusing.
        Assert.True(Avvia("APPLICAZIONI/HSSApp.exe", Sub() Clic(F.Button7)))
    End Sub

    <Fact>
    Public Sub PulsantiDeiModuliAvvianoIlLoroProgramma()
        Dim F = Finestra()
        Dim Moduli As New Dictionary(Of Control, String) From {
            {F.Button6, "HCoreManager.exe"}, {F.Button8, "HIMApp.exe"}, {F.Button9, "APPLICAZIONI/HSTApp.exe"},
            {F.Button10, "APPLICAZIONI/HUTApp.exe"}, {F.Label18, "HCoreManager.exe"}}

        For Each M In Moduli
            ' The message names the control and program, so a failure shows which pair broke.
            Assert.True(Avvia(M.Value, Sub() Clic(M.Key)), M.Key.Name & " " & M.Value)
        Next
    End Sub

    <Fact>
    Public Sub MicrofonoScambiaLeSueDueImmagini()
        Dim F = Finestra()

        ' Assert.Same checks identity: each click swaps in one of the two shared bitmaps, bm2 and
        ' then bm1.
        Clic(F.PictureBox2)
        Assert.Same(SPHERA.bm2, F.PictureBox2.Image)
        Clic(F.PictureBox2)
        Assert.Same(SPHERA.bm1, F.PictureBox2.Image)
    End Sub

    <Fact>
    Public Sub EsciSalutaEChiudeLaFinestra()
        Dim F = Finestra()
        Assert.Contains("Ci vediamo al prossimo accesso", Detto(Sub() Clic(F.Button5)))
        Assert.True(F.IsDisposed)

        ' A fresh window is needed because the first was disposed by the exit.
        F = Finestra()
        Assert.Contains("Ci vediamo al prossimo accesso", Detto(Sub() Digita(F, "esci")))
        Assert.True(F.IsDisposed)
    End Sub
End Class
