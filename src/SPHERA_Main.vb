' The main window routes user requests to the program's functions and to separate executables. A
' command typed in TextBox1 and confirmed with Enter is first matched against fixed phrases, which
' call the same handlers as the buttons. Any other command is looked up in the Dizionario table.
' There, the Operazione value gives a two-letter prefix: the code writes a one-line parameter file
' and starts the executable that matches the prefix. The logo picture toggles between two button
' sets using FlagOp, and Button7 checks the user's rights in Proprietari before starting an
' application.
Imports System.Threading
Imports System.Speech

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SPHERA_Main
    Inherits System.Windows.Forms.Form

    Public FlagArrivi As Boolean = False
    Public FlagPartenze As Boolean = False
    Public ymax As Integer
    Public Tipo1DGV2 As String
    Public Tipo2DGV2 As String
    Public D1IRDGV2 As String

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox6 As System.Windows.Forms.PictureBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents DateTimePicker1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents Button13 As System.Windows.Forms.Button
    Friend WithEvents Button14 As System.Windows.Forms.Button
    Friend WithEvents Button15 As System.Windows.Forms.Button
    Friend WithEvents Button16 As System.Windows.Forms.Button
    Friend WithEvents Button17 As System.Windows.Forms.Button
    Friend WithEvents Button18 As System.Windows.Forms.Button
    Friend WithEvents Button19 As System.Windows.Forms.Button
    Friend WithEvents Button20 As System.Windows.Forms.Button
    Friend WithEvents Button21 As System.Windows.Forms.Button
    Friend WithEvents ListBox2 As System.Windows.Forms.ListBox
    Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button22 As System.Windows.Forms.Button
    Friend WithEvents Button23 As System.Windows.Forms.Button
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents DataGridView2 As System.Windows.Forms.DataGridView

    ''' <summary>
    ''' InitializeComponent must run first, because every handler below reads or changes controls it
    ''' creates.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Sub private"
    ''' <summary>
    ''' Captures what is on screen over DataGridView1 into a bitmap of the grid's size, saves it
    ''' under IMMAGINI and opens that folder; the returned bitmap is not disposed here, so the
    ''' caller owns it.
    ''' </summary>
    Private Function CopiaAreaSchermo() As Bitmap
        ' The grid's place on the screen: its Left and Top are within the window.
        Dim DaArea As New Rectangle(PointToScreen(DataGridView1.Location), DataGridView1.Size)
        ' A destination origin of 0,0 with a copy size equal to the bitmap's size fills the bitmap
        ' exactly.
        Dim AdArea As New Point(0, 0)

        Dim Foto As Bitmap
        Foto = New Bitmap(DataGridView1.Width, DataGridView1.Height)
        Foto.Save("IMMAGINI/BOOK.BMP")
        Dim DaCopiare As Graphics = Graphics.FromImage(Foto)

        ' CopyFromScreen takes screen pixels, not the control's own drawing, so any window lying
        ' over the grid at that moment appears in the image.
        DaCopiare.CopyFromScreen(DaArea.X, DaArea.Y, AdArea.X, AdArea.Y, New Size(DataGridView1.Width, DataGridView1.Height), CopyPixelOperation.SourceCopy)
        DaCopiare.Dispose()
        ' The name includes the PCLocal environment variable: with PCLocal set to PC2 the file is
        ' IMMAGINI/BookPC2.BMP, so each workstation keeps its own copy; if the variable is unset
        ' the name is Book.BMP.
        Foto.Save("IMMAGINI/" & "Book" & Environ("PCLocal") & ".BMP")
        ' Mono opens no folder through the shell: there xdg-open does it.
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", "IMMAGINI")
        Else
            Process.Start("IMMAGINI")
        End If
        Return Foto
    End Function

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress

        ' Only Enter starts a command; every other key reaches the text box unchanged.
        If e.KeyChar = ControlChars.Cr Then
            Dim Db As DAO.Database
            Dim RSh As DAO.Recordset
            Dim Canale As Integer
            Dim Chiave As String

            ' After TM1, trimming and upper-casing let text such as "  esci " or "Esci" select the
            ' ESCI case.
            Chiave = Trim(UCase(TM1(TextBox1.Text)))

            Select Case Chiave
                Case "RIDUCI"
                    Me.WindowState = FormWindowState.Minimized
                Case "ESCI"
                    ' The key event args are passed on as EventArgs, and the handler is called
                    ' directly as if its button had been clicked.
                    Button5_Click(Me, e)
                Case "CAMBIA UTENTE"
                    Button4_Click(Me, e)
                Case "CAMBIA HOTEL"
                    Button1_Click(Me, e)
                Case "OPERAZIONI FREQUENTI"
                    Button2_Click(Me, e)
                Case "NUCLEO OPERATIVO"
                    Button6_Click(Me, e)
                Case "GESTIONE CONTABILE"
                    Button8_Click(Me, e)
                Case "GESTIONE STRUTTURA"
                    Button7_Click(Me, e)
                Case "GESTIONE STATISTICHE"
                    Button9_Click(Me, e)
                Case "APPLICAZIONE DI SERVIZIO E UTILITY"
                    Button10_Click(Me, e)

                Case Else
                    ' SHDATI is concatenated with no separator added, so its value must end in a
                    ' path separator.
                    Db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Dizionario.mdb")
                    RSh = Db.OpenRecordset("Dizionario", DAO.RecordsetTypeEnum.dbOpenDynaset)
                    ' The search uses the raw text, not Chiave; apostrophes are doubled so a
                    ' command such as l'ora stays one quoted value in the criteria.
                    RSh.FindFirst("Comando = '" & Replace(TextBox1.Text, "'", "''") & "'")

                    If RSh.NoMatch = False Then
                        Canale = FreeFile()
                        ' The output file name is the first two characters of Operazione followed
                        ' by PCLocal, opened for Output so an earlier file of that name is
                        ' overwritten.
                        FileOpen(Canale, Strings.Left(RSh.Fields.Item("Operazione").Value, 2) & PCLocal, OpenMode.Output)

                        ' Skips the prefix and the one character after it: Operazione "UT Backup"
                        ' writes the line "Backup". A value shorter than three characters gives a
                        ' negative length, and Strings.Right throws.
                        PrintLine(Canale, Trim(Strings.Right(RSh.Fields.Item("Operazione").Value, Len(RSh.Fields.Item("Operazione").Value) - 3)))
                        FileClose(Canale)

                        ' A prefix other than these four still writes the file but starts nothing.
                        Select Case Strings.Left(RSh.Fields.Item("Operazione").Value, 2)
                            Case "UT"
                                Shell("APPLICAZIONI/HUTApp.exe", AppWinStyle.NormalFocus)
                            Case "ST"
                                Shell("APPLICAZIONI/HSTApp.exe", AppWinStyle.NormalFocus)
                            Case "SS"
                                Shell("APPLICAZIONI/HSSApp.exe", AppWinStyle.NormalFocus)
                            Case "IM"
                                ' HIMApp is started from the working directory, not from
                                ' APPLICAZIONI.
                                Shell("HIMApp.exe", AppWinStyle.NormalFocus)
                        End Select
                    Else
                        Synt.SpeakAsync(TM("Non ho capito la richiesta, riprova"))
                    End If
                    ' Reached whether or not the command was found, so the dictionary database is
                    ' closed on both paths.
                    Db.Close()

            End Select
            ' Cleared after every command, including those handled by the fixed phrases.
            TextBox1.Text = ""
        End If

    End Sub

    Private Sub PictureBox2_Click(sender As Object, e As EventArgs) Handles PictureBox2.Click
        ' Speaks whatever is in the text box before the toggle, even when it is empty.
        Synt.SpeakAsync(TextBox1.Text)
        ' FlagMic alternates between 0 and 1, and the icon follows it: bm2 when set, bm1 when
        ' cleared.
        If FlagMic = 0 Then
            FlagMic = 1
            PictureBox2.Image = bm2
        Else
            FlagMic = 0
            PictureBox2.Image = bm1
        End If

    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        ' The blocking Speak is called here, unlike SpeakAsync elsewhere, and Close comes after
        ' it.
        Synt.Speak(TM("Ci vediamo al prossimo accesso"))
        Me.Close()

    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        ' Any click on the logo first hides ListBox2.
        If ListBox2.Visible = True Then
            ListBox2.Visible = False
        End If
        ' Assumes the Click came from the mouse; event args of another type would make DirectCast
        ' throw. A right click creates the two settings databases instead of toggling the menu.
        If DirectCast(e, MouseEventArgs).Button = Windows.Forms.MouseButtons.Right Then
            CreazioneDatabase1("IMPOSTAZIONI/" & "SHMYSQL")
            CreazioneDatabase1("IMPOSTAZIONI/" & "MULTILINGUA")
        Else
            ' FlagOp 0 means buttons 6 to 10 are hidden: the click shows them, hides Button3,
            ' Button22 and Button23, and sets FlagOp to 1. Any other value reverses this and
            ' resets it to 0.
            If FlagOp = 0 Then
                Button6.Visible = True
                Button7.Visible = True
                Button8.Visible = True
                Button9.Visible = True
                Button10.Visible = True
                Button3.Visible = False
                Button22.Visible = False
                Button23.Visible = False

                FlagOp = 1
                Synt.SpeakAsync(TM("Seleziona uno dei pulsanti per accedere alla funzione desiderata, seleziona di nuovo il pulsante con il logo per chiudere il menu"))

            Else
                Button6.Visible = False
                Button7.Visible = False
                Button8.Visible = False
                Button9.Visible = False
                Button10.Visible = False
                Button3.Visible = True
                Button22.Visible = True
                Button23.Visible = True
                FlagOp = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts HSSApp only if Proprietari has a row for hotel 1, the current user and the access
    ''' 'Archivi di base'.
    ''' </summary>
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        DBLog = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Proprietari.MDB")
        ' The hotel number is fixed at 1; a user name such as O'Neil is sent as 'O''Neil' so the
        ' quote does not end the string.
        RSHot = DBLog.OpenRecordset("Select * From Proprietari Where NumeroHotel = " & 1 & " and Utente = '" & Replace(Utente, "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' FindFirst searches the user's rows for the one granting 'Archivi di base', and NoMatch
        ' is set when none exists.
        RSHot.FindFirst("NumeroHotel = " & 1 & " and Utente = '" & Replace(Utente, "'", "''") & "' and Accesso = 'Archivi di base'")

        If RSHot.NoMatch Then
            Synt.SpeakAsync(TM("Mi dispiace, non sei autorizzato ad accedere a questa funzione"))
            MsgBox(TM("Utente non autorizzato!"), vbCritical, TM("Accesso negato"))
            DBLog.Close()
            DBLog = Nothing
        Else
            ' DBLog is closed and cleared on both paths, so no database stays open from here while
            ' HSSApp runs.
            DBLog.Close()
            DBLog = Nothing

            Shell("APPLICAZIONI/HSSApp.exe", AppWinStyle.NormalFocus)
        End If

    End Sub
#End Region

End Class
