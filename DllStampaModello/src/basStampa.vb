''' <summary>
''' The library's own connection, its test switch and the helpers that CreaFoglio2 and CreaFoglio3
''' use to fill the boxes.
''' </summary>
Module basStampa
    ''' <summary>
    ''' Opened by ApriDataBase; IniziaStampa closes it at its end.
    ''' </summary>
    Public Base As ADODB.Connection
    ''' <summary>
    ''' True prints each field's index instead of the data.
    ''' </summary>
    Public Prova As Boolean

    Public Sub ApriDataBase(ByVal NomeFile As String)
        Base = New ADODB.Connection
        Base.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & NomeFile)
    End Sub

    ''' <summary>
    ''' "X" for a value that reads as true (True, -1, 1), "" otherwise.
    ''' </summary>
    Public Function DaBooleanAX(ByVal Valore As String) As String
        Select Case UCase(Trim(Valore & ""))
            Case "TRUE", "-1", "1"
                Return "X"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' The amount rounded to cents with two decimals, so 1234.5 gives "1234.50" (with the regional
    ''' decimal separator); "" for an empty value.
    ''' </summary>
    Private Function Importo(ByVal Valore As String) As String
        If Len(Trim(Valore & "")) = 0 Then Return ""
        Return Format(Math.Round(CDec(Valore), 2), "0.00")
    End Function

    ''' <summary>
    ''' Whole part of the amount: 1234.56 gives "1234".
    ''' </summary>
    Public Function RestituisciIntero(ByVal Valore As String) As String
        Dim Testo As String = Importo(Valore)
        If Testo = "" Then Return ""
        Return Left(Testo, Len(Testo) - 3)
    End Function

    ''' <summary>
    ''' Tenths digit of the amount: 1234.56 gives "5".
    ''' </summary>
    Public Function RestituisciDecimale(ByVal Valore As String) As String
        Return Left(Right(Importo(Valore), 2), 1)
    End Function

    ''' <summary>
    ''' Hundredths digit of the amount: 1234.56 gives "6".
    ''' </summary>
    Public Function RestituisciCentesimo(ByVal Valore As String) As String
        Return Right(Importo(Valore), 1)
    End Function

    ''' <summary>
    ''' Right-aligns the number in Lunghezza characters with Decimali decimals, grouping the
    ''' thousands when SeparatoreMigliaia is set. An empty value gives blanks.
    ''' </summary>
    Public Function FormattaADestra(ByVal Valore As String, ByVal Lunghezza As Integer, ByVal Decimali As Integer, ByVal SeparatoreMigliaia As Boolean) As String
        If Len(Trim(Valore & "")) = 0 Then Return Space(Lunghezza)
        Return FormatNumber(CDec(Valore), Decimali, TriState.True, TriState.False, If(SeparatoreMigliaia, TriState.True, TriState.False)).PadLeft(Lunghezza)
    End Function
End Module
