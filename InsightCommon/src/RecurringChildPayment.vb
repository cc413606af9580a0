''' <summary>
''' Holds a recurring child payment linked to a parent record by ParentID and stores it through
''' stored procedures, opening a fresh connection from InsightSettings.gConn for each call.
''' AddUpdate and Read exchange just ID and ParentID with the database. PaymentType, Department, the
''' three values and Ref stay in memory as the caller sets them. Read and Delete work on the row
''' named by ID, so ID must be set first. Errors are rethrown, and each Boolean result is True
''' whenever the method returns.
''' </summary>
Public Class RecurringChildPayment
    Private m_ID As Integer
    ''' <summary>
    ''' Key of the parent record; sent and read back alongside ID.
    ''' </summary>
    Private m_ParentID As Integer
    Private m_PaymentType As String
    Private m_Department As String
    ''' <summary>
    ''' ValueNet, ValueVAT and ValueGross are each kept as given; nothing here derives the gross
    ''' from the net plus VAT.
    ''' </summary>
    Private m_ValueNet As Decimal
    Private m_ValueVAT As Decimal
    Private m_ValueGross As Decimal
    Private m_Ref As String

    Property ID() As Integer
        Get
            ID = m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    Property ParentID() As Integer
        Get
            ParentID = m_ParentID
        End Get
        Set(ByVal Value As Integer)
            m_ParentID = Value
        End Set
    End Property

    Property PaymentType() As String
        Get
            PaymentType = m_PaymentType
        End Get
        Set(ByVal Value As String)
            m_PaymentType = Value
        End Set
    End Property

    Property Department() As String
        Get
            Department = m_Department
        End Get
        Set(ByVal Value As String)
            m_Department = Value
        End Set
    End Property

    Property ValueNet() As Decimal
        Get
            ValueNet = m_ValueNet
        End Get
        Set(ByVal Value As Decimal)
            m_ValueNet = Value
        End Set
    End Property

    Property ValueVAT() As Decimal
        Get
            ValueVAT = m_ValueVAT
        End Get
        Set(ByVal Value As Decimal)
            m_ValueVAT = Value
        End Set
    End Property

    Property ValueGross() As Decimal
        Get
            ValueGross = m_ValueGross
        End Get
        Set(ByVal Value As Decimal)
            m_ValueGross = Value
        End Set
    End Property

    Property Ref() As String
        Get
            Ref = m_Ref
        End Get
        Set(ByVal Value As String)
            m_Ref = Value
        End Set
    End Property

    ''' <summary>
    ''' Passes ID and ParentID to uspUpdateRecurringChildPayment. No output parameter is read, so ID
    ''' is unchanged after the call, and pUserID is not sent.
    ''' </summary>
    Function AddUpdate(ByVal pUserID As String) As Boolean
        Dim lConn As New SqlClient.SqlConnection(InsightSettings.gConn)
        Dim lCommand As SqlClient.SqlCommand
        lCommand = lConn.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspUpdateRecurringChildPayment"
        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = m_ID
        lCommand.Parameters.Add("@ParentID", SqlDbType.Int).Value = m_ParentID

        Try
            lConn.Open()
            lCommand.ExecuteNonQuery()
        Catch Excep As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try
        AddUpdate = True
    End Function

    ''' <summary>
    ''' Loads ID from column 0 and ParentID from column 1 of uspGetRecurringChildPayment for the
    ''' current ID; pUserID is not used. NULL columns leave the fields as they were, no row leaves
    ''' the object unchanged, and with several rows the last one wins.
    ''' </summary>
    Sub Read(ByVal pUserID As String)
        Dim lConn As New SqlClient.SqlConnection(InsightSettings.gConn)
        Dim lCommand As SqlClient.SqlCommand
        lCommand = lConn.CreateCommand
        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        lCommand.CommandText = "uspGetRecurringChildPayment"
        lCommand.CommandType = CommandType.StoredProcedure
        Try
            lConn.Open()

            Dim dr As SqlClient.SqlDataReader = lCommand.ExecuteReader
            While dr.Read
                If Not dr.IsDBNull(0) Then
                    m_ID = dr.GetInt32(0)
                End If
                If Not dr.IsDBNull(1) Then
                    m_ParentID = dr.GetInt32(1)
                End If
            End While
            dr.Close()
        Catch Excep As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the row with the current ID through uspDeleteRecurringChildPayment. The connection
    ''' is opened before the inner Try, so a failure in Open is rethrown by the outer Catch without
    ''' passing through the inner Finally.
    ''' </summary>
    Function Delete() As Boolean
        Try
            Dim lConn As New SqlClient.SqlConnection(InsightSettings.gConn)
            lConn.Open()
            Dim lCommand As SqlClient.SqlCommand
            lCommand = lConn.CreateCommand
            lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
            lCommand.CommandText = "uspDeleteRecurringChildPayment"
            lCommand.CommandType = CommandType.StoredProcedure

            Try
                lCommand.ExecuteNonQuery()
            Catch Excep As Exception
                Throw
            Finally
                lConn.Close()
                lConn.Dispose()
                lConn = Nothing
                lCommand.Dispose()
                lCommand = Nothing
            End Try
        Catch Excep As Exception
            Throw
        End Try
        Delete = True
    End Function
End Class
