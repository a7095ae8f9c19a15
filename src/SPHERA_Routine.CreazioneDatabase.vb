' Helpers for help text, database schema building and room occupancy. LeggiHelp reads a help text
' file, speaks each line and then shows the whole text in a message box. CreazioneDatabase1 reads
' a .DBT description file and, one field per line, creates or extends Access .MDB databases in the
' folder named by the SHDATI environment variable. PaxCam counts the guest records for a room on a
' given date. The three routines share no module-level state, and each opens its own file or
' database.
Partial Module SPHERA_Routine

    Sub LeggiHelp(ByRef Testo As String)
        Dim IDFile As Integer
        Dim RigaTesto As String
        Dim TESTOHelp As String
        TESTOHelp = ""
        IDFile = FreeFile()
        FileOpen(IDFile, "HELP/" & Testo & ".txt", OpenMode.Input)
        While Not EOF(IDFile)
            RigaTesto = LineInput(IDFile)
            ' Each line passes through TM before it is added to the text and spoken, so the
            ' message box shows exactly what is read aloud.
            TESTOHelp = TESTOHelp & TM(RigaTesto) & vbCrLf
            ' SpeakAsync returns at once, so the message box opens while the speech is still
            ' running.
            Synt.SpeakAsync(TM(RigaTesto))
        End While
        FileClose(IDFile)
        MsgBox(TESTOHelp, vbExclamation, TM("Informazioni di supporto"))
    End Sub

    Sub CreazioneDatabase1(ByRef Testo As String)
        Dim MyDB As DAO.Database = Nothing
        Dim DBTab As DAO.TableDef
        Dim IDFile As Integer = 0
        Dim Riga As String = ""
        Dim NomeDB As String = ""
        Dim NomeTabella As String = ""
        Dim ErroreGen As Integer = 0

        'Attivo la gestione degli errori specificando la parte di codice da eseguire
        On Error GoTo GestErr
        IDFile = FreeFile()                                                 'Prelevo il primo ID file disponibile che mi permetterà di procedere con
        FileOpen(IDFile, Testo & ".DBT", OpenMode.Input)                    'Apro in sola lettura il file con le note appropriate
        ' The first line is read before the loop, so each pass handles the line already held and
        ' reads the next one at its end.
        Riga = LineInput(IDFile)                                            'Prelevo dal file di testo la riga del file da interpretare
        While Not EOF(IDFile)                                               'Eseguo il ciclo ripetitivo fino alla fine dei dati
            ErroreGen = 0
            If Microsoft.VisualBasic.Left(Riga, 1) = "[" Then
                ' Takes the text between the bracket and its last four characters: for
                ' "[Clienti.MDB]" InStr gives 13, 13-6=7, so Mid returns "Clienti".
                Riga = Microsoft.VisualBasic.Mid(Riga, 2, InStr(Riga, "]") - 6)
                NomeDB = Riga
                ' The previous database is closed before the next bracketed section opens or
                ' creates its own.
                If Not MyDB Is Nothing Then MyDB.Close()
                If Dir(Environ("SHDATI") & NomeDB & ".MDB") > "" Then
                    MyDB = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & NomeDB & ".MDB")
                Else
                    MyDB = DAODBEngine_definst.CreateDatabase(Environ("SHDATI") & NomeDB & ".MDB", ";LANGID=0x0409;CP=1252;COUNTRY=0")
                End If
                Riga = LineInput(IDFile)
            End If
            ' The line's first four parts become table name, field name, DAO field type and size
            ' for CreateField.
            NomeTabella = TagliaTesto(Riga, 1)
            ' If the table is missing, this raises 3265; the handler sets ErroreGen and resumes at
            ' the If below.
            DBTab = MyDB.TableDefs(NomeTabella)
            If ErroreGen = 3265 Then
                DBTab = MyDB.CreateTableDef(NomeTabella)
                DBTab.Fields.Append(DBTab.CreateField(TagliaTesto(Riga, 2), Val(TagliaTesto(Riga, 3)), Val(TagliaTesto(Riga, 4))))
                MyDB.TableDefs.Append(DBTab)
                ' After a new table is appended, the database is reopened from the same path for
                ' the lines that follow.
                MyDB.Close()
                MyDB = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & NomeDB & ".MDB")
            Else
                DBTab.Fields.Append(DBTab.CreateField(TagliaTesto(Riga, 2), Val(TagliaTesto(Riga, 3)), Val(TagliaTesto(Riga, 4))))
            End If
            Riga = LineInput(IDFile)                                        'Prelevo dal file di testo la riga del file da interpretare
        End While

        ' The loop stops once EOF is true after reading the last line, so that line is handled
        ' here. ErroreGen is reset first so an earlier 3265 does not force a new table.
        ErroreGen = 0
        NomeTabella = TagliaTesto(Riga, 1)
        DBTab = MyDB.TableDefs(NomeTabella)
        If ErroreGen = 3265 Then
            DBTab = MyDB.CreateTableDef(NomeTabella)
            DBTab.Fields.Append(DBTab.CreateField(TagliaTesto(Riga, 2), Val(TagliaTesto(Riga, 3)), Val(TagliaTesto(Riga, 4))))
            MyDB.TableDefs.Append(DBTab)
            MyDB.Close()
            MyDB = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") & NomeDB & ".MDB")
        Else
            DBTab.Fields.Append(DBTab.CreateField(TagliaTesto(Riga, 2), Val(TagliaTesto(Riga, 3)), Val(TagliaTesto(Riga, 4))))
        End If
        FileClose(IDFile)
        MyDB.Close()

        Exit Sub

GestErr:
        If Err.Number = 91 Then
            ErroreGen = 91
            Resume Next
        End If
        If Err.Number = 3265 Then
            ErroreGen = 3265
            Resume Next
        End If
        Resume Next
    End Sub

    Function PaxCam(NCam As String, DataR As String) As Integer
        Dim MyDB As DAO.Database
        Dim MyTab As DAO.Recordset
        Dim LN As Integer
        ' Apostrophes are doubled so the values can sit inside the quoted SQL literals.
        Dim DataQ As String = Replace(DataR, "'", "''")
        Dim CamQ As String = Replace(NCam, "'", "''")
        LN = 0
        MyDB = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
        MyTab = MyDB.OpenRecordset("Select * From Scheda_Cliente Where DataArrivo <= '" & DataQ & "' and DataPartenza > '" & DataQ & "' and NumeroCamera = '" & CamQ & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' FindFirst and FindNext repeat the query's own criteria, so every row of the recordset
        ' counts once. A stay is counted from its arrival date but not on its departure date.
        MyTab.FindFirst("DataArrivo <= '" & DataQ & "' and DataPartenza > '" & DataQ & "' and NumeroCamera = '" & CamQ & "'")
        While Not MyTab.NoMatch
            LN = LN + 1
            MyTab.FindNext("DataArrivo <= '" & DataQ & "' and DataPartenza > '" & DataQ & "' and NumeroCamera = '" & CamQ & "'")
        End While
        MyDB.Close()
        PaxCam = LN
    End Function

End Module
