Namespace POSReportClass

    ''' <summary>
    ''' One branch's row for a year, with one target per month and zero where none is stored.
    ''' </summary>
    Public Class TargetSale_Data
        Public Property ProductLevelID As Integer
        Public Property ProductLevelName As String
        Public Property January As Decimal
        Public Property February As Decimal
        Public Property March As Decimal
        Public Property April As Decimal
        Public Property May As Decimal
        Public Property June As Decimal
        Public Property July As Decimal
        Public Property August As Decimal
        Public Property September As Decimal
        Public Property October As Decimal
        Public Property November As Decimal
        Public Property December As Decimal

        ''' <summary>
        ''' Sum of the twelve months, e.g. 100 for January and 200 for February give 300.
        ''' </summary>
        Public ReadOnly Property TotalTarget As Decimal
            Get
                Return January + February + March + April + May + June + July + August + September + October + November + December
            End Get
        End Property
    End Class

    Public Class ClsSaleReports

        ' Each branch (every branch when shopID is -1) with its target for each month of the year, zero where it has none.
        Public Shared Function TargetSale(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal targetYear As Integer) As List(Of TargetSale_Data)
            ' These invariant English month names serve both as the SQL column aliases and as the
            ' property names set below, so the two must match; only the first twelve entries are
            ' used.
            Dim strMonths() As String = Globalization.DateTimeFormatInfo.InvariantInfo.MonthNames
            Dim strSQL As String = "SELECT p.ProductLevelID, p.ProductLevelName"
            Dim i As Integer
            For i = 0 To 11
                ' Pivots the targets into one column per month, e.g. i = 0 adds
                ' SUM(IF(MONTH(t.ValidDate) = 1, t.Amount, 0)) AS January; several rows in one
                ' month add up.
                strSQL &= ", SUM(IF(MONTH(t.ValidDate) = " & CStr(i + 1) & ", t.Amount, 0)) AS " & strMonths(i)
            Next
            ' The year test sits in the join rather than the WHERE, so a branch with no target
            ' that year still gets a row, and its NULL target makes every IF yield 0; a shopID of
            ' -1 keeps every branch.
            strSQL &= " FROM ProductLevel p LEFT JOIN SaleTarget t ON t.ProductLevelID = p.ProductLevelID AND YEAR(t.ValidDate) = @targetYear" &
                      " WHERE @shopID = -1 OR p.ProductLevelID = @shopID GROUP BY p.ProductLevelID, p.ProductLevelName ORDER BY p.ProductLevelID"

            Dim objList As New List(Of TargetSale_Data)
            For Each dr As DataRow In objDB.List(strSQL, objCnn, New MySqlParameter("@targetYear", targetYear), New MySqlParameter("@shopID", shopID)).Rows
                Dim objData As New TargetSale_Data With {.ProductLevelID = dr("ProductLevelID"), .ProductLevelName = dr("ProductLevelName")}
                For i = 0 To 11
                    ' Sets the property named by the month, such as January, from the column of
                    ' the same name.
                    CallByName(objData, strMonths(i), CallType.Let, dr(strMonths(i)))
                Next
                objList.Add(objData)
            Next
            Return objList
        End Function

        ''' <summary>
        ''' Removes every target the branch holds in the given year, whatever its day.
        ''' </summary>
        Public Shared Sub DeleteTarget(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal targetYear As Integer)
            objDB.sqlExecute("DELETE FROM SaleTarget WHERE ProductLevelID = @shopID AND YEAR(ValidDate) = @targetYear", objCnn,
                             New MySqlParameter("@shopID", shopID), New MySqlParameter("@targetYear", targetYear))
        End Sub

        ' validDate is the first day of the target's month.
        Public Shared Sub InsertTarget(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal validDate As Date, ByVal amount As Decimal)
            ' Adds one row; deleting a year first and then inserting one row per month replaces
            ' that year's targets.
            objDB.sqlExecute("INSERT INTO SaleTarget (ProductLevelID, ValidDate, Amount) VALUES (@shopID, @validDate, @amount)", objCnn,
                             New MySqlParameter("@shopID", shopID), New MySqlParameter("@validDate", validDate), New MySqlParameter("@amount", amount))
        End Sub

    End Class

End Namespace
