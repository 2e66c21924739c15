' Stand-ins for the vendor's services reached through the common utilities library
' (Zenvitor.CommUtilities): feedback and usage reports are kept in local files under the data
' folder; the update and advertisement services are plain: they only log what they were asked.

Namespace Zenvitor.CommUtilities

    Public NotInheritable Class Feedback
        Private Shared ReadOnly Files As New List(Of String)

        Public Shared Sub AddLogFile(file As String, attach As Boolean)
            If attach Then
                SyncLock Files
                    Files.Add(file)
                End SyncLock
            End If
        End Sub

        ''' <summary>Copies the files added into a new folder under the data folder.</summary>
        Public Shared Sub SubmitFeedback()
            Dim folder = Directory.CreateDirectory(Path.Combine(Config.UserAppDataPath, "Feedback", Utils.GetTimestamp())).FullName
            SyncLock Files
                For Each file In Files
                    IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)), True)
                Next
                Files.Clear()
            End SyncLock
            Logger.Log.i($"Feedback submitted: {folder}")
        End Sub
    End Class

    ''' <summary>Keeps what would go to the analytics server as JSON lines in report.jsonl.</summary>
    Public NotInheritable Class Report
        Public Shared Sub SubmitUserBehaviorData(data As Dictionary(Of Object, Object))
            Append(New Dictionary(Of String, Object) From {{"time", Utils.GetTimestamp()}, {"behavior", data}})
        End Sub

        Public Shared Sub SaveReport()
            Append(New Dictionary(Of String, Object) From {{"time", Utils.GetTimestamp()}, {"saved", True}})
        End Sub

        Private Shared Sub Append(entry As Object)
            SyncLock GetType(Report)
                File.AppendAllText(Path.Combine(Config.UserAppDataPath, "report.jsonl"), JsonConvert.SerializeObject(entry) & vbLf)
            End SyncLock
        End Sub
    End Class

    Public NotInheritable Class Updater
        Public Shared Property KillAppFullPaths As String()
        Public Shared Property StartAppFullPath As String

        Public Shared Sub Check()
            Logger.Log.i($"Updater.Check: no update server; would stop {String.Join(", ", KillAppFullPaths)} and start {StartAppFullPath}")
        End Sub

        Public Shared Sub CheckSilent()
            Logger.Log.i($"Updater.CheckSilent: no update server; would stop {String.Join(", ", KillAppFullPaths)} and start {StartAppFullPath}")
        End Sub
    End Class

    Public NotInheritable Class AdvertisementService
        Public Shared Sub RunActiveExeAsync()
            Logger.Log.i("AdvertisementService: no advertisement service")
        End Sub
    End Class
End Namespace
