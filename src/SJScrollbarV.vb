''' <summary>
''' A scrollbar that draws itself from images: an arrow at each end and a thumb built from end
''' caps, spans and a middle piece, over a channel in ChannelColor. Vertical unless Orientation
''' says otherwise; SJScrollbarH turns it horizontal.
''' </summary>
Public Class SJScrollbarV
    Inherits UserControl

    Public Event ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private mvarMinimum As Integer = 0
    Private mvarMaximum As Integer = 100
    Private mvarValue As Integer = 0
    Private mvarLargeChange As Integer = 10
    Private mvarChannelColor As Color = SystemColors.ControlLight
    Private mvarOrientation As Orientation = Orientation.Vertical
    ''' <summary>Where the pointer holds the thumb while dragging, or -1 when not dragging.</summary>
    Private DragOffset As Integer = -1

    Public Property SmallChange As Integer = 1
    Public Property UpArrowImage As Image
    Public Property DownArrowImage As Image
    Public Property ThumbTopImage As Image
    Public Property ThumbTopSpanImage As Image
    Public Property ThumbMiddleImage As Image
    Public Property ThumbBottomSpanImage As Image
    Public Property ThumbBottomImage As Image

    Public Sub New()
        DoubleBuffered = True
    End Sub

    Public Property Minimum As Integer
        Get
            Return mvarMinimum
        End Get
        Set(ByVal value As Integer)
            mvarMinimum = value
            Me.Value = mvarValue
            Invalidate()
        End Set
    End Property

    Public Property Maximum As Integer
        Get
            Return mvarMaximum
        End Get
        Set(ByVal value As Integer)
            mvarMaximum = value
            Me.Value = mvarValue
            Invalidate()
        End Set
    End Property

    Public Property LargeChange As Integer
        Get
            Return mvarLargeChange
        End Get
        Set(ByVal value As Integer)
            mvarLargeChange = value
            Me.Value = mvarValue
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The largest value a user can reach: the thumb then shows the last LargeChange of the range.
    ''' </summary>
    Public ReadOnly Property RealMax As Integer
        Get
            Return mvarMaximum - mvarLargeChange + 1
        End Get
    End Property

    ''' <summary>
    ''' Kept within Minimum..RealMax. ValueChanged is raised only when the value changes.
    ''' </summary>
    Public Property Value As Integer
        Get
            Return mvarValue
        End Get
        Set(ByVal value As Integer)
            value = Math.Max(mvarMinimum, Math.Min(value, RealMax))
            If value = mvarValue Then Return
            mvarValue = value
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Property ChannelColor As Color
        Get
            Return mvarChannelColor
        End Get
        Set(ByVal value As Color)
            mvarChannelColor = value
            Invalidate()
        End Set
    End Property

    Public Property Orientation As Orientation
        Get
            Return mvarOrientation
        End Get
        Set(ByVal value As Orientation)
            mvarOrientation = value
            Invalidate()
        End Set
    End Property

    Public Sub SetBarBG(ByVal Colour As Color)
        ChannelColor = Colour
    End Sub

#Region "Geometry"
    ''' <summary>Width of a vertical bar, height of a horizontal one; also each arrow's length.</summary>
    Private Function Thickness() As Integer
        If mvarOrientation = Orientation.Vertical Then Return ClientSize.Width Else Return ClientSize.Height
    End Function

    Private Function Length() As Integer
        If mvarOrientation = Orientation.Vertical Then Return ClientSize.Height Else Return ClientSize.Width
    End Function

    Private Function TrackLength() As Integer
        Return Math.Max(0, Length() - 2 * Thickness())
    End Function

    ''' <summary>The thumb's share of the track is LargeChange against the whole range.</summary>
    Private Function ThumbLength() As Integer
        Dim Range As Integer = mvarMaximum - mvarMinimum + 1
        If Range <= mvarLargeChange Or Range <= 0 Then Return TrackLength()
        Return Math.Min(TrackLength(), Math.Max(Thickness(), CInt(TrackLength() * mvarLargeChange / Range)))
    End Function

    Private Function ThumbStart() As Integer
        Dim Span As Integer = RealMax - mvarMinimum
        If Span <= 0 Then Return Thickness()
        Return Thickness() + CInt((TrackLength() - ThumbLength()) * (mvarValue - mvarMinimum) / Span)
    End Function

    ''' <summary>A stretch along the bar, across its whole thickness.</summary>
    Private Function Part(ByVal Start As Integer, ByVal PartLength As Integer) As Rectangle
        If mvarOrientation = Orientation.Vertical Then
            Return New Rectangle(0, Start, ClientSize.Width, PartLength)
        Else
            Return New Rectangle(Start, 0, PartLength, ClientSize.Height)
        End If
    End Function

    Private Function Along(ByVal Location As Point) As Integer
        If mvarOrientation = Orientation.Vertical Then Return Location.Y Else Return Location.X
    End Function
#End Region

#Region "Drawing"
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim G As Graphics = e.Graphics
        Using Channel As New SolidBrush(mvarChannelColor)
            G.FillRectangle(Channel, ClientRectangle)
        End Using

        Dim T As Integer = Thickness()
        DrawPart(G, UpArrowImage, Part(0, T))
        DrawPart(G, DownArrowImage, Part(Length() - T, T))

        ' Thumb: a cap at each end, the middle piece centred, and spans between them.
        Dim Start As Integer = ThumbStart()
        Dim ThumbLen As Integer = ThumbLength()
        If ThumbLen <= 0 Then Return
        Dim Cap As Integer = Math.Min(T \ 2, ThumbLen \ 2)
        Dim Middle As Integer = T
        If Middle > ThumbLen - 2 * Cap Then Middle = 0
        Dim MiddleStart As Integer = Start + (ThumbLen - Middle) \ 2

        DrawPart(G, ThumbTopImage, Part(Start, Cap))
        DrawPart(G, ThumbTopSpanImage, Part(Start + Cap, MiddleStart - Start - Cap))
        DrawPart(G, ThumbMiddleImage, Part(MiddleStart, Middle))
        DrawPart(G, ThumbBottomSpanImage, Part(MiddleStart + Middle, Start + ThumbLen - Cap - MiddleStart - Middle))
        DrawPart(G, ThumbBottomImage, Part(Start + ThumbLen - Cap, Cap))
    End Sub

    Private Sub DrawPart(ByVal G As Graphics, ByVal Img As Image, ByVal Where As Rectangle)
        If Img Is Nothing Or Where.Width <= 0 Or Where.Height <= 0 Then Return
        G.DrawImage(Img, Where)
    End Sub
#End Region

#Region "Mouse"
    ''' <summary>
    ''' An arrow moves by SmallChange, the channel either side of the thumb by LargeChange, and
    ''' the thumb itself starts a drag.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return

        Dim P As Integer = Along(e.Location)
        If P < Thickness() Then
            Value -= SmallChange
        ElseIf P >= Length() - Thickness() Then
            Value += SmallChange
        ElseIf P < ThumbStart() Then
            Value -= mvarLargeChange
        ElseIf P >= ThumbStart() + ThumbLength() Then
            Value += mvarLargeChange
        Else
            DragOffset = P - ThumbStart()
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If DragOffset < 0 Then Return

        Dim Free As Integer = TrackLength() - ThumbLength()
        If Free <= 0 Then Return
        Dim NewStart As Integer = Along(e.Location) - DragOffset - Thickness()
        Value = mvarMinimum + CInt(NewStart * (RealMax - mvarMinimum) / Free)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        DragOffset = -1
    End Sub
#End Region
End Class
