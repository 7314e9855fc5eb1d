Imports System.IO

''' <summary>
''' The program's folder and its log, shared by the OCRJPG module and the OmniPage class.
''' </summary>
Module Common
    ''' <summary>
    ''' The folder the program runs from, ending in a separator.
    ''' </summary>
    Public Function AppPath() As String
        Return My.Application.Info.DirectoryPath & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Appends one line, with the time, the level and the message, to OCRJPG64.log in AppPath.
    ''' </summary>
    Public Sub LogEntry(ByVal Message As String, ByVal Level As LogLevel)
        File.AppendAllText(AppPath() & "OCRJPG64.log", Now().ToString("yyyy-MM-dd HH:mm:ss") & vbTab & Level.ToString() & vbTab & Message & vbNewLine)
    End Sub
End Module
