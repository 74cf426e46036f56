''' <summary>
''' State shared by the message classes. mbIsTransactionOn is True while the transaction that
''' clsMsgCommon.BeginTransaction started on DataSource is open; the typed messages commit or roll
''' back with it.
''' </summary>
Public Module ModVariables
    Public mbIsTransactionOn As Boolean
End Module
