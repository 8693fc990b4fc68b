' Enumerates licence failure reasons; None (0) means no error.
Namespace Models
    Public Enum LicenceErrorCode
        None = 0
        LicenceNotFound = 1
        NetworkFailure = 2
        InvalidLocalData = 3
        ClockInconsistency = 4
        ServiceRejected = 5
        InvalidServiceResponse = 6
        Expired = 7
        MaintenanceExpired = 8
        HardwareMismatch = 9
        PersistenceFailure = 10
        ''' <summary>
        ''' Stands apart at 1000, outside the contiguous 1–10 range.
        ''' </summary>
        MigrationNotImplemented = 1000
    End Enum
End Namespace
