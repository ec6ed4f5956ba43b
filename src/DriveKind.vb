''' <summary>저장 장치 종류.</summary>
Public Enum StorageKind
    Unknown
    Hdd
    Ssd
    Network
End Enum

''' <summary>드라이브 종류 판별 결과 (DriveProbe).</summary>
Public Structure DriveKind
    Public Kind As StorageKind
    Public IsUsb As Boolean
End Structure
