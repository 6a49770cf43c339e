' Appends one timestamped line per call to a text log under the program's base directory,
' optionally inside a subfolder prefix. The LogError overloads and NewInstance route into the
' private Log, which opens or creates the file, writes the line, closes it, and then rolls the
' file over once it has grown too large. Any exception raised inside Log is caught and discarded,
' so a failed write does not reach the caller.
Imports System.IO

Namespace FileTransferApp
''' <summary>
''' Writes timestamped lines to DebugLog.txt in the program folder or a subfolder of it. Past
''' 10,000,000 bytes the log is rolled over to DebugLogOld.txt in its folder.
''' </summary>
Public Class clsTraceLog

    Private Shared debugFile As String = "DebugLog"
    Private Shared debugExtension As String = ".txt"

    Public Shared Function OldAppDataPath() As String
        ' Builds a folder path under the user's roaming application data folder; Log itself writes
        ' under AppDataPath instead.
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Calvavio Energy\FileTransfer\Settings\"
    End Function

    Public Shared Function AppDataPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>
    ''' pt is joined directly between the base directory and the file name, so it must end with a
    ''' path separator; for example Logs\ gives Logs\DebugLog.txt under the base directory.
    ''' </summary>
    Private Shared Sub Log(ByVal message As String, ByVal type As LogType, Optional ByVal pt As String = "")
        Dim sw As StreamWriter = Nothing
        Try
            Dim fileI As FileInfo = Nothing
            If pt = "" Then
                fileI = New FileInfo(AppDataPath() & debugFile & debugExtension)
            Else
                fileI = New FileInfo(AppDataPath() & pt & debugFile & debugExtension)
            End If

            If Not fileI.Exists Then
                sw = fileI.CreateText()
                ' A new FileInfo is taken because the old one cached the file as absent when
                ' Exists was read, and reading its Length later would fail.
                fileI = New FileInfo(fileI.FullName)
            Else
                sw = fileI.AppendText()
            End If

            Select Case type
                Case LogType.LogError
                    sw.WriteLine(DateTime.Now & "   : ERROR     :   " & message)
                Case LogType.LogDebug
                    sw.WriteLine(DateTime.Now & "   : DEBUG     :   " & message)
            End Select

            sw.Flush()
            sw.Close()

            ' The size check runs after the writer is closed; the old copy is deleted first
            ' because File.Copy with two arguments does not overwrite, and deleting the live file
            ' makes the next call create a new one.
            If fileI.Length > 10000000 Then
                System.IO.File.Delete(AppDataPath() & pt & debugFile & "Old" & debugExtension)
                System.IO.File.Copy(fileI.FullName, AppDataPath() & pt & debugFile & "Old" & debugExtension)
                fileI.Delete()
                fileI = New FileInfo(AppDataPath() & debugFile & debugExtension)
            End If


        Catch e As Exception
        Finally
            ' Reached on both success and failure; closing a writer that was already closed above
            ' has no further effect.
            If Not sw Is Nothing Then
                sw.Close()
            End If
        End Try
    End Sub

    Friend Shared Sub LogError(ByVal ex As Exception)
        LogError(ex.Message, ex.StackTrace)
    End Sub

    Public Shared Sub LogDebug(ByVal message As String)

    End Sub

    Public Shared Sub LogDebug(ByVal message As String, ByVal path As String)

    End Sub

    Public Shared Sub LogError(ByVal message As String, ByVal stack As String)
        ' Line breaks are removed from the stack trace so the whole exception fits on a single log
        ' line.
        Log("Exception: " & stack.Replace(vbCrLf, "") & "    Message: " & message, LogType.LogError, "")
    End Sub

    Public Shared Sub LogError(ByVal message As String, ByVal stack As String, ByVal path As String)
        Log("Exception: " & stack.Replace(vbCrLf, "") & "    Message: " & message, LogType.LogError, path)
    End Sub

    Public Shared Sub NewInstance()
        Log("----------------------------------------------------------------------------------------------------", LogType.LogDebug, "")
    End Sub

    Public Shared Function GetFilePath() As String
        Return AppDataPath() & debugFile & debugExtension
    End Function

    Public Shared Function GetDirectoryPath() As String
        Return AppDataPath()
    End Function

    Private Enum LogType
        LogError
        LogDebug
    End Enum
End Class
End Namespace
