' Builds the member-history views shown at the point of sale: discount promotions for a member's
' group, user-defined field values, top-selling products and past purchases. Each public Shared
' function in POSMemberHistoryModule calls one query in MemberHistorySQL and walks the returned
' DataTable row by row. It replaces DBNull text with an empty string, a null amount with zero or a
' null date with a dash, and wraps each row in one of the small Data_ classes through its Shared
' factory. The functions return True with an empty resultText on success, and False with the
' exception text on failure. The top-sale and purchase-history queries first read a summary table,
' and fall back to grouping raw order rows when the summary is empty or its query fails.
Imports POSMySQL.POSControl, MySql.Data.MySqlClient, pRoMiSeUtil

Public Class POSMemberHistoryModule
    ''' <summary>
    ''' Returns the active, non-deleted, type 1 promotion groups that are linked to the member's
    ''' group and valid on currentDate, as name and description pairs. promotionList is replaced
    ''' only after the query succeeds, so on a query failure the caller's list is left as it was
    ''' passed in.
    ''' </summary>
    Public Shared Function ListMemberPromotion(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal memberID As Integer, ByVal currentDate As Date, ByRef promotionList As List(Of Data_MemberPromotion), ByRef resultText As String) As Boolean
        Dim dtTable As DataTable
        Dim i As Integer
        Dim promoDesc, promoName As String
        Try
            dtTable = MemberHistorySQL.ListMemberDiscountPromotion(dbUtil, conn, memberID, currentDate)
            promotionList = New List(Of Data_MemberPromotion)
            For i = 0 To dtTable.Rows.Count - 1
                ' A DBNull name is not guarded: CStr throws, and the Catch turns that into a False
                ' result with the list holding only the rows read before it.
                promoName = CStr(dtTable.Rows(i)("PromotionPriceName"))
                If Not IsDBNull(dtTable.Rows(i)("PromotionDescription")) Then
                    promoDesc = CStr(dtTable.Rows(i)("PromotionDescription"))
                Else
                    promoDesc = ""
                End If
                promotionList.Add(Data_MemberPromotion.NewMemberPromotion(promoName, promoDesc))
            Next i
        Catch ex As Exception
            ' ex.ToString carries the exception type and stack trace, not only the message.
            resultText = ex.ToString()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Collapses the member's user-defined value rows into one display entry per UDDID. The query
    ''' orders rows by group order, UDDID and OptionID, so all rows of one UDDID are adjacent; the
    ''' loop relies on that and would emit a field twice if its rows were split.
    ''' </summary>
    Public Shared Function ListMemberUDDData(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal memberID As Integer, ByRef memberUDDList As List(Of Data_MemberDisplayUDDData), ByRef resultText As String) As Boolean
        Dim isMultiOption As Boolean
        Dim isNewItem As Boolean
        Dim currentUDDID As Integer
        Dim dtTable As DataTable
        Dim i As Integer
        Dim uddName, uddData As String
        Try
            ' The list is created before the query, so a caller gets an empty list rather than
            ' Nothing when the query fails or returns no rows.
            memberUDDList = New List(Of Data_MemberDisplayUDDData)
            dtTable = MemberHistorySQL.GetMemberUDDFullDetail(dbUtil, conn, memberID)
            If dtTable.Rows.Count = 0 Then
                resultText = ""
                Return True
            End If

            ' -1 is taken to match no real UDDID, so the first row always starts a new field.
            currentUDDID = -1
            uddData = ""
            uddName = ""
            ' The loop runs one step past the last row, and that extra pass only flushes the field
            ' still being built. Example with rows for UDDID 7, 7, 9: i=1 continues field 7, i=2
            ' emits 7 and starts 9, and i=3 emits 9 and exits, giving two entries.
            For i = 0 To dtTable.Rows.Count
                If i = dtTable.Rows.Count Then
                    isNewItem = True
                ElseIf i = 0 Then
                    ' Row 0 has nothing before it to emit, even though its UDDID differs from the
                    ' starting -1.
                    isNewItem = False
                ElseIf currentUDDID <> dtTable.Rows(i)("UDDID") Then
                    isNewItem = True
                Else
                    isNewItem = False
                End If

                If isNewItem Then
                    If isMultiOption And uddData <> "" Then
                        ' Multi-option text ends with the separator added after each option, so
                        ' dropping the last two characters turns "Red, Blue, " into "Red, Blue".
                        ' The empty check keeps Len minus 2 from going negative when no option
                        ' matched.
                        uddData = Mid(uddData, 1, Len(uddData) - 2)
                    End If
                    memberUDDList.Add(Data_MemberDisplayUDDData.NewMemberUDDData(uddName, uddData))
                End If

                If i = dtTable.Rows.Count Then
                    Exit For
                End If

                ' On a new UDDID the name, the multi-option flag and the gathered text are reset,
                ' so nothing carries over from the previous field.
                If currentUDDID <> dtTable.Rows(i)("UDDID") Then
                    If Not IsDBNull(dtTable.Rows(i)("UDDName")) Then
                        uddName = CStr(dtTable.Rows(i)("UDDName"))
                    Else
                        uddName = ""
                    End If
                    isMultiOption = False
                    uddData = ""
                    currentUDDID = CInt(dtTable.Rows(i)("UDDID"))
                End If

                ' UDDTypeID picks the column that holds the value. A type outside 1 to 5 adds
                ' nothing, so a new field of such a type is emitted with empty data.
                Select Case dtTable.Rows(i)("UDDTypeID")
                    Case 1
                        ' The single-value types overwrite uddData, so if one field has several
                        ' rows only the last one is shown.
                        If Not IsDBNull(dtTable.Rows(i)("UDVText")) Then
                            uddData = CStr(dtTable.Rows(i)("UDVText"))
                        Else
                            uddData = ""
                        End If
                    Case 2
                        If Not IsDBNull(dtTable.Rows(i)("UDVValue")) Then
                            ' Numbers get thousands separators and at most two decimals. For
                            ' example, 1234.567 becomes "1,234.57" and 1234 becomes "1,234".
                            uddData = Format(dtTable.Rows(i)("UDVValue"), "#,##0.##")
                        Else
                            uddData = ""
                        End If
                    Case 3
                        isMultiOption = True
                        ' A value row with no matching option adds nothing and keeps the names gathered.
                        If Not IsDBNull(dtTable.Rows(i)("OptionName")) Then
                            ' Each option name is appended with a trailing ", " that the flush
                            ' step removes.
                            uddData = uddData & dtTable.Rows(i)("OptionName") & ", "
                        End If
                    Case 4
                        If Not IsDBNull(dtTable.Rows(i)("OptionName")) Then
                            uddData = CStr(dtTable.Rows(i)("OptionName"))
                        Else
                            uddData = ""
                        End If
                    Case 5
                        If Not IsDBNull(dtTable.Rows(i)("UDVDate")) Then
                            uddData = Format(dtTable.Rows(i)("UDVDate"), "Medium Date")
                        Else
                            ' A missing date shows as a dash, while the other types show an empty
                            ' string.
                            uddData = "-"
                        End If
                End Select
            Next i
        Catch ex As Exception
            resultText = ex.ToString()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Returns up to numberOfTopSale products ranked by amount, taken from
    ''' GetMemberFavoriteProduct. A null amount becomes 0, but a null ProductCode or ProductName
    ''' makes CStr throw, which ends the call with False.
    ''' </summary>
    Public Shared Function ListMemberTopSale(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal memberID As Integer, ByVal shopID As Integer, ByVal numberOfTopSale As Integer, ByRef topSaleList As List(Of Data_MemberTopSale), ByRef resultText As String) As Boolean
        Dim totalAmount As Decimal
        Dim dtTable As DataTable
        Dim i As Integer
        Try
            dtTable = MemberHistorySQL.GetMemberFavoriteProduct(dbUtil, conn, memberID, shopID, numberOfTopSale)
            topSaleList = New List(Of Data_MemberTopSale)
            For i = 0 To dtTable.Rows.Count - 1
                If Not IsDBNull(dtTable.Rows(i)("ProductAmount")) Then
                    totalAmount = CDec(dtTable.Rows(i)("ProductAmount"))
                Else
                    totalAmount = 0
                End If
                topSaleList.Add(Data_MemberTopSale.NewMemberTopSale(CStr(dtTable.Rows(i)("ProductCode")), CStr(dtTable.Rows(i)("ProductName")), totalAmount))
            Next i
        Catch ex As Exception
            resultText = ex.ToString()
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Lists the member's past visits with sale date, paid time, price and shop name. Only ShopName
    ''' is null-guarded; a null SaleDate, PaidTime or SalePrice fails its conversion and the call
    ''' returns False.
    ''' </summary>
    Public Shared Function ListMemberPurchaseHistory(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal memberID As Integer, ByVal shopID As Integer, ByRef saleHistoryList As List(Of Data_MemberPurchaseHistory), ByRef resultText As String) As Boolean
        Dim dtTable As DataTable
        Dim i As Integer
        Dim shopName As String
        Try
            dtTable = MemberHistorySQL.GetMemberRestaurantPurchaseHistory(dbUtil, conn, memberID, shopID)
            saleHistoryList = New List(Of Data_MemberPurchaseHistory)
            For i = 0 To dtTable.Rows.Count - 1
                If Not IsDBNull(dtTable.Rows(i)("ShopName")) Then
                    shopName = CStr(dtTable.Rows(i)("ShopName"))
                Else
                    shopName = ""
                End If
                saleHistoryList.Add(Data_MemberPurchaseHistory.NewMemberPurchaseHistory(CDate(dtTable.Rows(i)("SaleDate")), CDate(dtTable.Rows(i)("PaidTime")), CDec(dtTable.Rows(i)("SalePrice")), shopName))
            Next i
        Catch ex As Exception
            resultText = ex.ToString()
            Return False
        End Try

        resultText = ""
        Return True
    End Function
End Class

''' <summary>
''' One purchase-history row: dUseDate comes from SaleDate, dUseDateTime from the PaidTime column
''' and fTotalPrice from SalePrice.
''' </summary>
Public Class Data_MemberPurchaseHistory
    Public dUseDate As Date
    Public dUseDateTime As Date
    Public fTotalPrice As Decimal
    Public szUseShopName As String

    Public Shared Function NewMemberPurchaseHistory(ByVal useDate As Date, ByVal useDateTime As Date, ByVal totalPrice As Decimal, ByVal useShopName As String) As Data_MemberPurchaseHistory
        Dim histDetail As New Data_MemberPurchaseHistory()

        histDetail.dUseDate = useDate
        histDetail.dUseDateTime = useDateTime
        histDetail.fTotalPrice = totalPrice
        histDetail.szUseShopName = useShopName
        Return histDetail
    End Function
End Class

Public Class Data_MemberPromotion
    Public szPromotionName As String
    Public szPromotionDescription As String

    Public Shared Function NewMemberPromotion(ByVal promoName As String, ByVal promoDescription As String) As Data_MemberPromotion
        Dim promoDetail As New Data_MemberPromotion

        promoDetail.szPromotionName = promoName
        promoDetail.szPromotionDescription = promoDescription
        Return promoDetail
    End Function
End Class

''' <summary>
''' One display line; szUDDData holds text already formatted for its UDD type.
''' </summary>
Public Class Data_MemberDisplayUDDData
    Public szUDDName As String
    Public szUDDData As String

    Public Shared Function NewMemberUDDData(ByVal uddName As String, ByVal uddData As String) As Data_MemberDisplayUDDData
        Dim uddDataDetail As New Data_MemberDisplayUDDData()

        uddDataDetail.szUDDName = uddName
        uddDataDetail.szUDDData = uddData
        Return uddDataDetail
    End Function
