''' <summary>
''' The horizontal SJScrollbarV. Its left/right image names stand for the vertical bar's
''' top/bottom ones.
''' </summary>
Public Class SJScrollbarH
    Inherits SJScrollbarV

    Public Sub New()
        ' This sets the inherited Orientation property, which invalidates; the base geometry then
        ' measures along X, and Thickness becomes the client height.
        Orientation = Orientation.Horizontal
    End Sub

    ''' <summary>
    ''' None of these properties stores anything of its own: each reads and writes a base image
    ''' property. Setting LeftArrowImage therefore also changes UpArrowImage, which OnPaint draws at
    ''' the left end.
    ''' </summary>
    Public Property LeftArrowImage As Image
        Get
            Return UpArrowImage
        End Get
        Set(ByVal value As Image)
            UpArrowImage = value
        End Set
    End Property

    Public Property RightArrowImage As Image
        Get
            Return DownArrowImage
        End Get
        Set(ByVal value As Image)
            DownArrowImage = value
        End Set
    End Property

    Public Property ThumbLeftImage As Image
        Get
            Return ThumbTopImage
        End Get
        Set(ByVal value As Image)
            ThumbTopImage = value
        End Set
    End Property

    ''' <summary>
    ''' The span pieces fill the gaps between each end cap and the centred middle piece.
    ''' </summary>
    Public Property ThumbLeftSpanImage As Image
        Get
            Return ThumbTopSpanImage
        End Get
        Set(ByVal value As Image)
            ThumbTopSpanImage = value
        End Set
    End Property

    Public Property ThumbRightSpanImage As Image
        Get
            Return ThumbBottomSpanImage
        End Get
        Set(ByVal value As Image)
            ThumbBottomSpanImage = value
        End Set
    End Property

    Public Property ThumbRightImage As Image
        Get
            Return ThumbBottomImage
        End Get
        Set(ByVal value As Image)
            ThumbBottomImage = value
        End Set
    End Property
End Class
