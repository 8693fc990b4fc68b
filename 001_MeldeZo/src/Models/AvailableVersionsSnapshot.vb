' AvailableVersionService leaves each version and date Nothing whenever the matching Available
' flag is False.
Imports System

Namespace Models
Public NotInheritable Class AvailableVersionsSnapshot
    Public Property OfficialAvailable As Boolean
    Public Property OfficialVersion As Version
    Public Property OfficialVersionDateUtc As DateTime?

    Public Property PreversionAvailable As Boolean
    Public Property PreversionVersion As Version
    Public Property PreversionVersionDateUtc As DateTime?
End Class
End Namespace
