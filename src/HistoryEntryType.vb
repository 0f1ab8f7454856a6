''' <summary>
''' These are the kinds of vehicle history entry; the explicit values are what get stored and parsed
''' back as integers.
''' </summary>
Public Enum HistoryEntryType
    Created
    Arrived = 10
    Departed = 20
    Serviced = 30
    Loaded = 40
    Unloaded = 41
    PassengerReport = 42
    Repaired = 50
    Damaged = 60
    Originated = 70
    HistoryCorrupt = 90
End Enum
