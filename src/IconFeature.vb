' Declares six named feature values, numbered 0 through 5 by default.
Option Strict On
Option Explicit On

Public Enum IconFeature
    AutoSelect
    GridSelection
    LabelNaming
    BatchExport
    SizedPngExport
    IcoExport
End Enum
