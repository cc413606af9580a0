''' <summary>
''' Groups the images of one entity under a title and sequence, with Images filled on demand from
''' GetEntityImages.
''' </summary>
Public Class EntityImageGroup
    Private _ID As Integer
    Private _EntityID As Integer
    Private _Sequence As Integer
    Private _Title As String

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Public Property EntityID() As Integer
        Get
            Return _EntityID
        End Get
        Set(ByVal value As Integer)
            _EntityID = value
        End Set
    End Property
    Public Property Sequence() As Integer
        Get
            Return _Sequence
        End Get
        Set(ByVal value As Integer)
            _Sequence = value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until GetImages runs; each call replaces the list rather than adding to it.
    ''' </summary>
    Public Images As List(Of EntityImage)

    ''' <summary>
    ''' The entity key comes from the argument and not from the EntityID field, so the two can
    ''' differ.
    ''' </summary>
    Public Sub GetImages(pType As String, pEntityID As Integer)
        Images = GetEntityImages(pType, pEntityID)
    End Sub
End Class
