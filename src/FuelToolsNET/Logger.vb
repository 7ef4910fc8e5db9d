Namespace FuelToolsNET

    ''' <summary>
    ''' Writes the service's messages to the event log. A message is written only when its
    ''' priority is at or above the level the logger was made with.
    ''' </summary>
    Public Class Logger

        Public Enum msgPriority
            Low
            Medium
            High
        End Enum

        Private Const LogSource As String = "AuditorNET"
        Private ReadOnly m_Level As msgPriority

        Public Sub New(ByVal level As msgPriority)
            m_Level = level
        End Sub

        Public Sub LogMessage(ByVal message As String, ByVal priority As msgPriority, ByVal entryType As EventLogEntryType)
            If priority < m_Level Then Return
            SyncLock Me
                EventLog.WriteEntry(LogSource, message, entryType)
            End SyncLock
        End Sub

    End Class

End Namespace
