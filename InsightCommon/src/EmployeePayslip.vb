''' <summary>
''' Holds one employee payslip row in memory and moves it to and from SQL Server through stored
''' procedures. Each call opens and closes its own connection from InsightSettings.gConn. Read fills
''' the fields from the row whose key is in ID. AddUpdate writes the fields and takes a key back
''' into ID. UpdatePDFFileName sends the file name with employee, date, tax year and period but no
''' ID, and Delete removes the row by ID. ID is therefore the shared state: it must be set, by hand
''' or by an earlier AddUpdate, before Read or Delete act on the intended row. Database errors are
''' rethrown to the caller rather than turned into a False result.
''' </summary>
Public Class EmployeePayslip
    Private m_ID As Integer
    ''' <summary>
    ''' format: RUN.PERIOD
    ''' so the 8th run in the tax period is 08.03 etc.
    ''' </summary>
    Private m_Reference As String
    ''' <summary>
    ''' Sent as NVarChar(10) by AddUpdate and UpdatePDFFileName, like Reference, TaxYear and the
    ''' user ID, so these values are declared to the database as at most ten characters.
    ''' </summary>
    Private m_EmployeeID As String
    ''' <summary>
    ''' date that payslip is dated, i.e. the 'period end' 'date'
    ''' for example:
    ''' All payslip dates will be '28 Jan 18' for April to Jan, etc.
    ''' </summary>
    Private m_PayslipDate As Date
    ''' <summary>
    ''' date staff get paid
    ''' </summary>
    Private m_PaymentDate As Date
    Private m_TaxYear As String
    ''' <summary>
    ''' this is the Frequency ID period number. So usually for monthly tax periods this will simply be the tax period
    ''' number. but if its weekly or 2 weekly the frequency period number will need to be stored instead
    ''' </summary>
    Private m_TaxPeriod As Short
    ''' <summary>
    ''' DateFrom and DateTo bound the pay period; like the other dates, a value left at
    ''' Date.MinValue is written to the database as NULL.
    ''' </summary>
    Private m_DateFrom As Date
    Private m_DateTo As Date
    ''' <summary>
    ''' GrossPay, NI, Tax, OtherDeductions and Net are each stored as given; nothing in the class
    ''' derives Net from the others.
    ''' </summary>
    Private m_GrossPay As Decimal
    Private m_NI As Decimal
    Private m_Tax As Decimal
    ''' <summary>
    ''' all other deductions
    ''' </summary>
    Private m_OtherDeductions As Decimal
    Private m_Net As Decimal
    ''' <summary>
    ''' Declared as up to 1024 characters in both AddUpdate and UpdatePDFFileName.
    ''' </summary>
    Private m_PDFFileName As String
    ''' <summary>
    ''' 0=valid
    ''' 127 = not valid
    ''' 129 = valid but pdf not uploaded
    ''' </summary>
    Private m_Status As Short
    ''' <summary>
    ''' Declared as up to 1024 characters when AddUpdate sends it.
    ''' </summary>
    Private m_OtherInfo As String
    ''' <summary>
    ''' LastUpdatedTime and LastUpdatedUser are set only by Read or their property setters;
    ''' AddUpdate sends the caller's pUserID and neither of these.
    ''' </summary>
    Private m_LastUpdatedTime As Date
    Private m_LastUpdatedUser As String
    ''' <summary>
    ''' Sent and read as an Int, in the same way as ID.
    ''' </summary>
    Private m_ImportBatchNumber As Integer

    Property ID() As Integer
        Get
            ID = m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    Property Reference() As String
        Get
            Reference = m_Reference
        End Get
        Set(ByVal Value As String)
            m_Reference = Value
        End Set
    End Property

    Property EmployeeID() As String
        Get
            EmployeeID = m_EmployeeID
        End Get
        Set(ByVal Value As String)
            m_EmployeeID = Value
        End Set
    End Property

    Property PayslipDate() As Date
        Get
            PayslipDate = m_PayslipDate
        End Get
        Set(ByVal Value As Date)
            m_PayslipDate = Value
        End Set
    End Property

    Property PaymentDate() As Date
        Get
            PaymentDate = m_PaymentDate
        End Get
        Set(ByVal Value As Date)
            m_PaymentDate = Value
        End Set
    End Property

    Property TaxYear() As String
        Get
            TaxYear = m_TaxYear
        End Get
        Set(ByVal Value As String)
            m_TaxYear = Value
        End Set
    End Property

    Property TaxPeriod() As Short
        Get
            TaxPeriod = m_TaxPeriod
        End Get
        Set(ByVal Value As Short)
            m_TaxPeriod = Value
        End Set
    End Property

    Property DateFrom() As Date
        Get
            DateFrom = m_DateFrom
        End Get
        Set(ByVal Value As Date)
            m_DateFrom = Value
        End Set
    End Property

    Property DateTo() As Date
        Get
            DateTo = m_DateTo
        End Get
        Set(ByVal Value As Date)
            m_DateTo = Value
        End Set
    End Property

    Property GrossPay() As Decimal
        Get
            GrossPay = m_GrossPay
        End Get
        Set(ByVal Value As Decimal)
            m_GrossPay = Value
        End Set
    End Property

    Property NI() As Decimal
        Get
            NI = m_NI
        End Get
        Set(ByVal Value As Decimal)
            m_NI = Value
        End Set
    End Property

    Property Tax() As Decimal
        Get
            Tax = m_Tax
        End Get
        Set(ByVal Value As Decimal)
            m_Tax = Value
        End Set
    End Property

    Property OtherDeductions() As Decimal
        Get
            OtherDeductions = m_OtherDeductions
        End Get
        Set(ByVal Value As Decimal)
            m_OtherDeductions = Value
        End Set
    End Property

    Property Net() As Decimal
        Get
            Net = m_Net
        End Get
        Set(ByVal Value As Decimal)
            m_Net = Value
        End Set
    End Property

    Property PDFFileName() As String
        Get
            PDFFileName = m_PDFFileName
        End Get
        Set(ByVal Value As String)
            m_PDFFileName = Value
        End Set
    End Property

    Property Status() As Short
        Get
            Status = m_Status
        End Get
        Set(ByVal Value As Short)
            m_Status = Value
        End Set
    End Property

    Property OtherInfo() As String
        Get
            OtherInfo = m_OtherInfo
        End Get
        Set(ByVal Value As String)
            m_OtherInfo = Value
        End Set
    End Property

    Property LastUpdatedTime() As Date
        Get
            LastUpdatedTime = m_LastUpdatedTime
        End Get
        Set(ByVal Value As Date)
            m_LastUpdatedTime = Value
        End Set
    End Property

    Property LastUpdatedUser() As String
        Get
            LastUpdatedUser = m_LastUpdatedUser
        End Get
        Set(ByVal Value As String)
            m_LastUpdatedUser = Value
        End Set
    End Property

    Property ImportBatchNumber() As Integer
        Get
            ImportBatchNumber = m_ImportBatchNumber
        End Get
        Set(ByVal Value As Integer)
            m_ImportBatchNumber = Value
        End Set
    End Property

    Function AddUpdate(ByVal pUserID As String) As Boolean
        Dim lConn As New SqlClient.SqlConnection(InsightSettings.gConn)
        Dim lCommand As SqlClient.SqlCommand
        lCommand = lConn.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspUpdateEmployeePayslips"
        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = m_ID
        lCommand.Parameters.Add("@Reference", SqlDbType.NVarChar, 10).Value = m_Reference
        lCommand.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = m_EmployeeID
        ' Each date parameter starts as DBNull and is overwritten only when the field holds a real
        ' date. Date.MinValue, the value of a Date never assigned, lies outside the SQL datetime
        ' range, which starts in 1753, so it stands for no date. For example, a payslip built
        ' without a PaymentDate sends NULL for @PaymentDate.
        lCommand.Parameters.Add("@PayslipDate", SqlDbType.DateTime).Value = System.DBNull.Value
        If m_PayslipDate <> System.DateTime.MinValue Then
            lCommand.Parameters(lCommand.Parameters.IndexOf("@PayslipDate")).Value = m_PayslipDate
        End If
        lCommand.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = System.DBNull.Value
        If m_PaymentDate <> System.DateTime.MinValue Then
            lCommand.Parameters(lCommand.Parameters.IndexOf("@PaymentDate")).Value = m_PaymentDate
        End If
        lCommand.Parameters.Add("@TaxYear", SqlDbType.NVarChar, 10).Value = m_TaxYear
        lCommand.Parameters.Add("@TaxPeriod", SqlDbType.SmallInt).Value = m_TaxPeriod
        lCommand.Parameters.Add("@DateFrom", SqlDbType.DateTime).Value = System.DBNull.Value
        If m_DateFrom <> System.DateTime.MinValue Then
            lCommand.Parameters(lCommand.Parameters.IndexOf("@DateFrom")).Value = m_DateFrom
        End If
        lCommand.Parameters.Add("@DateTo", SqlDbType.DateTime).Value = System.DBNull.Value
        If m_DateTo <> System.DateTime.MinValue Then
            lCommand.Parameters(lCommand.Parameters.IndexOf("@DateTo")).Value = m_DateTo
        End If
        lCommand.Parameters.Add("@GrossPay", SqlDbType.Money).Value = m_GrossPay
        lCommand.Parameters.Add("@NI", SqlDbType.Money).Value = m_NI
        lCommand.Parameters.Add("@Tax", SqlDbType.Money).Value = m_Tax
        lCommand.Parameters.Add("@OtherDeductions", SqlDbType.Money).Value = m_OtherDeductions
        lCommand.Parameters.Add("@Net", SqlDbType.Money).Value = m_Net
        lCommand.Parameters.Add("@PDFFileName", SqlDbType.NVarChar, 1024).Value = m_PDFFileName
        lCommand.Parameters.Add("@Status", SqlDbType.SmallInt).Value = m_Status
        lCommand.Parameters.Add("@OtherInfo", SqlDbType.NVarChar, 1024).Value = m_OtherInfo
        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        lCommand.Parameters.Add("@ImportBatchNumber", SqlDbType.Int).Value = m_ImportBatchNumber
        ' Output only: its value exists after ExecuteNonQuery and is the one read back into ID
        ' below.
        lCommand.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output
        Try
            lConn.Open()
            lCommand.ExecuteNonQuery()
            ' A NULL @OutID cannot be converted to Integer, so this conversion would throw in that
            ' case.
            Me.ID = CType(lCommand.Parameters.Item("@OutID").Value, Integer)
        Catch Excep As Exception
            ' A bare Throw keeps the original stack trace, and the Finally block below still runs
            ' before the exception reaches the caller.
            Throw
        Finally
            ' Runs on success and on failure alike, so each call releases its connection before
            ' returning or rethrowing.
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try
        AddUpdate = True
    End Function

    ''' <summary>
    ''' Sends the PDF file name for one payslip to uspUpdateEmployeePayslipFileName without an ID.
    ''' The payslip is described by EmployeeID, PayslipDate, TaxYear and TaxPeriod instead, so these
    ''' four fields must hold the stored values even when ID is not set. It returns True unless an
    ''' exception is rethrown.
    ''' </summary>
    Function UpdatePDFFileName(ByVal pUserID As String) As Boolean
        Dim lConn As New SqlClient.SqlConnection(InsightSettings.gConn)
        Dim lCommand As SqlClient.SqlCommand
        lCommand = lConn.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspUpdateEmployeePayslipFileName"
        lCommand.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = m_EmployeeID
        lCommand.Parameters.Add("@PayslipDate", SqlDbType.DateTime).Value = System.DBNull.Value
        If m_PayslipDate <> System.DateTime.MinValue Then
            ' Only the date part is sent: a PayslipDate of 28 Jan 18 14:30 goes as 28 Jan 18
            ' 00:00, whereas AddUpdate sends the full value. An unset date still goes as NULL.
            lCommand.Parameters(lCommand.Parameters.IndexOf("@PayslipDate")).Value = m_PayslipDate.Date
        End If
        lCommand.Parameters.Add("@TaxYear", SqlDbType.NVarChar, 10).Value = m_TaxYear
        lCommand.Parameters.Add("@TaxPeriod", SqlDbType.SmallInt).Value = m_TaxPeriod
        lCommand.Parameters.Add("@PDFFileName", SqlDbType.NVarChar, 1024).Value = m_PDFFileName
        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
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
        UpdatePDFFileName = True
    End Function

    ''' <summary>
    ''' Loads the row for the current ID from uspGetEmployeePayslipsByID; pUserID is not used.
    ''' Columns are read by position 0 to 19 in the field order above. The procedure's result must
    ''' keep that order and those types (int, smallint for TaxPeriod and Status, decimal for the
    ''' money columns, datetime for dates), or the typed getters throw.
    ''' </summary>
    Sub Read(ByVal pUserID As String)
        Dim lConn As New SqlClient.SqlConnection(InsightSettings.gConn)
        Dim lCommand As SqlClient.SqlCommand
        lCommand = lConn.CreateCommand
        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        lCommand.CommandText = "uspGetEmployeePayslipsByID"
        lCommand.CommandType = CommandType.StoredProcedure
        Try
            lConn.Open()

            Dim dr As SqlClient.SqlDataReader = lCommand.ExecuteReader
            ' If no row comes back, the object keeps all its values. If several come back, the
            ' last row wins field by field.
            While dr.Read
                ' A NULL column leaves the field as it was rather than clearing it, so values from
                ' earlier use of the object remain wherever the column is NULL.
                If Not dr.IsDBNull(0) Then
                    m_ID = dr.GetInt32(0)
                End If
                If Not dr.IsDBNull(1) Then
                    m_Reference = dr.GetString(1)
                End If
                If Not dr.IsDBNull(2) Then
                    m_EmployeeID = dr.GetString(2)
                End If
                If Not dr.IsDBNull(3) Then
                    m_PayslipDate = dr.GetDateTime(3)
                End If
                If Not dr.IsDBNull(4) Then
                    m_PaymentDate = dr.GetDateTime(4)
                End If
                If Not dr.IsDBNull(5) Then
                    m_TaxYear = dr.GetString(5)
                End If
                If Not dr.IsDBNull(6) Then
                    m_TaxPeriod = dr.GetInt16(6)
                End If
                If Not dr.IsDBNull(7) Then
                    m_DateFrom = dr.GetDateTime(7)
                End If
                If Not dr.IsDBNull(8) Then
                    m_DateTo = dr.GetDateTime(8)
                End If
                If Not dr.IsDBNull(9) Then
                    m_GrossPay = dr.GetDecimal(9)
                End If
                If Not dr.IsDBNull(10) Then
                    m_NI = dr.GetDecimal(10)
                End If
                If Not dr.IsDBNull(11) Then
                    m_Tax = dr.GetDecimal(11)
                End If
                If Not dr.IsDBNull(12) Then
                    m_OtherDeductions = dr.GetDecimal(12)
                End If
                If Not dr.IsDBNull(13) Then
                    m_Net = dr.GetDecimal(13)
                End If
                If Not dr.IsDBNull(14) Then
                    m_PDFFileName = dr.GetString(14)
                End If
                If Not dr.IsDBNull(15) Then
                    m_Status = dr.GetInt16(15)
                End If
                If Not dr.IsDBNull(16) Then
                    m_OtherInfo = dr.GetString(16)
                End If
                If Not dr.IsDBNull(17) Then
                    m_LastUpdatedTime = dr.GetDateTime(17)
                End If
                If Not dr.IsDBNull(18) Then
                    m_LastUpdatedUser = dr.GetString(18)
                End If
                If Not dr.IsDBNull(19) Then
                    m_ImportBatchNumber = dr.GetInt32(19)
                End If
            End While
            ' Reached only on success; when an exception occurs, the reader is not closed here,
            ' and the Finally block closes the connection.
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
    ''' Removes the row whose key is in ID through uspDeleteEmployeePayslips and returns True if no
    ''' exception occurs. The connection is opened before the command is built, inside an outer Try
    ''' that only rethrows.
    ''' </summary>
    Function Delete() As Boolean
        Try
            Dim lConn As New SqlClient.SqlConnection(InsightSettings.gConn)
            ' If Open throws, control goes straight to the outer Catch, because the inner Try and
            ' its Finally have not been entered yet.
            lConn.Open()
            Dim lCommand As SqlClient.SqlCommand
            lCommand = lConn.CreateCommand
            lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
            lCommand.CommandText = "uspDeleteEmployeePayslips"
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
