Imports System.IO

''' <summary>Local diagnostics log beside the app's other stores.</summary>
Friend Module AppDiagnostics
    ''' <summary>
    ''' Appends one line stamped with the UTC time. A failed write is dropped, since the caller is
    ''' already handling an error.
    ''' </summary>
    Public Sub Write(message As String)
        Try
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "HSSPPrime")
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "diagnostics.log"), DateTime.UtcNow.ToString("o") & " " & message & Environment.NewLine)
        Catch
        End Try
    End Sub
End Module
