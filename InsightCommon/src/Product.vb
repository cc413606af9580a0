' Holds one product's catalogue data, tracks whether an edited field changed, and loads, saves and
' deletes the product through stored procedures. Read looks the product up by ProductCode,
' overwrites the fields from the returned row, decodes the two picture columns into Image objects
' and clears HasChanged. AddUpdate turns the fields, including the pictures as byte arrays, into
' parameters for uspUpdateProduct and takes the product code back from the procedure, inside
' either its own transaction or one the caller supplies. Delete removes the product by code. Read
' and Delete open their own connections from gConn, AddUpdate may share the caller's, and
' AddUpdate does not clear HasChanged.
Imports System.Data.SqlClient
Imports System.Drawing
Imports NorteVo

Public Class Product
    ''' <summary>
    ''' The text, numeric and flag setters set this to True when the new value differs, while
    ''' Thumbnail, Image, LastUpdatedUser and LastUpdatedTime leave it alone. Read clears it for
    ''' each row it loads, and the public HasChanged setter lets callers set or clear it directly.
    ''' </summary>
    Private m_HasChanged As Boolean
    Private m_ProductCode As String
    Private m_Size As String
    Private m_ShortDescription As String
    Private m_LongDescription As String
    ''' <summary>
    ''' Thumbnail and Image are System.Drawing images held by this object; assigning a new one
    ''' through its property does not dispose the previous image.
    ''' </summary>
    Private m_Thumbnail As Image
    Private m_Image As Image
    Private m_CategoryID As String
    Private m_SubCategoryID As String
    Private m_Status As String
    Private m_Manufacturer As String
    Private m_ReOrderLevel As Decimal
    Private m_VATRateType As String
    Private m_Chargeable As Boolean
    Private m_LastUpdatedUser As String
    Private m_LastUpdatedTime As DateTime
    Private m_StockItem As Boolean
    Private m_WeightInGrams As Decimal
    Private m_DimensionWidthInMM As Decimal
    Private m_DimensionHeightInMM As Decimal
    Private m_DimensionDepthInMM As Decimal
    Private m_BarcodeNumber As String
    Private m_Notes As String
    Private m_AlternativeID As String
#Region "Properties"
    Public Property HasChanged() As Boolean
        Get
            Return m_HasChanged
        End Get
        Set(ByVal Value As Boolean)
            m_HasChanged = Value
        End Set
    End Property
    Public Property ProductCode() As String
        Get
            Return m_ProductCode
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and "" as equal, so changing ProductCode from
            ' Nothing to "" (or back) stores the new value without flagging a change. Any other
            ' difference sets HasChanged. Every String setter below follows the same rule.
            If m_ProductCode <> Value Then m_HasChanged = True
            m_ProductCode = Value
        End Set
    End Property
    Public Property Size() As String
        Get
            Return m_Size
        End Get
        Set(ByVal Value As String)
            If m_Size <> Value Then m_HasChanged = True
            m_Size = Value
        End Set
    End Property
    Public Property ShortDescription() As String
        Get
            Return m_ShortDescription
        End Get
        Set(ByVal Value As String)
            If m_ShortDescription <> Value Then m_HasChanged = True
            m_ShortDescription = Value
        End Set
    End Property
    Public Property LongDescription() As String
        Get
            Return m_LongDescription
        End Get
        Set(ByVal Value As String)
            If m_LongDescription <> Value Then m_HasChanged = True
            m_LongDescription = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting the thumbnail does not mark the product as changed, so a picture-only edit leaves
    ''' HasChanged as it was unless the caller sets it.
    ''' </summary>
    Public Property Thumbnail() As Image
        Get
            Return m_Thumbnail
        End Get
        Set(ByVal Value As Image)
            m_Thumbnail = Value
        End Set
    End Property
    Public Property Image() As Image
        Get
            Return m_Image
        End Get
        Set(ByVal Value As Image)
            m_Image = Value
        End Set
    End Property
    Public Property CategoryID() As String
        Get
            Return m_CategoryID
        End Get
        Set(ByVal Value As String)
            If m_CategoryID <> Value Then m_HasChanged = True
            m_CategoryID = Value
        End Set
    End Property
    Public Property SubCategoryID() As String
        Get
            Return m_SubCategoryID
        End Get
        Set(ByVal Value As String)
            If m_SubCategoryID <> Value Then m_HasChanged = True
            m_SubCategoryID = Value
        End Set
    End Property
    Public Property Status() As String
        Get
            Return m_Status
        End Get
        Set(ByVal Value As String)
            If m_Status <> Value Then m_HasChanged = True
            m_Status = Value
        End Set
    End Property
    Public Property Manufacturer() As String
        Get
            Return m_Manufacturer
        End Get
        Set(ByVal Value As String)
            If m_Manufacturer <> Value Then m_HasChanged = True
            m_Manufacturer = Value
        End Set
    End Property
    Public Property ReOrderLevel() As Decimal
        Get
            Return m_ReOrderLevel
        End Get
        Set(ByVal Value As Decimal)
            If m_ReOrderLevel <> Value Then m_HasChanged = True
            m_ReOrderLevel = Value
        End Set
    End Property
    Public Property VATRateType() As String
        Get
            Return m_VATRateType
        End Get
        Set(ByVal Value As String)
            If m_VATRateType <> Value Then m_HasChanged = True
            m_VATRateType = Value
        End Set
    End Property
    Public Property Chargeable() As Boolean
        Get
            Return m_Chargeable
        End Get
        Set(ByVal Value As Boolean)
            If m_Chargeable <> Value Then m_HasChanged = True
            m_Chargeable = Value
        End Set
    End Property
    ''' <summary>
    ''' LastUpdatedUser and LastUpdatedTime are filled by Read and do not flag a change. AddUpdate
    ''' does not send either of them and takes the user from its pUserID argument instead.
    ''' </summary>
    Public Property LastUpdatedUser() As String
        Get
            Return m_LastUpdatedUser
        End Get
        Set(ByVal Value As String)
            m_LastUpdatedUser = Value
        End Set
    End Property
    Public Property LastUpdatedTime() As DateTime
        Get
            Return m_LastUpdatedTime
        End Get
        Set(ByVal Value As DateTime)
            m_LastUpdatedTime = Value
        End Set
    End Property
    Public Property StockItem() As Boolean
        Get
            Return m_StockItem
        End Get
        Set(ByVal Value As Boolean)
            If m_StockItem <> Value Then m_HasChanged = True
            m_StockItem = Value
        End Set
    End Property
    Public Property WeightInGrams() As Decimal
        Get
            Return m_WeightInGrams
        End Get
        Set(ByVal Value As Decimal)
            If m_WeightInGrams <> Value Then m_HasChanged = True
            m_WeightInGrams = Value
        End Set
    End Property
    Public Property DimensionWidthInMM() As Decimal
        Get
            Return m_DimensionWidthInMM
        End Get
        Set(ByVal Value As Decimal)
            If m_DimensionWidthInMM <> Value Then m_HasChanged = True
            m_DimensionWidthInMM = Value
        End Set
    End Property
    Public Property DimensionHeightInMM() As Decimal
        Get
            Return m_DimensionHeightInMM
        End Get
        Set(ByVal Value As Decimal)
            If m_DimensionHeightInMM <> Value Then m_HasChanged = True
            m_DimensionHeightInMM = Value
        End Set
    End Property
    Public Property DimensionDepthInMM() As Decimal
        Get
            Return m_DimensionDepthInMM
        End Get
        Set(ByVal Value As Decimal)
            If m_DimensionDepthInMM <> Value Then m_HasChanged = True
            m_DimensionDepthInMM = Value
        End Set
    End Property
    Public Property BarcodeNumber() As String
        Get
            Return m_BarcodeNumber
        End Get
        Set(ByVal Value As String)
            If m_BarcodeNumber <> Value Then m_HasChanged = True
            m_BarcodeNumber = Value
        End Set
    End Property
    Public Property Notes() As String
        Get
            Return m_Notes
        End Get
        Set(ByVal Value As String)
            If m_Notes <> Value Then m_HasChanged = True
            m_Notes = Value
        End Set
    End Property
    Public Property AlternativeID() As String
        Get
            Return m_AlternativeID
        End Get
        Set(ByVal Value As String)
            If m_AlternativeID <> Value Then m_HasChanged = True
            m_AlternativeID = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Looks the product up by the current ProductCode, so that must be set before the call. If no
    ''' row comes back, nothing changes, HasChanged included. If several come back, the last row's
    ''' values remain. Any exception is rethrown after the connection is closed and the command
    ''' disposed.
    ''' </summary>
    Public Sub Read()
        Dim Conn As New SqlConnection(gConn)
        Dim SQLComm As SqlCommand = Conn.CreateCommand
        Dim SQLReader As SqlDataReader

        'Populate parameters
        SQLComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = ProductCode
        SQLComm.CommandText = "uspGetProduct"
        SQLComm.CommandType = CommandType.StoredProcedure

        Try
            Conn.Open()
            SQLReader = SQLComm.ExecuteReader
            While SQLReader.Read
                ' Cleared before the fields are assigned. The loop writes straight to the m_
                ' variables and bypasses the setters, so loading does not set it again.
                m_HasChanged = False

                'ProductCode
                If Not SQLReader.IsDBNull(0) Then
                    m_ProductCode = SQLReader.GetString(0)
                Else
                    m_ProductCode = Nothing
                End If

                'Size
                If Not SQLReader.IsDBNull(1) Then
                    m_Size = SQLReader.GetString(1)
                Else
                    m_Size = Nothing
                End If

                'ShortDescription
                If Not SQLReader.IsDBNull(2) Then
                    m_ShortDescription = SQLReader.GetString(2)
                Else
                    m_ShortDescription = Nothing
                End If

                'LongDescription
                If Not SQLReader.IsDBNull(3) Then
                    m_LongDescription = SQLReader.GetString(3)
                Else
                    m_LongDescription = Nothing
                End If

                'Thumbnail
                Try
                    ' Each picture column is decoded in its own Try, so an unreadable image is
                    ' reported through ErrorHandler.UnhandledExceptionHandler and swallowed, and
                    ' the rest of the row still loads. In that case the field keeps whatever image
                    ' it held before the call.
                    If Not SQLReader.IsDBNull(4) Then
                        Dim ImageBytes() As Byte
                        ' The column value is cast straight to a byte array, so a column of any
                        ' other type throws here and is handled by the Catch below.
                        ImageBytes = CType(SQLReader(4), Byte())
                        If Not ImageBytes Is Nothing Then
                            ' The stream is left open, as the image reads from it for as long as it lives.
                            m_Thumbnail = Image.FromStream(New System.IO.MemoryStream(ImageBytes), True)
                        End If
                    Else
                        m_Thumbnail = Nothing
                    End If
                Catch ex As Exception
                    ErrorHandler.UnhandledExceptionHandler(ex, "Error Loading Product Image", gDebug, False, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
                End Try

                'Image
                Try
                    If Not SQLReader.IsDBNull(5) Then
                        Dim ImageBytes() As Byte
                        ImageBytes = CType(SQLReader(5), Byte())
                        If Not ImageBytes Is Nothing Then
                            ' The stream is left open, as the image reads from it for as long as it lives.
                            m_Image = Image.FromStream(New System.IO.MemoryStream(ImageBytes), True)
                        End If
                    Else
                        m_Image = Nothing
                    End If
                Catch ex As Exception
                    ErrorHandler.UnhandledExceptionHandler(ex, "Error Loading Product Image", gDebug, False, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
                End Try
                'CategoryID
                If Not SQLReader.IsDBNull(6) Then
                    m_CategoryID = SQLReader.GetString(6)
                Else
                    m_CategoryID = Nothing
                End If

                'SubCategoryID
                If Not SQLReader.IsDBNull(7) Then
                    m_SubCategoryID = SQLReader.GetString(7)
                Else
                    m_SubCategoryID = Nothing
                End If

                'StatusID
                If Not SQLReader.IsDBNull(8) Then
                    m_Status = SQLReader.GetString(8)
                Else
                    m_Status = Nothing
                End If

                'Manufacturer
                If Not SQLReader.IsDBNull(9) Then
                    m_Manufacturer = SQLReader.GetString(9)
                Else
                    m_Manufacturer = Nothing
                End If

                'ReOrderLevel
                If Not SQLReader.IsDBNull(10) Then
                    m_ReOrderLevel = SQLReader.GetDecimal(10)
                Else
                    ' A null decimal column loads as 0, and a null LastUpdatedTime below loads as
                    ' DateTime.MinValue, so a stored 0 and a null look the same afterwards.
                    m_ReOrderLevel = Nothing
                End If

                'VATRateType
                If Not SQLReader.IsDBNull(11) Then
                    m_VATRateType = SQLReader.GetString(11)
                Else
                    m_VATRateType = Nothing
                End If

                'Chargeable
                If Not SQLReader.IsDBNull(12) Then
                    m_Chargeable = SQLReader.GetBoolean(12)
                Else
                    ' A null Chargeable column loads as True rather than False, and StockItem
                    ' below follows the same rule.
                    m_Chargeable = True
                End If

                'LastUpdatedUser
                If Not SQLReader.IsDBNull(13) Then
                    m_LastUpdatedUser = SQLReader.GetString(13)
                Else
                    m_LastUpdatedUser = Nothing
                End If

                'EntryDateTime
                If Not SQLReader.IsDBNull(14) Then
                    m_LastUpdatedTime = SQLReader.GetDateTime(14)
                Else
                    m_LastUpdatedTime = Nothing
                End If

                'StockItem
                If Not SQLReader.IsDBNull(15) Then
                    m_StockItem = SQLReader.GetBoolean(15)
                Else
                    m_StockItem = True
                End If

                'WeightInGrams
                If Not SQLReader.IsDBNull(16) Then
                    m_WeightInGrams = SQLReader.GetDecimal(16)
                Else
                    m_WeightInGrams = Nothing
                End If

                'DimensionWidthInMM
                If Not SQLReader.IsDBNull(17) Then
                    m_DimensionWidthInMM = SQLReader.GetDecimal(17)
                Else
                    m_DimensionWidthInMM = Nothing
                End If

                'DimensionHeightInMM
                If Not SQLReader.IsDBNull(18) Then
                    m_DimensionHeightInMM = SQLReader.GetDecimal(18)
                Else
                    m_DimensionHeightInMM = Nothing
                End If

                'DimensionDepthInMM
                If Not SQLReader.IsDBNull(19) Then
                    m_DimensionDepthInMM = SQLReader.GetDecimal(19)
                Else
                    m_DimensionDepthInMM = Nothing
                End If

                'BarcodeNumber
                If Not SQLReader.IsDBNull(20) Then
                    m_BarcodeNumber = SQLReader.GetString(20)
                Else
                    m_BarcodeNumber = Nothing
                End If

                'Notes
                If Not SQLReader.IsDBNull(21) Then
                    m_Notes = SQLReader.GetString(21)
                Else
                    m_Notes = Nothing
                End If

                'AlternativeID
                If Not SQLReader.IsDBNull(22) Then
                    m_AlternativeID = SQLReader.GetString(22)
                Else
                    m_AlternativeID = Nothing
                End If

            End While
            ' Only the first result set is read before the reader is closed.
            SQLReader.Close()
        Catch ex As Exception
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            SQLComm.Dispose()
            SQLComm = Nothing
        End Try
    End Sub

    Public Sub AddUpdate(ByVal pSQlConn As SqlConnection, ByVal pSqlTrans As SqlTransaction, ByVal pUserID As String)
        '- Add or update the data
        Dim blnTmpConn As Boolean
        If pSQlConn Is Nothing Then
            'Create a connection object
            blnTmpConn = True
            pSQlConn = New SqlConnection(gConn)
        End If

        If blnTmpConn Then
            pSQlConn.Open()
            ' The method's own transaction is committed only after the procedure succeeds and is
            ' rolled back if it throws.
            pSqlTrans = pSQlConn.BeginTransaction
        End If

        Dim SQLComm As SqlCommand = pSQlConn.CreateCommand
        ' SqlCommand will not execute on a connection with a pending local transaction unless its
        ' Transaction is that same transaction, so pSqlTrans is assigned even when it came from
        ' the caller.
        SQLComm.Transaction = pSqlTrans
        SQLComm.CommandType = CommandType.StoredProcedure
        SQLComm.CommandText = "uspUpdateProduct"
        ' String fields tested with = Nothing are sent as database null when they are Nothing or
        ' "", since VB treats both alike; for example, a ProductCode of "" reaches the procedure
        ' as null. ShortDescription, LongDescription, CategoryID, Status and VATRateType skip that
        ' test and are passed as they are.
        Try

            'ProductCode
            If m_ProductCode = Nothing Then
                SQLComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = DBNull.Value
            Else
                SQLComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = m_ProductCode
            End If

            'Size
            If m_Size = Nothing Then
                SQLComm.Parameters.Add("@Size", SqlDbType.NVarChar, 20).Value = DBNull.Value
            Else
                SQLComm.Parameters.Add("@Size", SqlDbType.NVarChar, 20).Value = m_Size
            End If

            'ShortDescription
            SQLComm.Parameters.Add("@ShortDescription", SqlDbType.NVarChar, 30).Value = m_ShortDescription

            'LongDescription
            SQLComm.Parameters.Add("@LongDescription", SqlDbType.NVarChar, 254).Value = m_LongDescription

            'Thumbnail
            If m_Thumbnail Is Nothing Then
                SQLComm.Parameters.Add("@Thumbnail", SqlDbType.Image).Value = DBNull.Value
            Else
                ' ImageConverter turns the in-memory image into the byte array sent in the binary
                ' parameter. Read later decodes those stored bytes with Image.FromStream.
                Dim imgTypeConv As ImageConverter = New ImageConverter
                Dim arrData() As Byte = CType(imgTypeConv.ConvertTo(m_Thumbnail, GetType(Byte())), Byte())
                SQLComm.Parameters.Add("@Thumbnail", SqlDbType.VarBinary).Value = arrData
            End If

            'Image
            If m_Image Is Nothing Then
                SQLComm.Parameters.Add("@Image", SqlDbType.VarBinary).Value = DBNull.Value
            Else
                Dim imgTypeConv As ImageConverter = New ImageConverter
                Dim arrData() As Byte = CType(imgTypeConv.ConvertTo(m_Image, GetType(Byte())), Byte())
                SQLComm.Parameters.Add("@Image", SqlDbType.VarBinary).Value = arrData
            End If

            'CategoryID
            SQLComm.Parameters.Add("@CategoryID", SqlDbType.NVarChar, 10).Value = m_CategoryID

            'SubCategoryID
            If m_SubCategoryID = Nothing Then
                SQLComm.Parameters.Add("@SubCategoryID", SqlDbType.NVarChar, 10).Value = DBNull.Value
            Else
                SQLComm.Parameters.Add("@SubCategoryID", SqlDbType.NVarChar, 10).Value = m_SubCategoryID
            End If

            'Status
            SQLComm.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = m_Status

            'Manufacturer
            If m_Manufacturer = Nothing Then
                SQLComm.Parameters.Add("@Manufacturer", SqlDbType.NVarChar, 25).Value = DBNull.Value
            Else
                SQLComm.Parameters.Add("@Manufacturer", SqlDbType.NVarChar, 25).Value = m_Manufacturer
            End If

            'ReorderLevel
            SQLComm.Parameters.Add("@ReOrderLevel", SqlDbType.Decimal).Value = m_ReOrderLevel

            'VATRateType
            SQLComm.Parameters.Add("@VATRateType", SqlDbType.NVarChar, 10).Value = m_VATRateType

            'Chargeable
            SQLComm.Parameters.Add("@Chargeable", SqlDbType.Bit).Value = m_Chargeable

            'StockItem
            SQLComm.Parameters.Add("@StockItem", SqlDbType.Bit).Value = m_StockItem

            'UserID
            SQLComm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

            'WeightInGrams
            Dim sqlParam As SqlParameter
            ' The four measurement parameters are built by hand so that each is a decimal with
            ' precision 7 and scale 2, which holds values up to 99999.99. For example, a weight of
            ' 1250.5 grams fits, while 123456 grams does not.
            sqlParam = New SqlParameter
            sqlParam.ParameterName = "@WeightInGrams"
            sqlParam.DbType = DbType.Decimal
            sqlParam.Value = m_WeightInGrams
            sqlParam.Precision = 7
            sqlParam.Scale = 2
            SQLComm.Parameters.Add(sqlParam)

            'DimensionWidthInMM
            sqlParam = New SqlParameter
            sqlParam.ParameterName = "@DimensionWidthInMM"
            sqlParam.DbType = DbType.Decimal
            sqlParam.Value = m_DimensionWidthInMM
            sqlParam.Precision = 7
            sqlParam.Scale = 2
            SQLComm.Parameters.Add(sqlParam)

            'DimensionHeightInMM
            sqlParam = New SqlParameter
            sqlParam.ParameterName = "@DimensionHeightInMM"
            sqlParam.DbType = DbType.Decimal
            sqlParam.Value = m_DimensionHeightInMM
            sqlParam.Precision = 7
            sqlParam.Scale = 2
            SQLComm.Parameters.Add(sqlParam)

            'DimensionDepthInMM
            sqlParam = New SqlParameter
            sqlParam.ParameterName = "@DimensionDepthInMM"
            sqlParam.DbType = DbType.Decimal
            sqlParam.Value = m_DimensionDepthInMM
            sqlParam.Precision = 7
            sqlParam.Scale = 2
            SQLComm.Parameters.Add(sqlParam)

            'BarcodeNumber
            If m_BarcodeNumber = Nothing Then
                SQLComm.Parameters.Add("@BarcodeNumber", SqlDbType.NVarChar, 40).Value = DBNull.Value
            Else
                SQLComm.Parameters.Add("@BarcodeNumber", SqlDbType.NVarChar, 40).Value = m_BarcodeNumber
            End If

            'Notes
            If m_Notes = Nothing Then
                SQLComm.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = DBNull.Value
            Else
                SQLComm.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = m_Notes
            End If

            'AlternativeID
            If m_AlternativeID = Nothing Then
                SQLComm.Parameters.Add("@AlternativeID", SqlDbType.NVarChar, 20).Value = DBNull.Value
            Else
                SQLComm.Parameters.Add("@AlternativeID", SqlDbType.NVarChar, 20).Value = m_AlternativeID
            End If

            ' @OutID is an output of up to 20 characters. After the call its value replaces
            ' m_ProductCode, so the object carries whatever code the procedure reports.
            SQLComm.Parameters.Add("@OutID", SqlDbType.NVarChar, 20).Direction = ParameterDirection.Output

            SQLComm.ExecuteNonQuery()

            m_ProductCode = CStr(SQLComm.Parameters("@OutID").Value)

            ' Commits only the method's own transaction; a caller's transaction stays open for the
            ' caller to finish.
            If blnTmpConn Then pSqlTrans.Commit()
        Catch ex As Exception
            ' Rolls back only the method's own transaction, and in every case rethrows the
            ' original exception.
            If blnTmpConn Then pSqlTrans.Rollback()
            Throw
        Finally
            ' Only objects this method created are closed and disposed, so a caller's connection
            ' and transaction remain open. Setting pSQlConn to Nothing affects only this method's
            ' ByVal copy, not the caller's variable.
            If blnTmpConn Then
                pSQlConn.Close()
                pSQlConn.Dispose()
                pSQlConn = Nothing
                pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If

            SQLComm.Dispose()
            SQLComm = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Calls uspDeleteProduct for the current ProductCode and returns 0 in every case where it
    ''' returns. Exceptions from the procedure call go to ErrorHandler.UnhandledExceptionHandler and
    ''' are not rethrown, so they do not reach the caller. Only an exception raised before the inner
    ''' Try, such as one from opening the connection, reaches the outer Catch and is rethrown.
    ''' </summary>
    Public Function Delete() As Integer
        'Delete everything for a product
        Try
            Dim Conn As New SqlConnection(gConn)
            Conn.Open()
            Dim SQLComm As SqlCommand = Conn.CreateCommand
            SQLComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = m_ProductCode
            SQLComm.CommandText = "uspDeleteProduct"
            SQLComm.CommandType = CommandType.StoredProcedure

            Try
                SQLComm.ExecuteNonQuery()
            Catch ex As Exception
                ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName)
            Finally
                Conn.Close()
                Conn.Dispose()
                Conn = Nothing
                SQLComm.Dispose()
                SQLComm = Nothing
            End Try
        Catch ex As Exception
            Throw
        End Try
        Return 0
    End Function
End Class
