' Stand-in for the commercial Chilkat library, which no registry here serves: only the members frmMain calls.
' Global is its licence check and always refuses; Zip does the real work through System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Namespace Chilkat

    Public Class [Global]
        Public Property LastErrorText As String = ""
        Public Property UnlockStatus As Integer

        Public Function UnlockBundle(unlockCode As String) As Boolean
            UnlockStatus = 0
            LastErrorText = "Unlock refused: this stand-in accepts no unlock code."
            Return False
        End Function
    End Class

    Public Class Zip
        Private archive As ZipArchive
        Public Property LastErrorText As String = ""

        Public Function OpenZip(zipPath As String) As Boolean
            Try
                archive = ZipFile.OpenRead(zipPath)
                Return True
            Catch ex As Exception
                LastErrorText = "OpenZip failed: " & ex.Message
                Return False
            End Try
        End Function

        ' Extracts every entry under dirPath, overwriting files already there; returns the number of files written, or -1.
        Public Function Unzip(dirPath As String) As Integer
            Try
                Dim count As Integer = 0
                For Each entry As ZipArchiveEntry In archive.Entries
                    Dim target As String = Path.Combine(dirPath, entry.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    If entry.Name <> "" Then
                        entry.ExtractToFile(target, True)
                        count += 1
                    End If
                Next
                Return count
            Catch ex As Exception
                LastErrorText = "Unzip failed: " & ex.Message
                Return -1
            End Try
        End Function

        Public Sub CloseZip()
            If archive IsNot Nothing Then archive.Dispose()
            archive = Nothing
        End Sub
    End Class

End Namespace
