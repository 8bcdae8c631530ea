Public Class clsCell
    Private mvarText As String = ""

    Public Property FixedWidth As Single
    Public Property Alignment As CellAlignment = CellAlignment.None
    Public Property Font As Font
    Public Property FG As Color = Color.Empty
    Public Property BG As Color = Color.Empty
    Public Property IconName As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal Text As String)
        Me.Text = Text
    End Sub

    ''' <summary>
    ''' Never Nothing: Nothing is stored as an empty string.
    ''' </summary>
    Public Property Text As String
        Get
            Return mvarText
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            mvarText = value
        End Set
    End Property

    Public Function HasIcon() As Boolean
        Return Not String.IsNullOrEmpty(IconName)
    End Function

    ''' <summary>
    ''' The image named IconName in modLocal.IconResource, or Nothing when there is none.
    ''' </summary>
    Public ReadOnly Property Icon As Image
        Get
            If Not HasIcon() Or modLocal.IconResource Is Nothing Then Return Nothing
            Try
                Return TryCast(modLocal.IconResource.GetObject(IconName), Image)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
End Class
