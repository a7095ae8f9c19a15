Imports System.IO
Imports System.Reflection
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What every test shares: a workstation, a folder of databases made by the program's own
' CreazioneDatabase1, the program's folder as current directory, and ways to raise the events of
' the real controls and to answer the dialogs they open.
Public Module Ambiente
    Private Modello As String

    ' A new SHDATI holding the 33 databases that the two schema files describe. The settings
    ' (BROWSER: what xdg-open starts for the folder that a print opens)
    ' come first: the program's module reads them when Mono first compiles a method that uses it.
    Public Sub Prepara()
        Environment.SetEnvironmentVariable("PCLocal", "1")
        Environment.SetEnvironmentVariable("BROWSER", "true")
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        PreparaArchivi()
    End Sub

    Private Sub PreparaArchivi()
        If Modello Is Nothing Then
            Modello = NuovaCartella()
            Environment.SetEnvironmentVariable("SHDATI", Modello)
            SPHERA.CreazioneDatabase1("IMPOSTAZIONI/SHMYSQL")
            SPHERA.CreazioneDatabase1("IMPOSTAZIONI/MULTILINGUA")
        End If
        Dim Cartella As String = NuovaCartella()
        For Each F As String In Directory.GetFiles(Modello)
            File.Copy(F, Cartella & Path.GetFileName(F))
        Next
        Environment.SetEnvironmentVariable("SHDATI", Cartella)
        For Each F As String In Directory.GetFiles(".", "*1.txt").Concat(Directory.GetFiles(".", "*1.pss"))
            File.Delete(F)
        Next
        SPHERA.SHLingua = ""
        SPHERA.HotelRif = 1
        SPHERA.Utente = ""
        SPHERA.Utente_blocco_c = 0
        SPHERA.FlagOp = 0
        SPHERA.FlagMic = 0
        SPHERA.FlagSposta = False
        SPHERA.FlagInverti = False
        SPHERA.FlagViewBook = True
        SPHERA.DataRif = Strings.Left(Now.ToString, 10)
    End Sub

    Public Function NuovaCartella() As String
        Dim Cartella As String = Path.Combine(Path.GetTempPath(), "sphera-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(Cartella)
        Return Cartella
    End Function

    ' The main window as the program makes it (the default instance), shown, so that its Load ran.
    Public Function Finestra() As SPHERA.SPHERA_Main
        Dim F As SPHERA.SPHERA_Main = SPHERA.My.MyProject.Forms.SPHERA_Main
        If Not F.Visible Then F.Show()
        Application.DoEvents()
        Return F
    End Function

    Public Sub Chiudi()
        If SPHERA.My.MyProject.Forms.m_SPHERA_Main IsNot Nothing Then
            SPHERA.My.MyProject.Forms.m_SPHERA_Main.Dispose()
            SPHERA.My.MyProject.Forms.m_SPHERA_Main = Nothing
        End If
    End Sub

    ' Raises an event of a control through its protected On... method, as a user's action does.
    Public Sub Evento(ByVal Controllo As Object, ByVal Metodo As String, ByVal Argomenti As EventArgs)
        Dim Tipo As Type = Controllo.GetType()
        Dim M As MethodInfo = Nothing
        While M Is Nothing
            M = Tipo.GetMethod(Metodo, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            Tipo = Tipo.BaseType
        End While
        M.Invoke(Controllo, New Object() {Argomenti})
    End Sub

    Public Sub Clic(ByVal Controllo As Control)
        Evento(Controllo, "OnClick", EventArgs.Empty)
    End Sub

    ' Answers the dialogs that the next action opens, in their order: each answer gets the open
    ' dialog (the newest form that is not the main window) and acts on it.
    Public Sub Rispondi(ByVal ParamArray Risposte() As Action(Of Form))
        Dim Coda As New Queue(Of Action(Of Form))(Risposte)
        Dim T As New Timer With {.Interval = 150}
        AddHandler T.Tick, Sub()
                               Dim Aperta As Form = Nothing
                               For Each F As Form In Application.OpenForms
                                   If F.Visible AndAlso Not TypeOf F Is SPHERA.SPHERA_Main Then Aperta = F
                               Next
                               If Aperta Is Nothing Or Coda.Count = 0 Then
                                   If Coda.Count = 0 Then T.Stop()
                                   Exit Sub
                               End If
                               Coda.Dequeue()(Aperta)
                           End Sub
        T.Start()
    End Sub

    ' A dialog's control of the given type, the N-th of them (from 0) in the order of Controls.
    Public Function Controllo(Of T As Control)(ByVal Dialogo As Form, Optional ByVal N As Integer = 0) As T
        Return Tutti(Dialogo).OfType(Of T)().ElementAt(N)
    End Function

    Private Function Tutti(ByVal Padre As Control) As IEnumerable(Of Control)
        Dim Elenco As New List(Of Control)
        For Each C As Control In Padre.Controls
            Elenco.Add(C)
            Elenco.AddRange(Tutti(C))
        Next
        Return Elenco
    End Function

    ' Presses the dialog's button whose text starts with one of the given words.
    Public Function Premi(ByVal ParamArray Testi() As String) As Action(Of Form)
        Return Sub(Dialogo)
                   For Each B As Button In Tutti(Dialogo).OfType(Of Button)()
                       For Each Testo As String In Testi
                           If B.Text.Replace("&", "").StartsWith(Testo, StringComparison.OrdinalIgnoreCase) Then
                               B.PerformClick()
                               Exit Sub
                           End If
                       Next
                   Next
               End Sub
    End Function

    ' Writes a text in the dialog's first text box, then presses OK.
    Public Function Scrivi(ByVal Testo As String) As Action(Of Form)
        Return Sub(Dialogo)
                   Controllo(Of TextBox)(Dialogo).Text = Testo
                   Premi("OK")(Dialogo)
               End Sub
    End Function

    <Runtime.InteropServices.DllImport("libc")>
    Private Function inotify_init1(ByVal Flags As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("libc")>
    Private Function inotify_add_watch(ByVal Fd As Integer, ByVal Percorso As String, ByVal Maschera As UInteger) As Integer
    End Function

    <Runtime.InteropServices.DllImport("libc")>
    Private Function read(ByVal Fd As Integer, ByVal Buffer() As Byte, ByVal N As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("libc")>
    Private Function close(ByVal Fd As Integer) As Integer
    End Function

    ' Whether the action starts the program: its file is opened (Mono reads it to run it) while
    ' the kernel watches it. The stand-in ends at once, so a watch of running processes could miss
    ' it; the children end before the watch is read, so that none opens it within a later watch.
    Public Function Avvia(ByVal Programma As String, ByVal Azione As Action) As Boolean
        Dim Fd As Integer = inotify_init1(&H800) ' IN_NONBLOCK
        inotify_add_watch(Fd, Programma, &H20UI) ' IN_OPEN
        Azione()
        Dim Fine As Date = Now.AddSeconds(10)
        While Now < Fine AndAlso Directory.GetDirectories("/proc/self/task").Any(Function(T) File.ReadAllText(T & "/children").Trim() <> "")
            Threading.Thread.Sleep(20)
        End While
        Dim Buffer(4095) As Byte
        Avvia = read(Fd, Buffer, New IntPtr(Buffer.Length)).ToInt64() > 0
        close(Fd)
    End Function

    ' Rows added and read through DAO, as the program keeps them.
    Public Sub Aggiungi(ByVal Archivio As String, ByVal Tabella As String, ByVal ParamArray Campi() As Object)
        Dim Db As DAO.Database = SPHERA.DAODBEngine_definst.OpenDatabase(Environment.GetEnvironmentVariable("SHDATI") & Archivio & ".mdb")
        Dim Rs As DAO.Recordset = Db.OpenRecordset(Tabella, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Rs.AddNew()
        For i As Integer = 0 To Campi.Length - 1 Step 2
            Rs.Fields(Campi(i)).Value = Campi(i + 1)
        Next
        Rs.Update()
        Db.Close()
    End Sub

    ' The values of one field of the rows that a query returns.
    Public Function Leggi(ByVal Archivio As String, ByVal Sql As String, ByVal Campo As String) As List(Of Object)
        Dim Valori As New List(Of Object)
        Dim Db As DAO.Database = SPHERA.DAODBEngine_definst.OpenDatabase(Environment.GetEnvironmentVariable("SHDATI") & Archivio & ".mdb")
        Dim Rs As DAO.Recordset = Db.OpenRecordset(Sql, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Rs.FindFirst("1 = 1")
        While Not Rs.NoMatch
            Valori.Add(Rs.Fields(Campo).Value)
            Rs.FindNext("1 = 1")
        End While
        Db.Close()
        Return Valori
    End Function
End Module
