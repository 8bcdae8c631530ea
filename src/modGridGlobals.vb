Public Module modGridGlobals
    Public Enum CellAlignment
        None
        Left
        Right
        Centre
    End Enum

    ' The defaults match SJList's own header and body colours.
    Public ReadOnly clr_DefaultHeaderFG As Color = SystemColors.ControlText
    Public ReadOnly clr_DefaultHeaderBG As Color = SystemColors.Control
    Public ReadOnly clr_GridFG As Color = SystemColors.WindowText
    Public ReadOnly clr_GridBG As Color = SystemColors.Window
End Module
