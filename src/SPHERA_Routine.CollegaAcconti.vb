' Moves deposit and advance-payment records from one holder to another in Access databases opened
' through DAO. It also looks up guest counts and room types, lists room-map files in a combo box,
' launches a file, translates form captions from a phrase table and builds repeated strings. The
' linking routines open their MDB under the folder named by the SHDATI environment variable, limit
' searches to the shared HotelRif value, and walk matches with FindFirst/FindNext on a dynaset.
' Each match is edited in place or split into a new row before the database is closed.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Runtime.InteropServices

Partial Module SPHERA_Routine

#Region "Definizioni"
#End Region

#Region "Procedure"
    ''' <summary>
    ''' Tipo1 and Tipo2 pick a text prefix for the stored Codice: "P" gives "1" and any other Tipo1
    ''' gives "2". Tipo2 "O" gives "2", any other gives "1". The number is padded to five digits, so
    ''' Tipo1 "P" with Codice1 42 searches Codice '100042'. Stato "S" transfers or splits, "R" moves
    ''' back from a "2" code to a "1" code, and any other Stato changes nothing.
    ''' </summary>
    Public Sub CollegaAcconti(ByVal Tipo1 As String, ByVal Codice1 As Integer, ByVal Importo1 As Decimal,
                              ByVal Tipo2 As String, ByVal Codice2 As Integer, ByVal Importo2 As Decimal,
                              ByVal Stato As String)
        Dim SQL As String
        Dim DbReg As DAO.Database
        Dim RsRegistrazione As DAO.Recordset
        Dim DbMRe As DAO.Database
        Dim RsMovimentoRegistrazione As DAO.Recordset

        SQL = "NumeroHotel = " & HotelRif

        ' Two Database objects are opened on the same file. Rows are searched and edited through
        ' RsRegistrazione, and split rows are appended through RsMovimentoRegistrazione.
        DbReg = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Registro_Acconti.MDB")
        RsRegistrazione = DbReg.OpenRecordset("Select * from Registro_Acconti Where NumeroHotel = " & HotelRif, DAO.RecordsetTypeEnum.dbOpenDynaset)
        DbMRe = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Registro_Acconti.MDB")
        RsMovimentoRegistrazione = DbMRe.OpenRecordset("Select * from Registro_Acconti Where NumeroHotel = " & HotelRif, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Select Case Stato
            Case "S"
                If Tipo1 = "P" Then
                    SQL = SQL & " and Codice = '1" & Codice1.ToString("00000") & "'"
                    ' With a positive Importo1 only rows whose Restante equals that amount are
                    ' taken. With zero or negative Importo1, every row with a positive remainder
                    ' for the code is taken.
                    If Importo1 > 0 Then
                        SQL = SQL & " and Restante = " & Sistema(Importo1, 4)
                    Else
                        SQL = SQL & " and Restante > 0"
                    End If
                    RsRegistrazione.FindFirst(SQL)
                    Do While RsRegistrazione.NoMatch = False
                        ' Both amounts positive means a partial transfer. A new row copies the
                        ' document fields, goes to the target code with Restante = Importo2 and
                        ' Importo 0, and the source keeps the difference. For example, Restante
                        ' 100 and Importo2 30 give a new row of 30 and leave 70.
                        If Importo1 > 0 And Importo2 > 0 Then
                            RsMovimentoRegistrazione.AddNew()
                            RsMovimentoRegistrazione.Fields("NumeroHotel").Value = HotelRif
                            RsMovimentoRegistrazione.Fields("DataEmissione").Value = RsRegistrazione.Fields("DataEmissione").Value
                            RsMovimentoRegistrazione.Fields("TipoDocumento").Value = RsRegistrazione.Fields("TipoDocumento").Value
                            RsMovimentoRegistrazione.Fields("NDocumento").Value = RsRegistrazione.Fields("NDocumento").Value
                            RsMovimentoRegistrazione.Fields("Contatore").Value = RsRegistrazione.Fields("Contatore").Value
                            If Tipo2 = "O" Then
                                RsMovimentoRegistrazione.Fields("Codice").Value = "2" & Codice2.ToString("00000")
                            Else
                                RsMovimentoRegistrazione.Fields("Codice").Value = "1" & Codice2.ToString("00000")
                            End If
                            RsMovimentoRegistrazione.Fields("Totale").Value = RsRegistrazione.Fields("Totale").Value
                            RsMovimentoRegistrazione.Fields("DataDoc").Value = RsRegistrazione.Fields("DataDoc").Value
                            RsMovimentoRegistrazione.Fields("TDoc").Value = RsRegistrazione.Fields("TDoc").Value
                            RsMovimentoRegistrazione.Fields("NDoc").Value = RsRegistrazione.Fields("NDoc").Value
                            RsMovimentoRegistrazione.Fields("Restante").Value = Importo2
                            RsMovimentoRegistrazione.Fields("Importo").Value = 0
                            RsMovimentoRegistrazione.Update()

                            RsRegistrazione.Edit()
                            ' The change is taken from the row's current Restante rather than from
                            ' Importo1.
                            RsRegistrazione.Fields("Restante").Value = RsRegistrazione.Fields("Restante").Value + (-Importo2)
                            RsRegistrazione.Update()
                        Else
                            RsRegistrazione.Edit()
                            If Tipo2 = "O" Then
                                RsRegistrazione.Fields("Codice").Value = "2" & Codice2.ToString("00000")
                            Else
                                RsRegistrazione.Fields("Codice").Value = "1" & Codice2.ToString("00000")
                            End If
                            RsRegistrazione.Update()
                        End If

                        ' FindNext searches on from the current row with the same criteria, and
                        ' the loop ends when NoMatch turns True.
                        RsRegistrazione.FindNext(SQL)
                    Loop
                Else
                    ' Rows already under a "2" code are never split. They are only recoded to the
                    ' target, whatever the amounts.
                    SQL = SQL & " and Codice = '2" & Codice1.ToString("00000") & "'"
                    If Importo1 > 0 Then
                        SQL = SQL & " and Restante = " & Sistema(Importo1, 4)
                    Else
                        SQL = SQL & " and Restante > 0"
                    End If
                    RsRegistrazione.FindFirst(SQL)
                    Do While RsRegistrazione.NoMatch = False
                        RsRegistrazione.Edit()
                        If Tipo2 = "O" Then
                            RsRegistrazione.Fields("Codice").Value = "2" & Codice2.ToString("00000")
                        Else
                            RsRegistrazione.Fields("Codice").Value = "1" & Codice2.ToString("00000")
                        End If
                        RsRegistrazione.Update()
                        RsRegistrazione.FindNext(SQL)
                    Loop
                End If
            Case "R"

                ' The "R" case ignores Tipo1 and Tipo2. It always looks for a "2" code and
                ' rewrites it with the "1" prefix and Codice2.
                SQL = SQL & " and Codice = '2" & Codice1.ToString("00000") & "'"
                If Importo1 > 0 Then
                    SQL = SQL & " and Restante = " & Sistema(Importo1, 4)
                Else
                    SQL = SQL & " and Restante > 0"
                End If
                RsRegistrazione.FindFirst(SQL)
                Do While RsRegistrazione.NoMatch = False
                    RsRegistrazione.Edit()
                    RsRegistrazione.Fields("Codice").Value = "1" & Codice2.ToString("00000")
                    RsRegistrazione.Update()
                    RsRegistrazione.FindNext(SQL)
                Loop
        End Select
        DbReg.Close()
        DbMRe.Close()
    End Sub
    ''' <summary>
    ''' Works like CollegaAcconti on Caparre_Prenotazione, but holders are numeric columns, not
    ''' prefixed text. Tipo1 "P" selects by booking number and room, and any other Tipo1 selects by
    ''' client code. Camera1 and Camera2 name the source and target room. "S" transfers or splits,
    ''' "R" clears the client code back to 0, and any other Stato changes nothing.
    ''' </summary>
    Public Sub CollegaCaparra(ByVal Tipo1 As String, ByVal Codice1 As Integer, ByVal Importo1 As Decimal, ByVal Camera1 As String,
                              ByVal Tipo2 As String, ByVal Codice2 As Integer, ByVal Importo2 As Decimal, ByVal Camera2 As String,
                              ByVal Stato As String)

        Dim SQL As String
        Dim DbCap As DAO.Database
        Dim RsCaparra As DAO.Recordset
        Dim DbMCa As DAO.Database
        Dim RsMovimentoCaparra As DAO.Recordset

        SQL = "NumeroHotel = " & HotelRif

        DbCap = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Caparre_Prenotazione.MDB")
        RsCaparra = DbCap.OpenRecordset("Select * from Caparre_Prenotazione Where NumeroHotel = " & HotelRif, DAO.RecordsetTypeEnum.dbOpenDynaset)
        DbMCa = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Caparre_Prenotazione.MDB")
        RsMovimentoCaparra = DbMCa.OpenRecordset("Select * from Caparre_Prenotazione Where NumeroHotel = " & HotelRif, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Select Case Stato
            Case "S"
                If Tipo1 = "P" Then
                    ' The booking must not yet be tied to a client (CodiceCliente 0). The room
                    ' must equal Camera1 or be a single space, and quotes in Camera1 are doubled
                    ' so the criteria string stays valid.
                    SQL = SQL & " and NumeroPrenotazione = " & Codice1 & " and CodiceCliente = 0 " & " and (NumeroCamera = '" & Replace(Camera1, "'", "''") & "' or NumeroCamera = ' ')"
                    ' Unlike CollegaAcconti, a zero or negative Importo1 adds no amount condition
                    ' at all, so every matching row is moved whole.
                    If Importo1 > 0 Then SQL = SQL & " and ImportoRicevuto = " & Sistema(Importo1, 4)
                    RsCaparra.FindFirst(SQL)
                    Do While RsCaparra.NoMatch = False
                        ' Partial transfer: the new row gets Importo2 as ImportoRicevuto and
                        ' Camera2 as its room. With Tipo2 "O" it keeps the booking and gets client
                        ' Codice2; otherwise it moves to booking Codice2 and keeps the client.
                        If Importo1 > 0 And Importo2 > 0 Then
                            RsMovimentoCaparra.AddNew()
                            RsMovimentoCaparra.Fields("NumeroHotel").Value = HotelRif
                            RsMovimentoCaparra.Fields("NumeroConto").Value = RsCaparra.Fields("NumeroConto").Value
                            If Tipo2 = "O" Then
                                RsMovimentoCaparra.Fields("NumeroPrenotazione").Value = RsCaparra.Fields("NumeroPrenotazione").Value
                                RsMovimentoCaparra.Fields("CodiceCliente").Value = Codice2
                            Else
                                RsMovimentoCaparra.Fields("NumeroPrenotazione").Value = Codice2
                                RsMovimentoCaparra.Fields("CodiceCliente").Value = RsCaparra.Fields("CodiceCliente").Value
                            End If
                            RsMovimentoCaparra.Fields("DataScadenza").Value = RsCaparra.Fields("DataScadenza").Value
                            RsMovimentoCaparra.Fields("Importo").Value = RsCaparra.Fields("Importo").Value
                            RsMovimentoCaparra.Fields("DataRicevimento").Value = RsCaparra.Fields("DataRicevimento").Value
                            RsMovimentoCaparra.Fields("ImportoRicevuto").Value = Importo2
                            RsMovimentoCaparra.Fields("TipoPagamento").Value = RsCaparra.Fields("TipoPagamento").Value
                            RsMovimentoCaparra.Fields("NoteCaparra").Value = RsCaparra.Fields("NoteCaparra").Value
                            RsMovimentoCaparra.Fields("NumeroCamera").Value = Camera2
                            RsMovimentoCaparra.Update()

                            RsCaparra.Edit()
                            ' The source is set to Importo1 - Importo2 rather than reduced from
                            ' its stored value. This matches because the criteria already require
                            ' ImportoRicevuto = Importo1. For example, 200 and 50 leave 150 on the
                            ' source and put 50 on the new row.
                            RsCaparra.Fields("ImportoRicevuto").Value = Importo1 - Importo2
                            RsCaparra.Update()
                        Else
                            RsCaparra.Edit()
                            ' A whole-row move to a client (Tipo2 "O") leaves the room unchanged.
                            ' Only a move to another booking also takes Camera2.
                            If Tipo2 = "O" Then
                                RsCaparra.Fields("CodiceCliente").Value = Codice2
                            Else
                                RsCaparra.Fields("NumeroPrenotazione").Value = Codice2
                                RsCaparra.Fields("NumeroCamera").Value = Camera2
                            End If
                            RsCaparra.Update()
                        End If

                        RsCaparra.FindNext(SQL)
                    Loop
                Else
                    ' When the source is a client, only the client code is replaced. Booking and
                    ' room stay as they are.
                    SQL = SQL & " and CodiceCliente = " & Codice1
                    If Importo1 > 0 Then SQL = SQL & " and ImportoRicevuto = " & Sistema(Importo1, 4)
                    RsCaparra.FindFirst(SQL)
                    Do While RsCaparra.NoMatch = False
                        RsCaparra.Edit()
                        RsCaparra.Fields("CodiceCliente").Value = Codice2
                        RsCaparra.Update()
                        RsCaparra.FindNext(SQL)
                    Loop
                End If
            Case "R"

                ' The release matches on client code and optional amount alone, so rows of any
                ' booking held by Codice1 are set back to client 0.
                SQL = SQL & " and CodiceCliente = " & Codice1
                If Importo1 > 0 Then SQL = SQL & " and ImportoRicevuto = " & Sistema(Importo1, 4)
                RsCaparra.FindFirst(SQL)
                Do While RsCaparra.NoMatch = False
                    RsCaparra.Edit()
                    RsCaparra.Fields("CodiceCliente").Value = 0
                    RsCaparra.Update()
                    RsCaparra.FindNext(SQL)
                Loop
        End Select
        DbCap.Close()
        DbMCa.Close()
    End Sub
    ''' <summary>
    ''' Returns a guest count for one booking, room and arrival date, or 0 when nothing matches.
    ''' Tipo 1 reads the stored NumeroPersone of the first matching room row. Any other Tipo counts
    ''' the matching rows in Scheda_Cliente.
    ''' </summary>
    Public Function CercaPaxCamPreno(ByVal NumPreno As Integer, ByVal Camera As String, ByVal DataA As String, ByVal Tipo As Integer) As Integer
        Dim NumeroPax As Integer
        Dim SQL As String
        Dim Db As DAO.Database
        Dim RsRs As DAO.Recordset
        Dim DataArrivo As String

        NumeroPax = 0
        ' Quotes in the room name are doubled because it is placed inside quoted criteria below.
        Camera = Replace(Camera, "'", "''")
        SQL = "NumeroHotel = " & HotelRif
        If Tipo = 1 Then
            ' DataA is read as dd/mm/yyyy. Characters 7-10, 4-5 and 1-2 are joined into a yyyymmdd
            ' string to compare with the text DataArrivo column, so any other input layout gives a
            ' key that will not match.
            DataArrivo = Mid(DataA, 7, 4) & Mid(DataA, 4, 2) & Mid(DataA, 1, 2)
            Db = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
            RsRs = Db.OpenRecordset("Select * from Camere_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumPreno, DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsRs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumPreno & " and NumeroCamera = '" & Camera & "' and DataArrivo = '" & DataArrivo & "'")
            If RsRs.NoMatch = False Then NumeroPax = RsRs.Fields("NumeroPersone").Value
            Db.Close()
        Else
            DataArrivo = Mid(DataA, 7, 4) & Mid(DataA, 4, 2) & Mid(DataA, 1, 2)
            Db = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
            RsRs = Db.OpenRecordset("Select * from Scheda_Cliente Where NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumPreno, DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsRs.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumPreno & " and NumeroCamera = '" & Camera & "' and DataArrivo = '" & DataArrivo & "'")
            ' Each FindNext hit adds one, so the result is the number of rows for that room and
            ' arrival.
            Do While RsRs.NoMatch = False
                NumeroPax = NumeroPax + 1
                RsRs.FindNext("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & NumPreno & " and NumeroCamera = '" & Camera & "' and DataArrivo = '" & DataArrivo & "'")
            Loop
            Db.Close()
        End If

        CercaPaxCamPreno = NumeroPax
    End Function
    ''' <summary>
    ''' The caller supplies and owns the open recordset, which must carry NumeroHotel, Sigla and
    ''' Tipologia. Its current position is moved by the search. An unknown room gives "A".
    ''' </summary>
    Public Function TipoCamera(ByVal Camera As String, ByVal RsTCam As DAO.Recordset) As String
        Dim Tipo As String
        Dim SQL As String

        Tipo = ""

        SQL = "NumeroHotel = " & HotelRif
        SQL = SQL & " and Sigla = '" & Replace(Camera, "'", "''") & "'"
        RsTCam.FindFirst(SQL)
        If RsTCam.NoMatch = False Then
            Tipo = RsTCam.Fields("Tipologia").Value
        Else
            Tipo = "A"
        End If

        TipoCamera = Tipo
    End Function
    ''' <summary>
    ''' Clears the grid's columns and refills the combo box with the names of map files in the
    ''' IMPOSTAZIONI folder whose names start with PCLocal. The first name is then selected if any
    ''' was found.
    ''' </summary>
    Public Sub CaricaGiornaliero()
        SPHERA_Main.DataGridView1.Columns.Clear()
        SPHERA_Main.ComboBox1.Items.Clear()
        ' Dir with a pattern returns the first matching name, and each Dir() call with no argument
        ' returns the next one. An empty string ends the list. The path is relative to the current
        ' directory.
        Dim Filename As String = Dir("IMPOSTAZIONI/" & PCLocal & "MappaCamere*.txt")
        Do Until Filename = ""
            SPHERA_Main.ComboBox1.Items.Add(Filename)
            Filename = Dir()
        Loop
        If SPHERA_Main.ComboBox1.Items.Count > 0 Then SPHERA_Main.ComboBox1.Text = SPHERA_Main.ComboBox1.Items(0)
    End Sub
    Public Sub BackupDatabase(ByRef Percorso As String)
        ' Only an existing file is started: Dir("") (Cancel in the InputBox) and Dir of a folder
        ' return a file inside it, and Shell then threw. Shell does not wait for it to finish.
        If IO.File.Exists(Percorso) Then
            Shell(Percorso, vbNormalFocus)
        End If
    End Sub
    ''' <summary>
    ''' Translates only the direct children of the form; controls inside containers are not visited.
    ''' Each caption is looked up in Testo1, and a found row supplies the column chosen by SHLingua.
    ''' A language code outside the six cases leaves the caption unchanged.
    ''' </summary>
    Public Sub TraduzioniTesto(ByRef Modulo As Form)
        Dim Dba As DAO.Database
        Dim RsA As DAO.Recordset
        Dba = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & "Multilingua.mdb")
        RsA = Dba.OpenRecordset("Multilingua", DAO.RecordsetTypeEnum.dbOpenDynaset)

        For Each Ctrl As Control In Modulo.Controls
            ' The caption passes through Sistema before the lookup, and any "´" in the result
            ' becomes two quotes in the criteria.
            RsA.FindFirst("Testo1 = '" & Replace(Sistema(Ctrl.Text, 0), "´", "''") & "'")
            If RsA.NoMatch = False Then
                Select Case SHLingua
                    Case "I"
                        Ctrl.Text = RsA.Fields("Testo1").Value
                    Case "UK"
                        Ctrl.Text = RsA.Fields("Testo2").Value
                    Case "D"
                        Ctrl.Text = RsA.Fields("Testo3").Value
                    Case "F"
                        Ctrl.Text = RsA.Fields("Testo4").Value
                    Case "E"
                        Ctrl.Text = RsA.Fields("Testo5").Value
                    Case "HR"
                        Ctrl.Text = RsA.Fields("Testo6").Value
                End Select
            Else
                ' An unknown caption is added to the table with a trailing space, hotel number 1
                ' and a single space in every other language column. The control keeps its current
                ' text.
                RsA.AddNew()
                RsA.Fields("NumeroHotel").Value = 1
                RsA.Fields("Testo1").Value = Ctrl.Text & " "
                RsA.Fields("Testo2").Value = " "
                RsA.Fields("Testo3").Value = " "
                RsA.Fields("Testo4").Value = " "
                RsA.Fields("Testo5").Value = " "
                RsA.Fields("Testo6").Value = " "
                RsA.Update()
            End If
        Next
        Dba.Close()
    End Sub
    Public Function CreaStringa(I As Integer, T As String) As String
        Dim NumeroPrint As Integer
        Dim MyString As String

        MyString = ""
        For NumeroPrint = 1 To I
            MyString = MyString & T
        Next

        CreaStringa = MyString
    End Function
#End Region

End Module
