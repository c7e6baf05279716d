''' <summary>
''' Loads settings.txt from the given folder, one line per array element; FileMode.Open throws if
''' the file is missing.
''' </summary>
Module modSettings
    Public Function GetSettings(ByVal progpath)
        Dim settingsPath As String = (progpath & "\settings.txt")
        ' Indexes 0 to 100 give room for 101 lines; unused slots stay Nothing.
        Dim Settings(100) As String
        Dim fs As System.IO.FileStream
        fs = New System.IO.FileStream(settingsPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim sr As IO.StreamReader
        sr = New IO.StreamReader(fs)
        Dim i As Integer = 0
        Do While sr.Peek <> -1
            Settings(i) = sr.ReadLine()
            i = i + 1
        Loop
        sr.Close()
        fs.Close()
        Return Settings
    End Function
End Module
