' Stand-in for DAO, the Jet data access library that the program reaches through COM (there is no
' COM here). It hands on to SQLite through Mono.Data.Sqlite: each .mdb path is one SQLite file.
' Only the members that SPHERA calls are here, with the Jet behaviour that the program relies on:
' file names found whatever their case, text compared without regard to case, Jet SQL (a table read
' from another file with "In '<path>'", left(), right(), len()), dynaset records kept in their
' order, queries whose "PARAMETERS" are handed on to SQLite parameters, and errors raised as
' COMException with the Jet number in the HResult (&H800A0000 + N).
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace DAO

    Public Enum RecordsetTypeEnum
        dbOpenTable = 1
        dbOpenDynaset = 2
        dbOpenSnapshot = 4
        dbOpenForwardOnly = 8
    End Enum

    Friend Module Jet
        Private Registrate As Boolean = False

        ' Err.Number in the caller's error handler is N.
        Friend Function Errore(ByVal N As Integer, ByVal Testo As String) As Exception
            Return New COMException(Testo, &H800A0000 + N)
        End Function

        Friend Function ErroreSqlite(ByVal Ex As SqliteException) As Exception
            Dim M As String = Ex.Message.ToLowerInvariant()
            If M.Contains("no such table") Then Return Errore(3078, Ex.Message)
            If M.Contains("no such column") Then Return Errore(3061, Ex.Message)
            If M.Contains("duplicate column") Then Return Errore(3191, Ex.Message)
            If M.Contains("already exists") Then Return Errore(3010, Ex.Message)
            If M.Contains("syntax error") Then Return Errore(3075, Ex.Message)
            Return Errore(3000, Ex.Message)
        End Function

        ' The path as it is on disk, looking the file name up without regard to case; Nothing when
        ' there is no such file.
        Friend Function TrovaFile(ByVal Percorso As String) As String
            If File.Exists(Percorso) Then Return Percorso
            Dim Cartella As String = Path.GetDirectoryName(Percorso)
            If Cartella = "" Then Cartella = "."
            If Directory.Exists(Cartella) Then
                For Each F As String In Directory.GetFiles(Cartella)
                    If String.Equals(Path.GetFileName(F), Path.GetFileName(Percorso), StringComparison.OrdinalIgnoreCase) Then Return F
                Next
            End If
            Return Nothing
        End Function

        Friend Function Connetti(ByVal Percorso As String) As SqliteConnection
            If Not Registrate Then
                SqliteFunction.RegisterFunction(GetType(FunzioneLeft))
                SqliteFunction.RegisterFunction(GetType(FunzioneRight))
                Registrate = True
            End If
            Dim C As New SqliteConnection("Data Source=" & Percorso & ";Version=3;Default Timeout=10")
            C.Open()
            Return C
        End Function

        ' Jet's left(), right() and len() under SQLite's names, outside the quoted literals.
        Friend Function TraduciFunzioni(ByVal Sql As String) As String
            Dim Parti() As String = Sql.Split("'"c)
            For i As Integer = 0 To Parti.Length - 1 Step 2
                Parti(i) = Regex.Replace(Parti(i), "\b(left|right)\s*\(", "jet$1(", RegexOptions.IgnoreCase)
                Parti(i) = Regex.Replace(Parti(i), "\blen\s*\(", "length(", RegexOptions.IgnoreCase)
            Next
            Return String.Join("'", Parti)
        End Function

        ' DAO field type codes and the column types that keep them in SQLite.
        Friend Function TipoColonna(ByVal Tipo As Integer, ByVal Dimensione As Integer) As String
            Select Case Tipo
                Case 1 : Return "BIT"
                Case 2 : Return "TINYINT"
                Case 3 : Return "SMALLINT"
                Case 4 : Return "INT"
                Case 5 : Return "CURRENCY"
                Case 6 : Return "REAL"
                Case 7 : Return "DOUBLE"
                Case 8 : Return "DATETIME"
                ' SQLite does not enforce the length in TEXT(n), so a longer string is stored
                ' whole, where Jet raises an error for text longer than the field.
                Case 10 : Return "TEXT(" & If(Dimensione > 0, Dimensione, 255) & ") COLLATE NOCASE"
                Case 12 : Return "NTEXT COLLATE NOCASE"
                ' Binary, long binary and any other type not listed raise 3259 here, although DAO
                ' accepts them.
                Case Else : Throw Errore(3259, "Invalid field data type.")
            End Select
        End Function

        Friend Function TipoDao(ByVal Dichiarato As String) As Integer
            Dim D As String = Dichiarato.ToUpperInvariant()
            If D.StartsWith("TEXT") Then Return 10
            Select Case D
                Case "BIT" : Return 1
                Case "TINYINT" : Return 2
                Case "SMALLINT" : Return 3
                Case "INT" : Return 4
                Case "CURRENCY" : Return 5
                Case "REAL" : Return 6
                Case "DOUBLE" : Return 7
                Case "DATETIME" : Return 8
                Case "NTEXT" : Return 12
            End Select
            Return 0
        End Function

        ' A value of the field's DAO type, or DBNull for a null.
        Friend Function Converti(ByVal V As Object, ByVal Tipo As Integer) As Object
            If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
            Try
                Select Case Tipo
                    Case 1 : Return CBool(V)
                    Case 2 : Return CByte(V)
                    Case 3 : Return CShort(V)
                    Case 4 : Return CInt(V)
                    Case 5 : Return Math.Round(CDec(V), 4)
                    Case 6 : Return CSng(V)
                    Case 7 : Return CDbl(V)
                    Case 8 : Return CDate(V)
                    Case 10, 12 : Return CStr(V)
                End Select
                Return V
            Catch Ex As Exception When TypeOf Ex Is InvalidCastException OrElse TypeOf Ex Is OverflowException OrElse TypeOf Ex Is FormatException
                Throw Errore(3421, "Data type conversion error.")
            End Try
        End Function

        Friend Function PerSqlite(ByVal V As Object) As Object
            If TypeOf V Is Decimal Then Return CDbl(V)
            If TypeOf V Is Boolean Then Return If(CBool(V), -1, 0)
            If TypeOf V Is Date Then Return CDate(V).ToString("yyyy-MM-dd HH:mm:ss")
            Return V
        End Function
    End Module

    <SqliteFunction(Name:="jetleft", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class FunzioneLeft
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return Strings.Left(CStr(args(0)), CInt(args(1)))
        End Function
    End Class

    <SqliteFunction(Name:="jetright", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class FunzioneRight
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return Strings.Right(CStr(args(0)), CInt(args(1)))
        End Function
    End Class

    Public Class DBEngine
        Private ReadOnly Spazio As New Workspace

        ''' <summary>
        ''' The index is ignored and the one workspace is returned for any value, whereas DAO raises
        ''' error 3265 for an index past the open workspaces.
        ''' </summary>
        Public ReadOnly Property Workspaces(ByVal Index As Integer) As Workspace
            Get
                Return Spazio
            End Get
        End Property

        ''' <summary>
        ''' Options, ReadOnly and Connect are ignored, so a database that DAO would open read-only
        ''' or exclusive is opened here for writing and shared.
        ''' </summary>
        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Options As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Connect As Object = Nothing) As Database
            Return Spazio.OpenDatabase(Name)
        End Function

        ''' <summary>
        ''' Locale and Options are ignored, whereas DAO takes the collating order and the file
        ''' format from them.
        ''' </summary>
        Public Function CreateDatabase(ByVal Name As String, ByVal Locale As String, Optional ByVal Options As Object = Nothing) As Database
            If TrovaFile(Name) IsNot Nothing Then Throw Errore(3204, "Database already exists.")
            Return New Database(Name)
        End Function
    End Class

    Public Class Workspace
        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Options As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Connect As Object = Nothing) As Database
            Dim Trovato As String = TrovaFile(Name)
            If Trovato Is Nothing Then Throw Errore(3024, "Could not find file '" & Name & "'.")
            Return New Database(Trovato)
        End Function
    End Class

    Public Class Database
        Friend Connessione As SqliteConnection
        Private ReadOnly Allegati As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Private ReadOnly Tabelle As TableDefs

        Friend Sub New(ByVal Percorso As String)
            Connessione = Connetti(Percorso)
            Tabelle = New TableDefs(Me)
        End Sub

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Return Tabelle
            End Get
        End Property

        Public Function CreateTableDef(ByVal Name As String) As TableDef
            Return New TableDef(Me, Name, False)
        End Function

        ''' <summary>
        ''' Type, Options and LockEdit are ignored, so every recordset behaves as a dynaset.
        ''' FindFirst therefore works on a table-type recordset, where DAO raises error 3251, and a
        ''' snapshot can be edited.
        ''' </summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            Return New Recordset(Me, Name)
        End Function

        ''' <summary>
        ''' Name is ignored and the query is never saved, whereas in DAO a non-empty name stores the
        ''' QueryDef in the database's QueryDefs.
        ''' </summary>
        Public Function CreateQueryDef(ByVal Name As String, ByVal SQLText As String) As QueryDef
            Return New QueryDef(Me, SQLText)
        End Function

        Public Sub Close()
            If Connessione IsNot Nothing Then Connessione.Close()
            Connessione = Nothing
        End Sub

        Friend Function Comando(ByVal Sql As String, ByVal ParamArray Valori() As Object) As SqliteCommand
            If Connessione Is Nothing Then Throw Errore(3420, "Object invalid or no longer set.")
            Dim C As SqliteCommand = Connessione.CreateCommand()
            C.CommandText = Sql
            For i As Integer = 0 To Valori.Length - 1
                C.Parameters.Add(New SqliteParameter("@p" & i, PerSqlite(Valori(i))))
            Next
            Return C
        End Function

        Friend Sub Esegui(ByVal Sql As String, ByVal ParamArray Valori() As Object)
            Try
                Using C As SqliteCommand = Comando(Sql, Valori)
                    C.ExecuteNonQuery()
                End Using
            Catch Ex As SqliteException
                Throw ErroreSqlite(Ex)
            End Try
        End Sub

        Friend Function Valore(ByVal Sql As String, ByVal ParamArray Valori() As Object) As Object
            Try
                Using C As SqliteCommand = Comando(Sql, Valori)
                    Return C.ExecuteScalar()
                End Using
            Catch Ex As SqliteException
                Throw ErroreSqlite(Ex)
            End Try
        End Function

        ' Jet's "From T In '<path>'" reads T from another file: that file is attached under an
        ' alias, and the functions are given their SQLite names.
        Friend Function Traduci(ByVal Sql As String) As String
            Return TraduciFunzioni(Regex.Replace(Sql, "\bFrom\s+(\w+)\s+In\s+'([^']*)'", AddressOf Allega, RegexOptions.IgnoreCase))
        End Function

        Private Function Allega(ByVal M As Match) As String
            Dim Percorso As String = TrovaFile(M.Groups(2).Value)
            If Percorso Is Nothing Then Throw Errore(3024, "Could not find file '" & M.Groups(2).Value & "'.")
            If Not Allegati.ContainsKey(Percorso) Then
                Allegati(Percorso) = "allegato" & Allegati.Count
                Esegui("ATTACH DATABASE @p0 AS " & Allegati(Percorso), Percorso)
            End If
            Return "From " & Allegati(Percorso) & "." & M.Groups(1).Value
        End Function

        ' Column name and DAO type of each column of a table, in their order.
        Friend Function Colonne(ByVal Tabella As String) As List(Of KeyValuePair(Of String, Integer))
            Dim Elenco As New List(Of KeyValuePair(Of String, Integer))
            Dim Punto As Integer = Tabella.IndexOf("."c)
            Dim Sql As String = If(Punto > 0, "PRAGMA " & Tabella.Substring(0, Punto) & ".table_info(""" & Tabella.Substring(Punto + 1) & """)", "PRAGMA table_info(""" & Tabella & """)")
            Using C As SqliteCommand = Comando(Sql), L As SqliteDataReader = C.ExecuteReader()
                While L.Read()
                    Elenco.Add(New KeyValuePair(Of String, Integer)(CStr(L("name")), TipoDao(CStr(L("type")))))
                End While
            End Using
            Return Elenco
        End Function
    End Class

    ' Jet's "PARAMETERS name type, ...; <sql>": each declared name, outside the quoted literals,
    ' becomes the SQLite parameter @p<its place>, bound to the Value it is given (declared types are
    ' not checked).
    Public Class QueryDef
        Private ReadOnly Db As Database
        Private ReadOnly Testo As String
        Private ReadOnly Nomi As New List(Of String)
        Private ReadOnly Elenco As New List(Of Parameter)

        Friend Sub New(ByVal Db As Database, ByVal SQLText As String)
            Me.Db = Db
            Testo = SQLText
            Dim M As Match = Regex.Match(SQLText, "^\s*PARAMETERS\s+([^;]*);(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not M.Success Then Exit Sub
            Dim Parti() As String = M.Groups(2).Value.Split("'"c)
            For Each Dichiarazione As String In M.Groups(1).Value.Split(","c)
                Nomi.Add(Dichiarazione.Trim().Split(" "c)(0).Trim("["c, "]"c))
                Elenco.Add(New Parameter)
                For i As Integer = 0 To Parti.Length - 1 Step 2
                    Parti(i) = Regex.Replace(Parti(i), "\[?\b" & Regex.Escape(Nomi.Last()) & "\b\]?", "@p" & (Nomi.Count - 1), RegexOptions.IgnoreCase)
                Next
            Next
            Testo = String.Join("'", Parti)
        End Sub

        Public ReadOnly Property Parameters(ByVal Name As String) As Parameter
            Get
                Dim i As Integer = Nomi.FindIndex(Function(N) String.Equals(N, Name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw Errore(3265, "Item not found in this collection.")
                Return Elenco(i)
            End Get
        End Property

        ''' <summary>
        ''' A parameter never given a Value is bound as NULL, where DAO stops with error 3061 for
        ''' too few parameters.
        ''' </summary>
        Private Function Valori() As Object()
            Return Elenco.Select(Function(P) P.Value).ToArray()
        End Function

        Public Function OpenRecordset(Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            Return New Recordset(Db, Testo, Valori())
        End Function

        ''' <summary>
        ''' Options, such as dbFailOnError, are ignored, and any SQLite failure is raised at once.
        ''' </summary>
        Public Sub Execute(Optional ByVal Options As Object = Nothing)
            Db.Esegui(Db.Traduci(Testo), Valori())
        End Sub
    End Class

    Public Class Parameter
        Public Property Value As Object
    End Class

    Public Class TableDefs
        Private ReadOnly Db As Database

        Friend Sub New(ByVal Db As Database)
            Me.Db = Db
        End Sub

        ''' <summary>
        ''' Name is always read as a table name, so an ordinal such as TableDefs(0), which DAO
        ''' accepts, raises 3265 here unless a table is called "0".
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Name As Object) As TableDef
            Get
                Dim Nome As Object = Db.Valore("SELECT name FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", CStr(Name))
                If Nome Is Nothing OrElse IsDBNull(Nome) Then Throw Errore(3265, "Item not found in this collection.")
                Return New TableDef(Db, CStr(Nome), True)
            End Get
        End Property

        Public Sub Append(ByVal [Object] As TableDef)
            Dim Definizioni As New List(Of String)
            For Each F As Field In [Object].Fields.Definiti
                Definizioni.Add("""" & F.Name & """ " & TipoColonna(F.Type, F.Size))
            Next
            Db.Esegui("CREATE TABLE """ & [Object].Name & """ (" & String.Join(", ", Definizioni) & ")")
            [Object].Esistente = True
        End Sub
    End Class

    Public Class TableDef
        Friend ReadOnly Db As Database
        Friend Esistente As Boolean
        Private ReadOnly Campi As Fields

        Friend Sub New(ByVal Db As Database, ByVal Name As String, ByVal Esistente As Boolean)
            Me.Db = Db
            Me.Name = Name
            Me.Esistente = Esistente
            Campi = New Fields(Me)
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property Fields As Fields
            Get
                Return Campi
            End Get
        End Property

        Public Function CreateField(ByVal Name As String, ByVal Type As Integer, ByVal Size As Integer) As Field
            Return New Field(Name, Type, Size)
        End Function
    End Class

    Public Class Fields
        Private ReadOnly Tabella As TableDef
        Private ReadOnly Insieme As Recordset
        Friend ReadOnly Definiti As New List(Of Field)

        Friend Sub New(ByVal Tabella As TableDef)
            Me.Tabella = Tabella
        End Sub

        Friend Sub New(ByVal Insieme As Recordset)
            Me.Insieme = Insieme
        End Sub

        ''' <summary>
        ''' Name is always read as a field name, so Fields(0) looks for a field called "0" instead
        ''' of giving the first field as DAO does.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Name As Object) As Field
            Get
                If Insieme IsNot Nothing Then Return New Field(Insieme, Insieme.Colonna(CStr(Name)))
                For Each F As Field In Definiti
                    If String.Equals(F.Name, CStr(Name), StringComparison.OrdinalIgnoreCase) Then Return F
                Next
                Throw Errore(3265, "Item not found in this collection.")
            End Get
        End Property

        ' On a table that is already in the database the field is added to it at once.
        Public Sub Append(ByVal [Object] As Field)
            If Tabella.Esistente Then
                Tabella.Db.Esegui("ALTER TABLE """ & Tabella.Name & """ ADD COLUMN """ & [Object].Name & """ " & TipoColonna([Object].Type, [Object].Size))
            Else
                For Each F As Field In Definiti
                    If String.Equals(F.Name, [Object].Name, StringComparison.OrdinalIgnoreCase) Then Throw Errore(3191, "Can't define field more than once.")
                Next
                Definiti.Add([Object])
            End If
        End Sub
    End Class

    Public Class Field
        Private ReadOnly Insieme As Recordset

        Friend Sub New(ByVal Name As String, ByVal Type As Integer, ByVal Size As Integer)
            Me.Name = Name
            Me.Type = Type
            Me.Size = Size
        End Sub

        Friend Sub New(ByVal Insieme As Recordset, ByVal Name As String)
            Me.Insieme = Insieme
            Me.Name = Name
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As Integer
        Public ReadOnly Property Size As Integer

        Public Property Value As Object
            Get
                Return Insieme.Leggi(Name)
            End Get
            Set(ByVal V As Object)
                Insieme.Scrivi(Name, V)
            End Set
        End Property
    End Class

    Public Class Recordset
        Private ReadOnly Db As Database
        Private ReadOnly Sql As String
        Private ReadOnly Elenco As String = "*"
        Private ReadOnly Tabella As String
        Private ReadOnly Tipi As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Nomi As New List(Of String)
        Private ReadOnly Righe As New List(Of Object())
        Private ReadOnly Chiavi As New List(Of Long)
        Private ReadOnly Nuovi As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private Corrente As Integer = -1
        Private Modo As Integer = 0 ' 1 Edit, 2 AddNew
        Private ReadOnly Campi As Fields
        Private ReadOnly Parametri() As Object

        Friend Sub New(ByVal Db As Database, ByVal Name As String, Optional ByVal Parametri() As Object = Nothing)
            Me.Db = Db
            Me.Parametri = If(Parametri, New Object() {})
            Campi = New Fields(Me)
            Dim Testo As String = Db.Traduci(Name.Trim())
            Dim M As Match = Regex.Match(Testo, "^select\s+(.+?)\s+from\s+(\S+)(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not M.Success Then
                ' A table name: the whole table, in the order its records were added.
                Tabella = Testo
                Sql = "SELECT rowid AS __chiave, * FROM """ & Tabella & """"
            ElseIf M.Groups(1).Value.Contains("(") OrElse Regex.IsMatch(M.Groups(3).Value, "\b(join|group\s+by)\b", RegexOptions.IgnoreCase) Then
                ' Sums and joins give records that are only read.
                Sql = Testo
            Else
                Tabella = M.Groups(2).Value
                Elenco = M.Groups(1).Value
                Sql = "SELECT rowid AS __chiave, " & Elenco & " FROM " & Tabella & M.Groups(3).Value
            End If
            If Tabella IsNot Nothing Then
                For Each C As KeyValuePair(Of String, Integer) In Db.Colonne(Tabella)
                    Tipi(C.Key) = C.Value
                Next
            End If
            Carica()
        End Sub

        Private Sub Carica()
            Righe.Clear()
            Chiavi.Clear()
            Nomi.Clear()
            Try
                Using C As SqliteCommand = Db.Comando(Sql, Parametri), L As SqliteDataReader = C.ExecuteReader()
                    Dim Primo As Integer = If(Tabella Is Nothing, 0, 1)
                    For i As Integer = Primo To L.FieldCount - 1
                        Nomi.Add(L.GetName(i))
                    Next
                    While L.Read()
                        If Tabella IsNot Nothing Then Chiavi.Add(CLng(L.GetValue(0)))
                        Righe.Add(Valori(L, Primo))
                    End While
                End Using
            Catch Ex As SqliteException
                Throw ErroreSqlite(Ex)
            End Try
            Corrente = If(Righe.Count > 0, 0, -1)
        End Sub

        Private Function Valori(ByVal L As SqliteDataReader, ByVal Primo As Integer) As Object()
            Dim V(L.FieldCount - 1 - Primo) As Object
            For i As Integer = Primo To L.FieldCount - 1
                Dim Tipo As Integer = 0
                Tipi.TryGetValue(L.GetName(i), Tipo)
                V(i - Primo) = Converti(L.GetValue(i), Tipo)
            Next
            Return V
        End Function

        ' The current record is read again, so that it shows what other recordsets wrote.
        Private Sub Rileggi()
            If Tabella Is Nothing OrElse Corrente < 0 Then Exit Sub
            Using C As SqliteCommand = Db.Comando("SELECT " & Elenco & " FROM " & Tabella & " WHERE rowid = @p0", Chiavi(Corrente)), L As SqliteDataReader = C.ExecuteReader()
                If L.Read() Then Righe(Corrente) = Valori(L, 0)
            End Using
        End Sub

        Friend Function Colonna(ByVal Nome As String) As String
            For Each N As String In Nomi
                If String.Equals(N, Nome, StringComparison.OrdinalIgnoreCase) Then Return N
            Next
            If Modo <> 0 AndAlso Tipi.ContainsKey(Nome) Then Return Nome
            Throw Errore(3265, "Item not found in this collection.")
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                Return Campi
            End Get
        End Property

        Public ReadOnly Property NoMatch As Boolean

        ''' <summary>
        ''' The full count is known as soon as the recordset opens, whereas a DAO dynaset counts
        ''' only the records reached so far until MoveLast. A test against zero gives the same
        ''' answer in both.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return Righe.Count
            End Get
        End Property

        Friend Function Leggi(ByVal Nome As String) As Object
            If Modo <> 0 AndAlso Nuovi.ContainsKey(Nome) Then Return Nuovi(Nome)
            ' A field not yet set after AddNew reads as Null, where Jet shows the field's default
            ' value.
            If Modo = 2 Then Return DBNull.Value
            ' Records are held in memory, so their fields stay readable after the Database is
            ' closed, where DAO closes the recordset with its database and raises 3420.
            If Corrente < 0 OrElse Corrente >= Righe.Count Then Throw Errore(3021, "No current record.")
            Return Righe(Corrente)(Nomi.FindIndex(Function(N) String.Equals(N, Nome, StringComparison.OrdinalIgnoreCase)))
        End Function

        Friend Sub Scrivi(ByVal Nome As String, ByVal V As Object)
            If Modo = 0 Then Throw Errore(3020, "Update or CancelUpdate without AddNew or Edit.")
            Dim Tipo As Integer = 0
            Tipi.TryGetValue(Nome, Tipo)
            Nuovi(Nome) = Converti(V, Tipo)
        End Sub

        ' Criteria are evaluated on the records as they are now, in the recordset's order; with no
        ' match the current record stays where it was.
        Private Sub Cerca(ByVal Criteri As String, ByVal Da As Integer)
            ' Records of a table are known by their rowid, those of a sum by their place.
            Dim Trovati As New HashSet(Of Long)
            Dim Domanda As String = If(Tabella Is Nothing, "SELECT (" & Db.Traduci(Criteri) & ") FROM (" & Sql & ")", "SELECT rowid FROM " & Tabella & " WHERE " & Db.Traduci(Criteri))
            Try
                Using C As SqliteCommand = Db.Comando(Domanda, If(Tabella Is Nothing, Parametri, New Object() {})), L As SqliteDataReader = C.ExecuteReader()
                    Dim Posto As Long = 0
                    While L.Read()
                        If Tabella IsNot Nothing Then
                            Trovati.Add(CLng(L.GetValue(0)))
                        ElseIf Not IsDBNull(L.GetValue(0)) AndAlso CLng(L.GetValue(0)) <> 0 Then
                            Trovati.Add(Posto)
                        End If
                        Posto = Posto + 1
                    End While
                End Using
            Catch Ex As SqliteException
                Throw ErroreSqlite(Ex)
            End Try
            For i As Integer = Math.Max(Da, 0) To Righe.Count - 1
                If Trovati.Contains(If(Tabella Is Nothing, i, Chiavi(i))) Then
                    Corrente = i
                    _NoMatch = False
                    Rileggi()
                    Exit Sub
                End If
            Next
            _NoMatch = True
        End Sub

        Public Sub FindFirst(ByVal Criteria As String)
            Cerca(Criteria, 0)
        End Sub

        Public Sub FindNext(ByVal Criteria As String)
            Cerca(Criteria, Corrente + 1)
        End Sub

        Public Sub Edit()
            If Corrente < 0 OrElse Corrente >= Righe.Count Then Throw Errore(3021, "No current record.")
            If Tabella Is Nothing Then Throw Errore(3027, "Cannot update. Database or object is read-only.")
            Nuovi.Clear()
            Modo = 1
        End Sub

        Public Sub AddNew()
            If Tabella Is Nothing Then Throw Errore(3027, "Cannot update. Database or object is read-only.")
            Nuovi.Clear()
            Modo = 2
        End Sub

        ' The record is written to the file at once. A new record goes to the end of the
        ' recordset, and the current record stays the one it was before AddNew.
        Public Sub Update(Optional ByVal UpdateType As Integer = 1, Optional ByVal Force As Boolean = False)
            If Modo = 0 Then Throw Errore(3020, "Update or CancelUpdate without AddNew or Edit.")
            Dim Colonne As New List(Of String)
            Dim Valori As New List(Of Object)
            For Each V As KeyValuePair(Of String, Object) In Nuovi
                Colonne.Add("""" & V.Key & """")
                Valori.Add(V.Value)
            Next
            If Modo = 1 Then
                If Colonne.Count > 0 Then
                    Dim Assegna As New List(Of String)
                    For i As Integer = 0 To Colonne.Count - 1
                        Assegna.Add(Colonne(i) & " = @p" & i)
                    Next
                    Valori.Add(Chiavi(Corrente))
                    Db.Esegui("UPDATE " & Tabella & " SET " & String.Join(", ", Assegna) & " WHERE rowid = @p" & Colonne.Count, Valori.ToArray())
                End If
                Modo = 0
                Rileggi()
            Else
                Dim Segni As New List(Of String)
                For i As Integer = 0 To Colonne.Count - 1
                    Segni.Add("@p" & i)
                Next
                If Colonne.Count = 0 Then
                    Db.Esegui("INSERT INTO " & Tabella & " DEFAULT VALUES")
                Else
                    Db.Esegui("INSERT INTO " & Tabella & " (" & String.Join(", ", Colonne) & ") VALUES (" & String.Join(", ", Segni) & ")", Valori.ToArray())
                End If
                Modo = 0
                Dim Tenuto As Integer = Corrente
                Chiavi.Add(CLng(Db.Valore("SELECT last_insert_rowid()")))
                Righe.Add(New Object(Nomi.Count - 1) {})
                Corrente = Chiavi.Count - 1
                Rileggi()
                Corrente = Tenuto
            End If
            Nuovi.Clear()
        End Sub

        ' The record leaves the file and the recordset; FindNext goes on from the one after it.
        Public Sub Delete()
            If Corrente < 0 OrElse Corrente >= Righe.Count Then Throw Errore(3021, "No current record.")
            If Tabella Is Nothing Then Throw Errore(3027, "Cannot update. Database or object is read-only.")
            Db.Esegui("DELETE FROM " & Tabella & " WHERE rowid = @p0", Chiavi(Corrente))
            Chiavi.RemoveAt(Corrente)
            Righe.RemoveAt(Corrente)
            Corrente = Corrente - 1
        End Sub

        Public Sub Requery()
            Carica()
        End Sub

        ''' <summary>
        ''' After Close the recordset still answers: RecordCount is 0, FindFirst sets NoMatch and
        ''' reading a field raises 3021. A closed DAO recordset raises 3420 for any use.
        ''' </summary>
        Public Sub Close()
            Righe.Clear()
            Chiavi.Clear()
            Corrente = -1
        End Sub
    End Class

End Namespace
