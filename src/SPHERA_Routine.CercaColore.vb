' Looks up room data for the current hotel (HotelRif) in separate Access databases under the
' folder named by the SHDATI environment variable, using DAO. Each routine opens its own database,
' searches it and closes it before returning. TipoCamera returns a room's type. CercaColore picks
' an RGB colour, falling back to more general rows when no exact row exists. CtrlDispo31 checks
' whether a room is free over a date range and leaves a message about the last conflict found in
' the shared StrApp.
Imports VB = Microsoft.VisualBasic

Partial Module SPHERA_Routine
    Function TipoCamera(ByVal Cam As String) As String
        Dim DB4 As DAO.Recordset, Db As DAO.Database
        ' Stays empty when no row matches the hotel and room number.
        TipoCamera = ""
        Db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") + "NumeriCamere.mdb")
        DB4 = Db.OpenRecordset("NumeriCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)
        DB4.FindFirst("NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Cam, "'", "''") & "'")
        If Not DB4.NoMatch Then
            TipoCamera = DB4.Fields("TipoCamera").Value
        End If
        Db.Close()
    End Function
    Sub CercaColore(ByVal Tipo As String, ByVal TipoColore As String, ByVal Tipo1 As String, ByVal Utente As String, ByVal Codice As Integer, ByVal CodiceDitta As Integer, ByRef CodiceGreen As Integer, ByRef CodiceRed As Integer, ByRef CodiceBlue As Integer)
        Dim Db2 As DAO.Database, DB4 As DAO.Recordset
        Db2 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") + "Colori.mdb")
        DB4 = Db2.OpenRecordset("Colori", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' A blank TipoColore skips the user-specific lookup and goes straight to the SFONDO rows.
        If TipoColore.Trim > "" Then
            DB4.FindFirst("Tipo = '" & Replace(Tipo1, "'", "''") & "' and Utente = '" & Replace(TipoColore, "'", "''") & "' and Codice = " & Codice)
            If Not DB4.NoMatch Then
                CodiceRed = DB4.Fields("R").Value
                CodiceGreen = DB4.Fields("G").Value
                CodiceBlue = DB4.Fields("B").Value
                Db2.Close()
                Exit Sub
            Else
                ' With no user-specific row, the first character of Tipo1 is dropped before the
                ' SFONDO search, so "XCAM" is searched as "CAM".
                Tipo1 = VB.Right(Tipo1, Len(Tipo1) - 1)
            End If
        End If

        ' The company's SFONDO row is tried first, then the SFONDO row with Codice 0. If neither
        ' exists, the ByRef colour values keep whatever the caller passed in.
        DB4.FindFirst("Tipo = '" & Replace(Tipo1, "'", "''") & "' and Utente = 'SFONDO' and Codice = " & CodiceDitta)
        If Not DB4.NoMatch Then
            CodiceRed = DB4.Fields("R").Value
            CodiceGreen = DB4.Fields("G").Value
            CodiceBlue = DB4.Fields("B").Value
        Else
            DB4.FindFirst("Tipo = '" & Replace(Tipo1, "'", "''") & "' and Utente = 'SFONDO' and Codice = 0")
            If Not DB4.NoMatch Then
                CodiceRed = DB4.Fields("R").Value
                CodiceGreen = DB4.Fields("G").Value
                CodiceBlue = DB4.Fields("B").Value
            End If
        End If
        Db2.Close()
    End Sub
    ''' <summary>
    ''' Returns 1 when the room is free and 0 when a conflict is found.
    ''' </summary>
    Function CtrlDispo31(ByVal Camera As String, ByVal Data1 As String, ByVal Data2 As String, ByVal Data3 As String, ByVal Tipo As String, ByVal Codice As Long) As Integer
        Dim Db As DAO.Database, DB1 As DAO.Database, DB2 As DAO.Database, DB5 As DAO.Recordset, DB6 As DAO.Recordset, DB3 As DAO.Recordset
        CtrlDispo31 = 1
        ' Turns "dd/mm/yyyy" into "yyyymmdd", so the string comparisons in the queries follow date
        ' order.
        Dim Data21 As String = VB.Mid(Data1, 7, 4) & VB.Mid(Data1, 4, 2) & VB.Mid(Data1, 1, 2)
        Dim Data22 As String = VB.Mid(Data2, 7, 4) & VB.Mid(Data2, 4, 2) & VB.Mid(Data2, 1, 2)
        Dim Data23 As String = VB.Mid(Data3, 7, 4) & VB.Mid(Data3, 4, 2) & VB.Mid(Data3, 1, 2)
        DB2 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") + "Generico.mdb")
        ' The room is unusable if an out-of-service period starts before Data2 and ends on or
        ' after Data1.
        DB6 = DB2.OpenRecordset("Select NumeroCamera From Camere_Inagibili Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Camera, "'", "''") & "' and DataInizio < '" & Replace(Data22, "'", "''") & "' and DataFine >= '" & Replace(Data21, "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
        If DB6.RecordCount > 0 Then
            CtrlDispo31 = 0
            StrApp = "Trovata Camera Inagibile"
        End If
        DB2.Close()
        ' Guest records are skipped only when Tipo is "O" and Codice is 0.
        If Tipo <> "O" Or Codice <> 0 Then
            DB1 = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") + "Scheda_Cliente.mdb")
            DB5 = DB1.OpenRecordset("Select NumeroProgressivo,NumeroPrenotazione From Scheda_Cliente Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Camera, "'", "''") & "' and Partito <> 'S' and DataArrivo < '" & Replace(Data22, "'", "''") & "' and DataPartenza > '" & Replace(Data21, "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
            If DB5.RecordCount > 0 Then
                CtrlDispo31 = 0
                DB5.FindFirst("NumeroProgressivo > 0")
                While Not DB5.NoMatch
                    StrApp = TM("Trovato Cliente n. ") & DB5.Fields("NumeroProgressivo").Value
                    ' A guest whose progressive or booking number equals Codice sets the result
                    ' back to 1. This overrides earlier conflicts, including an out-of-service
                    ' hit.
                    If DB5.Fields("NumeroProgressivo").Value = Codice Or (DB5.Fields("NumeroPrenotazione").Value = Codice And Codice > 0) Then
                        CtrlDispo31 = 1
                    End If
                    DB5.FindNext("NumeroProgressivo > 0")
                End While
            End If
            DB1.Close()
        End If

        Db = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") + "Camere_Prenotazione.mdb")
        ' The strict comparisons mean a stay that departs exactly on Data1 does not overlap, so
        ' back-to-back bookings are allowed.
        DB3 = Db.OpenRecordset("Select NumeroPrenotazione,DataArrivo,DataPartenza From Camere_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Camera, "'", "''") & "' and NumeroPersone > 0 and (TipoPrenotazione = 'C' or TipoPrenotazione = 'D' or TipoPrenotazione = 'O' or TipoPrenotazione = 'R') and DataArrivo < '" & Replace(Data22, "'", "''") & "' and DataPartenza > '" & Replace(Data21, "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
        DB3.FindFirst("NumeroPrenotazione > 0")

        While Not DB3.NoMatch
            ' Any other booking is a conflict. The booking numbered Codice conflicts only when its
            ' arrival is not Data23.
            If DB3.Fields("NumeroPrenotazione").Value <> Codice Then
                CtrlDispo31 = 0
                StrApp = TM("Trovata Prenotazione n. ") & DB3.Fields("NumeroPrenotazione").Value
            Else
                If DB3.Fields("DataArrivo").Value <> Data23 Then
                    CtrlDispo31 = 0
                    StrApp = TM("Trovata Prenotazione n. ") & DB3.Fields("NumeroPrenotazione").Value
                End If
            End If
            DB3.FindNext("NumeroPrenotazione > 0")
        End While
        Db.Close()
    End Function
End Module
