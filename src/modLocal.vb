Public Module modLocal
    ''' <summary>
    ''' Where cell icons are looked up by clsCell.IconName. SJList.IconResource sets it.
    ''' </summary>
    Public IconResource As Resources.ResourceManager
End Module
