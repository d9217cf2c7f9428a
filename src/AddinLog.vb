Imports System.IO

''' <summary>
''' The add-in's log: one file per user, %LOCALAPPDATA%\OpenIMS\OutlookIntegration.log, shared by
''' every instance. WriteToLogExtra writes only while the registry value ExtraLogging under
''' HKCU\Software\OpenIMS\Settings is "yes". doLog switches the whole log off.
''' </summary>
Public Class AddinLog
    Private Shared ReadOnly logFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OpenIMS", "OutlookIntegration.log")
    Private Shared ReadOnly lockObject As New Object
    ''' <summary>
    ''' Shared, so setting doLog on any instance switches logging off or on for every instance in
    ''' the process.
    ''' </summary>
    Private Shared logOn As Boolean = True
    ''' <summary>
    ''' Read once when the instance is made, so a later registry change only affects new instances.
    ''' A missing value or key gives the empty default, so only the exact text "yes" turns extra
    ''' logging on.
    ''' </summary>
    Private ReadOnly extra As Boolean = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\OpenIMS\Settings", "ExtraLogging", "")) = "yes"

    Public Property doLog As Boolean
        Get
            Return logOn
        End Get
        Set(ByVal value As Boolean)
            logOn = value
        End Set
    End Property

    Public Sub WriteToLog(ByVal text As String)
        If Not logOn Then Exit Sub
        ' Any failure to write is swallowed, so logging never throws into the caller.
        Try
            ' The shared lock keeps lines written from job threads and the UI thread in this
            ' process from interleaving.
            SyncLock lockObject
                Directory.CreateDirectory(Path.GetDirectoryName(logFile))
                File.AppendAllText(logFile, "[" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] " & text & vbNewLine)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Public Sub WriteToLog(ByVal ex As Exception)
        WriteToLog("Exception " & ex.Message & vbNewLine & ex.StackTrace)
    End Sub

    Public Sub WriteToLogExtra(ByVal text As String)
        If extra Then WriteToLog(text)
    End Sub

    Public Sub ClearLogging()
        Try
            SyncLock lockObject
                ' Deleting a missing file throws nothing; other failures are swallowed as in
                ' WriteToLog.
                File.Delete(logFile)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
End Class
