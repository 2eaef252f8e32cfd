' Declares three enums: cut-view resolutions and job types with fixed integer values, and cut tool
' types numbered implicitly from zero.
Imports System.Drawing.Imaging
Imports System.Windows

Public Enum CutViewResolution
    Low = 0
    Medium = 1
    High = 2
    Ultra = 3
    Custom = 4
End Enum
Public Enum JobType
    Unknown = 0
    Router = 1
    Laser = 2
    Plasma = 3
    PenKnife = 4
End Enum
Public Enum CutToolType
    Flat
    Ballnose
    VBit
    TaperBall
    Custom
End Enum