End Class

Public Class Data_MemberTopSale
    Public szProductCode As String
    Public szProductName As String
    Public fTotalAmount As Decimal

    Public Shared Function NewMemberTopSale(ByVal productCode As String, ByVal productName As String, ByVal totalAmount As Decimal) As Data_MemberTopSale
        Dim topSaleDetail As New Data_MemberTopSale()

        topSaleDetail.szProductCode = productCode
        topSaleDetail.szProductName = productName
        topSaleDetail.fTotalAmount = totalAmount
        Return topSaleDetail
    End Function
End Class

Friend Class MemberHistorySQL
    Public Shared Function ListMemberDiscountPromotion(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer, ByVal saleDate As Date) As DataTable
        Dim sSQL As String
        Dim searchDate As String
        ' The formatted date is concatenated straight after the comparison operators with no
        ' quotes added, so the helper's output must already be a complete SQL date literal.
        searchDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
        ' Members is joined to PromotionLink through MemberGroupID, so promotions come from the
        ' member's group. A null PriceToDate counts as open-ended.
        sSQL = "SELECT ppg.* FROM PromotionPriceGroup ppg, PromotionLink pl, Members m " & _
               "Where  PriceFromDate <= " & searchDate & " AND  (PriceToDate >= " & searchDate & " OR PRiceToDate Is Null ) " & _
               "AND  ppg.Activated = 1 AND ppg.Deleted = 0 AND GolfPromo = 0 AND ppg.TypeID = 1 AND  pl.LinkID = m.MemberGroupID " & _
               "AND m.MemberID = " & memberID & " AND ppg.PriceGroupID = pl.PriceGroupID  Order by PriceGroupID "

        Return dbUtil.List(sSQL, objCnn)
    End Function


    Public Shared Function GetMemberUDDFullDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer) As DataTable
        Dim sSQL As String
        Dim displayAtFrontColumn As DataTable
        Dim displayAtFrontFilter As String

        ' DESCRIBE with a column name yields one row if the column exists and none otherwise. The
        ' DisplayAtFront filter is therefore added only on databases that have that column.
        displayAtFrontColumn = dbUtil.List("Describe UserDefineData DisplayAtFront ", objCnn)
        If displayAtFrontColumn.Rows.Count = 0 Then
            displayAtFrontFilter = ""
        Else
            displayAtFrontFilter = " AND udd.DisplayAtFront = 1 "
        End If

        ' The LEFT join keeps value rows whose OptionID matches no option, with OptionName null.
        ' The ORDER BY keeps each UDDID's rows together, which ListMemberUDDData depends on.
        sSQL = "Select udd.UDDName, udv.*, udo.OptionName, udg.UDDGName, udd.UDDGID, udd.UDDTypeID" & _
               " From UserDefineData udd INNER JOIN UserDefineValue udv ON udv.UDDID = udd.UDDID " & _
               " INNER JOIN UserDefineDataGroup udg ON udg.UDDGID = udd.UDDGID " & _
               " LEFT OUTER JOIN UserDefineOption udo ON  udv.UDDID = udo.UDDID AND udv.OptionID = udo.OptionID" & _
               " Where udd.Deleted = 0 AND udv.MemberOrStaff = 1 AND  udv.MemberStaffID = " & memberID & _
               " AND udg.Deleted = 0 AND udd.UDDPropID = 1 " & _
               displayAtFrontFilter & _
               " Order By udg.UDDGOrder, udd.UDDID, udv.OptionID "

        Return dbUtil.List(sSQL, objCnn)
    End Function

    Public Shared Function GetMemberFavoriteProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer, ByVal shopID As Integer, ByVal noRecord As Integer) As DataTable
        Dim bResult As Boolean
        Dim retDataTable As New DataTable()
        Dim sSQL As String

        ' The function first reads the precomputed MemberTopSaleProduct summary; LIMIT 0,n returns
        ' the first n rows by amount.
        sSQL = "Select Distinct mt.SaleAmount as ProductAmount, p.ProductCode, p.ProductName " & _
               " From MemberTopSaleProduct mt, Products p Where mt.MemberID = " & memberID & " AND p.ProductCode = mt.ProductCode" & _
               " Order by ProductAmount DESC Limit 0," & noRecord

        ' Any error from the summary query is swallowed and treated like an empty result, so the
        ' raw-order query below runs instead.
        Try
            retDataTable = dbUtil.List(sSQL, objCnn)
            If retDataTable.Rows.Count = 0 Then
                bResult = False
                Exit Try
            End If
            'getting from summary - no need to continue
            bResult = True
        Catch ex As Exception
            bResult = False
        End Try

        'if summary table missing data
        sSQL = "Select od.ProductID, Sum(od.Amount) as ProductAmount, Max(p.ProductName) as ProductName, " &
               " Max(p.ProductCode) as ProductCode, Max(SaleDate) as SaleDate" &
               " From OrderTransaction ot, OrderDetail od, Products p, ProductDept pd, ProductGroup pg" &
               " Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND od.ProductId = p.ProductID AND " &
               " p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND " &
               " ot.ShopID = " & shopID &
               " AND p.ProductSet IN (0,1) AND ot.TransactionStatusID = 2 AND " &
               " od.OrderStatusID  IN (1,5) AND ot.MemberDiscountID = " & memberID &
               " Group by od.ProductID Order by ProductAmount DESC, SaleDate Limit 0," & noRecord

        ' The fallback sums OrderDetail amounts for this member in this shop. It counts only
        ' transactions with status 2 and detail rows with status 1 or 5, and breaks ties by
        ' SaleDate. Its errors are not caught here, so they reach the caller's Catch.
        If bResult = False Then
            retDataTable = dbUtil.List(sSQL, objCnn)
        End If

        ' When the summary had rows, the fallback text is built but never run, and the summary
        ' table is returned.
        Return retDataTable
    End Function

    ''' <summary>
    ''' Follows the same summary-then-fallback shape as GetMemberFavoriteProduct. The summary query
    ''' returns all of the member's rows, newest first; the fallback returns at most 10 transactions
    ''' for the given shop.
    ''' </summary>
    Public Shared Function GetMemberRestaurantPurchaseHistory(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer, ByVal shopID As Integer) As DataTable
        Dim retDataTable As New DataTable()
        Dim sSQL As String
        Dim bResult As Boolean = False

        ' VisitTime is aliased to PaidTime, so both queries expose the column names that
        ' ListMemberPurchaseHistory reads.
        sSQL = " Select SaleDate, ShopName, VisitTime as PaidTime, SalePrice  " &
                "From MemberSaleHistory msh  " &
                "Where msh.MemberID = " & memberID &
                " Order By SaleDate DESC, VisitTime DESC "
        Try
            retDataTable = dbUtil.List(sSQL, objCnn)
            If retDataTable.Rows.Count = 0 Then
                bResult = False
                Exit Try
            End If
            'getting from summary - no need to continue
            bResult = True
        Catch ex As Exception
            bResult = False
        End Try


        If bResult = False Then
            ' Each transaction's price is the sum of its OrderDiscountDetail SalePrice values. The
            ' shop name comes from the ProductLevel row whose ProductLevelID equals the ShopID.
            sSQL = "Select ot.TransactionID, ot.ComputerID, ot.SaleDate, ot.PaidTime, " &
                   " Sum(odd.SalePrice) as SalePrice, pl.ProductLevelName as ShopName" &
                    " From OrderTransaction ot, OrderDetail od, OrderDiscountDetail odd, ProductLevel pl" &
                    " Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " &
                    " od.TransactionID = odd.TransactionID AND od.ComputerID = odd.ComputerID AND od.OrderDetailID = odd.OrderDetailID AND " &
                    " ot.ShopID = " & shopID & " AND ot.TransactionStatusID = 2 AND od.OrderStatusID  IN (1,5) AND " &
                    " ot.MemberDiscountID = " & memberID &
                    " AND ot.ShopID = pl.ProductLevelID Group by ot.TransactionID, ot.ComputerID, ot.SaleDate, ot.PaidTime, pl.ProductLevelName" &
                    " Order by ot.SaleDate DESC, ot.PaidTime DESC Limit 0,10 "

            retDataTable = dbUtil.List(sSQL, objCnn)
        End If


        Return retDataTable
    End Function
End Class
