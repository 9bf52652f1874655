' Stand-in for the Chilkat Zip component, a commercial library that is not served: the members that
' BackupLauncher calls, doing the zip work with System.IO.Compression. The component's licence check
' stays in force: no unlock code is valid here, so UnlockComponent always refuses.
Imports System.IO.Compression

Namespace Chilkat

    Public Class PercentDoneEventArgs
        Inherits EventArgs
        Public Property PercentDone As Integer
    End Class

    Public Class Zip
        Public Event OnPercentDone(sender As Object, args As PercentDoneEventArgs)
        Public Property EnableEvents As Boolean
        Public Property LastErrorText As String = ""
        Private Archivio As String
        Private Cartella As String
        Private Ricorsivo As Boolean

        Public Function UnlockComponent(CodiceSblocco As String) As Boolean
            LastErrorText = "Il componente zip non ha una licenza valida: sblocco rifiutato."
            Return False
        End Function

        Public Function NewZip(File As String) As Boolean
            Archivio = File
            Return True
        End Function

        ''' <summary>
        ''' Only notes the folder; WriteZipAndClose stores its files by their paths relative to it.
        ''' </summary>
        Public Function AppendFiles(Percorso As String, Sottocartelle As Boolean) As Boolean
            If Not IO.Directory.Exists(Percorso) Then
                LastErrorText = "Cartella non trovata: " & Percorso
                Return False
            End If
            Cartella = IO.Path.GetFullPath(Percorso)
            Ricorsivo = Sottocartelle
            Return True
        End Function

        Public Function WriteZipAndClose() As Boolean
            Try
                Dim Files As String() = IO.Directory.GetFiles(Cartella, "*", If(Ricorsivo, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))
                Using Archivio_Zip As ZipArchive = ZipFile.Open(Archivio, ZipArchiveMode.Create)
                    For i As Integer = 0 To Files.Length - 1
                        Archivio_Zip.CreateEntryFromFile(Files(i), Files(i).Substring(Cartella.Length).TrimStart("/"c, "\"c).Replace("\"c, "/"c))
                        If EnableEvents Then RaiseEvent OnPercentDone(Me, New PercentDoneEventArgs With {.PercentDone = (i + 1) * 100 \ Files.Length})
                    Next
                End Using
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            End Try
        End Function

        Public Function OpenZip(File As String) As Boolean
            Try
                ZipFile.OpenRead(File).Dispose()
                Archivio = File
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Extracts over what is already in the folder and gives the number of files, or -1.
        ''' </summary>
        Public Function Unzip(Destinazione As String) As Integer
            Try
                Dim Numero As Integer = 0
                Using Archivio_Zip As ZipArchive = ZipFile.OpenRead(Archivio)
                    For Each Voce As ZipArchiveEntry In Archivio_Zip.Entries
                        Dim Percorso As String = IO.Path.Combine(Destinazione, Voce.FullName)
                        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Percorso))
                        If Voce.Name <> "" Then
                            Voce.ExtractToFile(Percorso, True)
                            Numero += 1
                        End If
                    Next
                End Using
                Return Numero
            Catch ex As Exception
                LastErrorText = ex.Message
                Return -1
            End Try
        End Function
    End Class

End Namespace
