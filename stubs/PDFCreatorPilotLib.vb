' Stand-in for the PDF Creator Pilot component (COM, commercial, not served): the members that
' clsStampaModello calls, handing on to the PdfPig package. The standard Courier font stands in for
' any font named. The component's licence stays in force: no licence data is valid here, so every
' page saved carries a line saying that it was made without a licence.
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer

Namespace PDFCreatorPilotLib

    Public Enum fontCharset
        ANSI_CHARSET = 0
        DEFAULT_CHARSET = 1
    End Enum

    Public Class PDFDocument4
        Private Const Avviso As String = "Creato senza licenza del componente PDF"
        Private Documento As New PdfDocumentBuilder
        Private ReadOnly Pagine As New List(Of PdfPageBuilder)
        Private ReadOnly Altezze As New List(Of Double)
        Private ReadOnly SenzaAvviso As New List(Of PdfPageBuilder)
        Private ReadOnly Sorgenti As New List(Of PdfDocument)
        Private ReadOnly Caratteri As New List(Of PdfDocumentBuilder.AddedFont)
        Private Carattere As PdfDocumentBuilder.AddedFont
        Private Dimensione As Double

        ''' <summary>
        ''' No licence data is valid here; the pages keep their notice.
        ''' </summary>
        Public Sub SetLicenseData(Licenziatario As String, Chiave As String)
        End Sub

        Public Sub Open(File As String, Password As String)
            Documento = New PdfDocumentBuilder
            Pagine.Clear()
            Altezze.Clear()
            SenzaAvviso.Clear()
            Caratteri.Clear()
            Append(File, Password)
        End Sub

        ''' <summary>
        ''' Adds every page of the file after those already there; the last one becomes the current
        ''' page.
        ''' </summary>
        Public Sub Append(File As String, Password As String)
            Dim Sorgente As PdfDocument = PdfDocument.Open(IO.File.ReadAllBytes(File), New ParsingOptions With {.Password = Password})
            Sorgenti.Add(Sorgente)
            For Numero As Integer = 1 To Sorgente.NumberOfPages
                Dim Pagina As PdfPageBuilder = Documento.AddPage(Sorgente, Numero)
                Dim Originale As Content.Page = Sorgente.GetPage(Numero)
                Pagine.Add(Pagina)
                Altezze.Add(Originale.Height)
                If Not Originale.Text.Contains(Avviso) Then SenzaAvviso.Add(Pagina)
            Next
        End Sub

        Public Function AddFont(Nome As String, Grassetto As Boolean, Corsivo As Boolean, Sottolineato As Boolean, Barrato As Boolean, Charset As fontCharset) As Integer
            Caratteri.Add(Documento.AddStandard14Font(If(Grassetto, Standard14Font.CourierBold, Standard14Font.Courier)))
            Return Caratteri.Count - 1
        End Function

        Public Sub UseFont(Indice As Integer, Punti As Double)
            Carattere = Caratteri(Indice)
            Dimensione = Punti
        End Sub

        ''' <summary>
        ''' X and Y are in points, Y counted from the top of the current page.
        ''' </summary>
        Public Sub ShowTextAt(X As Double, Y As Double, Testo As String)
            If String.IsNullOrEmpty(Testo) Then Exit Sub
            Pagine(Pagine.Count - 1).AddText(Testo, Dimensione, New PdfPoint(X, Altezze(Altezze.Count - 1) - Y), Carattere)
        End Sub

        Public Sub SaveToFile(File As String, Apri As Boolean)
            Dim CarattereAvviso As PdfDocumentBuilder.AddedFont = Documento.AddStandard14Font(Standard14Font.Courier)
            For Each Pagina As PdfPageBuilder In SenzaAvviso
                Pagina.AddText(Avviso, 7, New PdfPoint(20, 12), CarattereAvviso)
            Next
            SenzaAvviso.Clear()
            IO.File.WriteAllBytes(File, Documento.Build())
            For Each Sorgente As PdfDocument In Sorgenti
                Sorgente.Dispose()
            Next
            Sorgenti.Clear()
        End Sub
    End Class

End Namespace
