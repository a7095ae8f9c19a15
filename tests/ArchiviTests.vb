Imports System.IO
Imports Xunit

' The databases made from the schema files, the translations, and the logo's menu.
Public Class ArchiviTests
    Implements IDisposable

    ''' <summary>
    ''' Prepara gives each test its own copy of the databases and resets the program's shared
    ''' settings, so no test sees rows or flags left by another.
    ''' </summary>
    Public Sub New()
        Prepara()
    End Sub

    ''' <summary>
    ''' Clearing the default main window makes the next Finestra or Forms.SPHERA_Main build a new
    ''' one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Chiudi()
    End Sub

    ' Every field of every table that the schema files name can be read from its database.
    Private Sub ControllaCampi(ByVal Schema As String)
        ' A header line such as "[Prova.MDB]" sets the database for the lines below it; each other
        ' line is "table,field,..." and is checked by selecting that field, so a query that fails
        ' makes the test fail.
        Dim Archivio As String = ""
        For Each Riga As String In File.ReadAllLines(Schema)
            If Riga.StartsWith("[") Then
                ' For "[Prova.MDB]" the first dot is at 6, so Substring(1, 5) gives "Prova".
                Archivio = Riga.Substring(1, Riga.IndexOf(".") - 1)
            Else
                Dim Parti() As String = Riga.Split(","c)
                Leggi(Archivio, "Select " & Parti(1) & " From " & Parti(0), Parti(1))
            End If
        Next
    End Sub

    <Fact>
    Public Sub TastoDestroSulLogoCreaOgniArchivioEUnSecondoNonCambiaNulla()
        Dim F = SPHERA.My.MyProject.Forms.SPHERA_Main
        Dim Cartella As String = NuovaCartella()
        ' SHDATI now points at an empty folder, so the right click below must create all 33
        ' databases itself.
        Environment.SetEnvironmentVariable("SHDATI", Cartella)

        Evento(F.PictureBox1, "OnClick", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))

        Assert.Equal(33, Directory.GetFiles(Cartella).Length)
        ControllaCampi("IMPOSTAZIONI/SHMYSQL.DBT")
        ControllaCampi("IMPOSTAZIONI/MULTILINGUA.DBT")
        ' The bytes of every database are kept so that the second right click can be shown to
        ' change none of them.
        Dim Prima = Directory.GetFiles(Cartella).Select(Function(N) File.ReadAllBytes(N)).ToList()
        Evento(F.PictureBox1, "OnClick", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Assert.Equal(Prima, Directory.GetFiles(Cartella).Select(Function(N) File.ReadAllBytes(N)).ToList())
        Assert.False(F.Button6.Visible)
    End Sub

    ' A schema whose last table has two fields: the last line adds its second field.
    <Fact>
    Public Sub UnoSchemaCheFinisceConUnaTabellaDiDueCampiLiCreaEntrambi()
        Dim Cartella As String = NuovaCartella()
        Environment.SetEnvironmentVariable("SHDATI", Cartella)
        ' The last line adds a second field to a table that the line before it already named.
        File.WriteAllLines(Cartella & "PROVA.DBT", {"[Prova.MDB]", "Prova,NumeroHotel,4,0,", "Prova,Nome,10,50,"})

        ' The path has no extension; the database is written into SHDATI, where Leggi opens
        ' Prova.mdb.
        SPHERA.CreazioneDatabase1(Cartella & "PROVA")

        ' An empty list, and not a failed query, shows that Nome exists in the new, empty table.
        Assert.Empty(Leggi("Prova", "Select Nome From Prova", "Nome"))
    End Sub

    <Fact>
    Public Sub TMAggiungeUnTestoNuovoERispondeNellaLinguaScelta()
        SPHERA.SHLingua = "I"
        Assert.Equal("Camera pulita", SPHERA.TM("Camera pulita"))
        Assert.Equal(1, Leggi("Multilingua", "Select * From Multilingua Where Testo1 = 'Camera pulita'", "Testo1").Count)
        ' A text with an apostrophe is found again, not added once more.
        Assert.Equal("L'arrivo", SPHERA.TM("L'arrivo"))
        ' The second call must find the stored row despite the apostrophe; the count query doubles
        ' it, as SQL requires.
        Assert.Equal("L'arrivo", SPHERA.TM("L'arrivo"))
        Assert.Equal(1, Leggi("Multilingua", "Select * From Multilingua Where Testo1 = 'L''arrivo'", "Testo1").Count)

        Aggiungi("Multilingua", "Multilingua", "NumeroHotel", 1, "Testo1", "Arrivi", "Testo2", "Arrivals")
        SPHERA.SHLingua = "UK"
        ' The row was stored as "Arrivi", so the lookup ignores case and returns Testo2 for "UK".
        Assert.Equal("Arrivals", SPHERA.TM("ARRIVI"))
        Assert.Equal("Partenze", SPHERA.TM("Partenze"))
        ' In a language other than "I", an unknown text comes back unchanged and is not stored.
        Assert.Empty(Leggi("Multilingua", "Select * From Multilingua Where Testo1 = 'Partenze'", "Testo1"))
    End Sub

    <Fact>
    Public Sub ClicSulLogoScambiaIModuliConLeViste()
        Dim F = Finestra()
        Dim Moduli = {F.Button6, F.Button7, F.Button8, F.Button9, F.Button10}
        Dim Viste = {F.Button3, F.Button22, F.Button23}

        ' Each left click on the logo toggles the two groups; the first shows the five module
        ' buttons and hides the three view buttons.
        Evento(F.PictureBox1, "OnClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Assert.All(Moduli, Sub(B) Assert.True(B.Visible))
        Assert.All(Viste, Sub(B) Assert.False(B.Visible))

        Evento(F.PictureBox1, "OnClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Assert.All(Moduli, Sub(B) Assert.False(B.Visible))
        Assert.All(Viste, Sub(B) Assert.True(B.Visible))
    End Sub
End Class
