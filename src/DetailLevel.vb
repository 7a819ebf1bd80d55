''' <summary>
''' How much of the cabling tree VerkabMainViewModel shows; each level also hides what the levels
''' below it hide.
''' </summary>
Public Enum DetailLevel
    Alle_Details = 0
    Ohne_Medien = 1
    Ohne_Verbindungspunkte = 2
    Ohne_Schnittstellen = 3
End Enum
