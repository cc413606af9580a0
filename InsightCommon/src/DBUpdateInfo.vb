''' <summary>
''' Holds one database upgrade step as plain data: the version it starts from, the version it
''' reaches, a resource file name and a flag for warning users. The constructor sets all four at
''' once, and each property reads or replaces its field with no checks, so any ordering between the
''' two versions is left to callers.
''' </summary>
Public Class DBUpdateInfo

    Private mFromVersion As Decimal
    Private mToVersion As Decimal
    Private mResourceFile As String
    Private mWarnUsers As Boolean

    Public Sub New(ByVal pFromVersion As Decimal, ByVal pToVersion As Decimal, ByVal pResourceFile As String, ByVal pWarnUsers As Boolean)
        mFromVersion = pFromVersion
        mToVersion = pToVersion
        mResourceFile = pResourceFile
        mWarnUsers = pWarnUsers
    End Sub

    Public Property FromVersion() As Decimal
        Get
            Return mFromVersion
        End Get
        Set(ByVal value As Decimal)
            mFromVersion = value
        End Set
    End Property

    Public Property ToVersion() As Decimal
        Get
            Return mToVersion
        End Get
        Set(ByVal value As Decimal)
            mToVersion = value
        End Set
    End Property

    Public Property ResourceFile() As String
        Get
            Return mResourceFile
        End Get
        Set(ByVal value As String)
            mResourceFile = value
        End Set
    End Property

    Public Property WarnUsers() As Boolean
        Get
            Return mWarnUsers
        End Get
        Set(ByVal value As Boolean)
            mWarnUsers = value
        End Set
    End Property
End Class
