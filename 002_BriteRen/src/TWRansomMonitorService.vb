''' <summary>
''' State shared between the ransomware canary tray and its alerts.
''' </summary>
Public Class TWRansomMonitorService
    ' False while undone: file events are then ignored and no alert is sent.
    Public Shared RansomwareMonitorIsActive As Boolean = False

    ''' <summary>The bait file and the change of the last event.</summary>
    Public Class MonitorInit
        Public Shared AlertFile As String = String.Empty
        Public Shared AlertCause As String = String.Empty
    End Class

    ''' <summary>The text every bait file holds; its CRC-32 is TraySetCanary's CrcValue.</summary>
    Public Class MalWareWatchCanaryText
        Public Const WordDocument As String = "BriteRen ransomware canary. This file is watched: do not change, move or delete it."
    End Class
End Class
