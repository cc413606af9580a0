Namespace Ledger

    ''' <summary>Points InsightCommon at the test database as the batch user; unique references for test rows.</summary>
    Friend Module LedgerDb

        Friend Sub Connect()
            gConn = BatchRun.Conn
            gUser.ID = "SYSTEM"
            gDefault_ISOCurrencyCode = "GBP"
        End Sub

        Friend Function NewRef(pPrefix As String) As String
            Return pPrefix & "-" & Guid.NewGuid().ToString("N").Substring(0, 10)
        End Function

    End Module

End Namespace
