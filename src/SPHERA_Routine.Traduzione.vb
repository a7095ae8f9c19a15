' Looks up a text in the Multilingua table of Multilingua.mdb, in the folder named by the SHDATI
' environment variable. It matches the text in the column chosen by SHLingua and returns that
' row's Testo1 value.
Imports Microsoft.Win32


Partial Module SPHERA_Routine

#Region "Traduzione nella lingua"
    Public Function TM1(ByRef Testo As String) As String
        Dim DbM As DAO.Database
        Dim RSm As DAO.Recordset
        '*****************************************************************
        TM1 = Testo
        DbM = DAODBEngine_definst.OpenDatabase(Environ("SHDATI") + "Multilingua.mdb")
        RSm = DbM.OpenRecordset("Multilingua", DAO.RecordsetTypeEnum.dbOpenDynaset)
        Select Case SHLingua
            Case "I"
                ' Single quotes are doubled so the text can sit inside the quoted FindFirst
                ' criterion; for example, L'uomo becomes 'L''uomo'.
                RSm.FindFirst("Testo1 = '" & Replace(Testo, "'", "''") & "'")
                If Not RSm.NoMatch Then TM1 = RSm.Fields("Testo1").Value
            Case "UK"
                RSm.FindFirst("Testo2 = '" & Replace(Testo, "'", "''") & "'")
                If Not RSm.NoMatch Then TM1 = RSm.Fields("Testo1").Value
            Case "D"
                RSm.FindFirst("Testo3 = '" & Replace(Testo, "'", "''") & "'")
                If Not RSm.NoMatch Then TM1 = RSm.Fields("Testo1").Value
            Case "F"
                RSm.FindFirst("Testo4 = '" & Replace(Testo, "'", "''") & "'")
                If Not RSm.NoMatch Then TM1 = RSm.Fields("Testo1").Value
            Case "E"
                RSm.FindFirst("Testo5 = '" & Replace(Testo, "'", "''") & "'")
                If Not RSm.NoMatch Then TM1 = RSm.Fields("Testo1").Value
            Case "HR"
                RSm.FindFirst("Testo6 = '" & Replace(Testo, "'", "''") & "'")
                If Not RSm.NoMatch Then TM1 = RSm.Fields("Testo1").Value
        End Select
        DbM.Close()
        ' A stored "?" (surrounding spaces ignored) counts as no translation, so the original text
        ' is returned instead.
        If Trim(TM1) = "?" Then TM1 = Testo : Exit Function

    End Function


#End Region


#Region "DAODBEngine_definst (Instance Data Declaraion)"

#End Region

End Module
