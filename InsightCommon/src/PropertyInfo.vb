''' <summary>
''' Plain data holder for a property summary. It has no load or save code of its own, so whatever
''' fills it decides what each field holds.
''' </summary>
Public Class PropertyInfo
    ''' <summary>
    ''' Every Integer field starts at 0 and every String field at Nothing until set, since nothing
    ''' here assigns them; a reader cannot tell a stored 0 or Nothing from a field that was never
    ''' filled.
    ''' </summary>
    Private mPropertyID As Integer
    ''' <summary>
    ''' ParentID and ParentNickName are set separately, and nothing here checks that the nickname
    ''' goes with that ID.
    ''' </summary>
    Private mParentID As Integer
    Private mParentNickName As String
    Private mBranchID As Integer
    ''' <summary>
    ''' Status is free text with no fixed set of values or case rule, so any comparison against it
    ''' is the caller's job.
    ''' </summary>
    Private mStatus As String
    Private mNickName As String
    Private mBuildingType As String
    ''' <summary>
    ''' Five free-text address lines with no length or format checks here. PostCode is held
    ''' separately.
    ''' </summary>
    Private mAddressLine1 As String
    Private mAddressLine2 As String
    Private mAddressLine3 As String
    Private mAddressLine4 As String
    Private mAddressLine5 As String
    Private mPostCode As String
    ''' <summary>
    ''' Decimal keeps the balance exact in base ten. No rounding or sign rule is applied here.
    ''' </summary>
    Private mOSBalance As Decimal

    ''' <summary>
    ''' Each property below passes straight through to its backing field: the getter returns the
    ''' field, and the setter overwrites it with no validation, trimming or change notification.
    ''' </summary>
    Public Property PropertyID() As Integer
        Get
            Return mPropertyID
        End Get
        Set(ByVal Value As Integer)
            mPropertyID = Value
        End Set
    End Property
    Public Property ParentID() As Integer
        Get
            Return mParentID
        End Get
        Set(ByVal Value As Integer)
            mParentID = Value
        End Set
    End Property
    Public Property ParentNickName() As String
        Get
            Return mParentNickName
        End Get
        Set(ByVal Value As String)
            mParentNickName = Value
        End Set
    End Property
    ''' <summary>
    ''' BranchID is stored as given, so a value of 0 looks the same as one never set.
    ''' </summary>
    Public Property BranchID() As Integer
        Get
            Return mBranchID
        End Get
        Set(ByVal Value As Integer)
            mBranchID = Value
        End Set
    End Property
    Public Property Status() As String
        Get
            Return mStatus
        End Get
        Set(ByVal Value As String)
            mStatus = Value
        End Set
    End Property
    Public Property NickName() As String
        Get
            Return mNickName
        End Get
        Set(ByVal Value As String)
            mNickName = Value
        End Set
    End Property
    Public Property BuildingType() As String
        Get
            Return mBuildingType
        End Get
        Set(ByVal Value As String)
            mBuildingType = Value
        End Set
    End Property
    Public Property AddressLine1() As String
        Get
            Return mAddressLine1
        End Get
        Set(ByVal Value As String)
            mAddressLine1 = Value
        End Set
    End Property
    Public Property AddressLine2() As String
        Get
            Return mAddressLine2
        End Get
        Set(ByVal Value As String)
            mAddressLine2 = Value
        End Set
    End Property
    Public Property AddressLine3() As String
        Get
            Return mAddressLine3
        End Get
        Set(ByVal Value As String)
            mAddressLine3 = Value
        End Set
    End Property
    Public Property AddressLine4() As String
        Get
            Return mAddressLine4
        End Get
        Set(ByVal Value As String)
            mAddressLine4 = Value
        End Set
    End Property
    Public Property AddressLine5() As String
        Get
            Return mAddressLine5
        End Get
        Set(ByVal Value As String)
            mAddressLine5 = Value
        End Set
    End Property
    ''' <summary>
    ''' PostCode is not normalised, so spacing and letter case are kept as supplied.
    ''' </summary>
    Public Property PostCode() As String
        Get
            Return mPostCode
        End Get
        Set(ByVal Value As String)
            mPostCode = Value
        End Set
    End Property
    ''' <summary>
    ''' OSBalance accepts any Decimal, including negative values and values with more than two
    ''' decimal places, and returns it unchanged.
    ''' </summary>
    Public Property OSBalance() As Decimal
        Get
            Return mOSBalance
        End Get
        Set(ByVal Value As Decimal)
            mOSBalance = Value
        End Set
    End Property
End Class
