' Stand-in for Microsoft ActiveX Data Objects (ADODB), which needs COM and the Jet engine: the
' members the programs call, handing on to SQLite through Mono.Data.Sqlite. The file named by the
' connection string's Data Source is a SQLite database standing in for the Access file.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ADODB

    ''' <summary>
    ''' ADO's own values are kept, so numbers stored or compared elsewhere keep their meaning.
    ''' </summary>
    Public Enum CursorTypeEnum
        adOpenKeyset = 1
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockOptimistic = 3
    End Enum

    Public Enum DataTypeEnum
        adInteger = 3
        adVarWChar = 202
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Class Connection
        Public CommandTimeout As Integer = 30
        Private UltimaStringa As String = ""
        Friend Sqlite As SqliteConnection

        ''' <summary>
        ''' With no argument it opens again with the last connection string. As with Jet, a missing
        ''' file is an error, not a new database.
        ''' </summary>
        Public Sub Open(Optional ConnectionString As String = "")
            If ConnectionString <> "" Then UltimaStringa = ConnectionString
            Dim File As String = Regex.Match(UltimaStringa, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value.Trim()
            If Not IO.File.Exists(File) Then Throw New IO.FileNotFoundException("Impossibile trovare il file '" & File & "'.")
            Sqlite = New SqliteConnection("Data Source=" & File)
            Sqlite.Open()
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
            Sqlite = Nothing
        End Sub

        ''' <summary>
        ''' ADO's Execute gives back a Recordset, but this stub returns nothing and only runs the
        ''' statement.
        ''' </summary>
        Public Sub Execute(Sql As String)
            Using Cmd As SqliteCommand = NuovoComando(Sql)
                Cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Jet's "SELECT TOP n" becomes SQLite's "LIMIT n"; Valori are bound to the "?" in order.
        ''' </summary>
        Friend Function NuovoComando(Sql As String, Optional Valori As IEnumerable(Of Object) = Nothing) As SqliteCommand
            Dim Top As Match = Regex.Match(Sql, "^\s*SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If Top.Success Then Sql = "SELECT " & Sql.Substring(Top.Length) & " LIMIT " & Top.Groups(1).Value
            Dim Cmd As SqliteCommand = Sqlite.CreateCommand()
            Cmd.CommandText = Sql
            Cmd.CommandTimeout = CommandTimeout
            If Valori IsNot Nothing Then
                For Each Valore As Object In Valori
                    Cmd.Parameters.Add(New SqliteParameter With {.Value = Valore})
                Next
            End If
            Return Cmd
        End Function
    End Class

    Public Class Parameter
        Public Value As Object
    End Class

    Public Class Parameters
        Friend ReadOnly Lista As New List(Of Parameter)
        Public Sub Append(Parametro As Parameter)
            Lista.Add(Parametro)
        End Sub
    End Class

    Public Class Command
        Public ActiveConnection As Connection
        Public CommandText As String
        Public ReadOnly Parameters As New Parameters

        ''' <summary>
        ''' The name, type, direction and size are dropped here, and only the value is kept to be
        ''' bound by position to the next "?"; ADO keeps all of them on the Parameter.
        ''' </summary>
        Public Function CreateParameter(Name As String, Type As DataTypeEnum, Direction As ParameterDirectionEnum, Size As Integer, Value As Object) As Parameter
            Return New Parameter With {.Value = Value}
        End Function
    End Class

    Public Class Field
        Friend Recordset As Recordset
        Friend Indice As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property DefinedSize As Integer

        Friend Sub New(Rs As Recordset, Posizione As Integer, Nome As String, Dimensione As Integer)
            Recordset = Rs
            Indice = Posizione
            Name = Nome
            DefinedSize = Dimensione
        End Sub

        Public Property Value As Object
            Get
                Return Recordset.Riga(Indice)
            End Get
            Set(Valore As Object)
                Recordset.Riga(Indice) = Valore
                Recordset.Cambiati.Add(Indice)
            End Set
        End Property
    End Class

    Public Class Fields
        Implements IEnumerable
        Friend ReadOnly Lista As New List(Of Field)

        ''' <summary>
        ''' Only a name is accepted here, matched without regard to case, while ADO's Fields also
        ''' takes a position.
        ''' </summary>
        Default Public ReadOnly Property Item(Nome As String) As Field
            Get
                Dim Campo As Field = Lista.Find(Function(F) String.Equals(F.Name, Nome, StringComparison.OrdinalIgnoreCase))
                If Campo Is Nothing Then Throw New IndexOutOfRangeException("Elemento non trovato nell'insieme: " & Nome)
                Return Campo
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Lista.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Reads every row of the source at Open. AddNew or a value set on the current row, then
    ''' Update, writes that row back to the table named after FROM.
    ''' </summary>
    Public Class Recordset
        Public ReadOnly Fields As New Fields
        Private Righe As New List(Of Object())
        Private Posizione As Integer
        Private Connessione As Connection
        Private Tabella As String
        Private Originale As Object()
        Private Nuova As Boolean
        Friend Riga As Object()
        Friend Cambiati As New HashSet(Of Integer)

        Public ReadOnly Property EOF As Boolean
            Get
                Return Posizione >= Righe.Count
            End Get
        End Property

        ''' <summary>
        ''' CursorType and LockType are ignored, so AddNew and Update write even on a recordset
        ''' opened read-only; with ADO, a read-only lock makes them fail.
        ''' </summary>
        Public Sub Open(Source As Object, Optional ActiveConnection As Connection = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenKeyset, Optional LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly)
            Dim Sql As String
            Dim Valori As New List(Of Object)
            If TypeOf Source Is Command Then
                Dim Comando As Command = Source
                Connessione = Comando.ActiveConnection
                Sql = Comando.CommandText
                For Each Parametro As Parameter In Comando.Parameters.Lista
                    Valori.Add(Parametro.Value)
                Next
            Else
                Connessione = ActiveConnection
                Sql = Source
                If Not Regex.IsMatch(Sql, "^\s*SELECT\s", RegexOptions.IgnoreCase) Then Sql = "SELECT * FROM " & Sql
            End If
            Tabella = Regex.Match(Sql, "\sFROM\s+\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            Using Cmd As SqliteCommand = Connessione.NuovoComando(Sql, Valori)
                Using Lettore As SqliteDataReader = Cmd.ExecuteReader()
                    For i As Integer = 0 To Lettore.FieldCount - 1
                        Dim Dimensione As Match = Regex.Match(Lettore.GetDataTypeName(i), "\((\d+)\)")
                        ' DefinedSize comes from a length in the column's declared type, such as
                        ' 255 from "TEXT (255)", and is 0 where none is given; ADO gives every
                        ' field a size, 4 for an integer.
                        Fields.Lista.Add(New Field(Me, i, Lettore.GetName(i), If(Dimensione.Success, CInt(Dimensione.Groups(1).Value), 0)))
                    Next
                    While Lettore.Read()
                        Dim Valori_Riga(Lettore.FieldCount - 1) As Object
                        Lettore.GetValues(Valori_Riga)
                        Righe.Add(Valori_Riga)
                    End While
                End Using
            End Using
            VaiA(0)
        End Sub

        Private Sub VaiA(Indice As Integer)
            Posizione = Indice
            Nuova = False
            Cambiati.Clear()
            If EOF Then
                Riga = New Object(Fields.Lista.Count - 1) {}
            Else
                Riga = Righe(Indice)
            End If
            Originale = CType(Riga.Clone(), Object())
        End Sub

        Public Sub AddNew()
            Riga = New Object(Fields.Lista.Count - 1) {}
            Cambiati.Clear()
            Nuova = True
        End Sub

        ''' <summary>
        ''' A changed row is found again by all of its original values, as ADO's optimistic update
        ''' does.
        ''' </summary>
        Public Sub Update()
            If Cambiati.Count = 0 Then Exit Sub
            Dim Nomi As New List(Of String)
            Dim Valori As New List(Of Object)
            For Each i As Integer In Cambiati
                Nomi.Add("[" & Fields.Lista(i).Name & "]")
                Valori.Add(Riga(i))
            Next
            Dim Sql As String
            If Nuova Then
                Sql = "INSERT INTO [" & Tabella & "] (" & String.Join(", ", Nomi) & ") VALUES (" & String.Join(", ", Nomi.ConvertAll(Function(N) "?")) & ")"
            Else
                Dim Condizioni As New List(Of String)
                For i As Integer = 0 To Fields.Lista.Count - 1
                    Condizioni.Add("[" & Fields.Lista(i).Name & "] IS ?")
                    Valori.Add(Originale(i))
                Next
                Sql = "UPDATE [" & Tabella & "] SET " & String.Join(", ", Nomi.ConvertAll(Function(N) N & " = ?")) & " WHERE " & String.Join(" AND ", Condizioni)
            End If
            Using Cmd As SqliteCommand = Connessione.NuovoComando(Sql, Valori)
                Cmd.ExecuteNonQuery()
            End Using
            If Nuova Then
                Righe.Add(Riga)
                Posizione = Righe.Count - 1
            End If
            VaiA(Posizione)
        End Sub

        Public Sub Close()
            Righe.Clear()
            Fields.Lista.Clear()
        End Sub
    End Class

End Namespace
