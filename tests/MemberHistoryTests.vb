' Each test starts from a fresh database made from src/schema.sql on the MariaDB server that
' tests/run.sh starts, and calls the module as a caller does.
Public Class MemberHistoryTests
    Implements IDisposable

    Private ReadOnly conn As MySqlConnection
    Private ReadOnly dbUtil As New CDBUtil()
    ''' <summary>
    ''' Receives the module's error text and is handed to Assert.True as its message, so a listing
    ''' that returns False shows why the test failed.
    ''' </summary>
    Private resultText As String

    Public Sub New()
        ' POS_TEST_DB overrides the default connection string, and the database it names is the
        ' one dropped and recreated below.
        conn = New MySqlConnection(If(Environment.GetEnvironmentVariable("POS_TEST_DB"), "Server=127.0.0.1;Database=pos_test;User ID=pos;Password=pos"))
        conn.Open()
        Dim db As String = conn.Database
        ' One batch drops and recreates the connection's database, then switches to it with USE,
        ' since dropping it leaves the session with none selected. It then runs schema.sql from
        ' beside the test binaries.
        Exec("DROP DATABASE " & db & "; CREATE DATABASE " & db & "; USE " & db & "; " & File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        conn.Close()
    End Sub

    Private Sub Exec(ByVal sql As String, ParamArray values() As Object)
        Using cmd As New MySqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Insert(ByVal table As String, ParamArray values() As Object)
        ' With no column list, VALUES (@p0,...) fills columns in table order, so each call must
        ' give one value per column, in schema order.
        Exec("INSERT INTO " & table & " VALUES (" & String.Join(",", Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)) & ")", values)
    End Sub

    <Fact>
    Public Sub ListMemberPromotion_GivesTheMembersCurrentPromotions()
        Insert("Members", 7, 3)
        ' ID, name, description, from, to, activated, deleted, golf, type; only 1 and 3 are in force.
        Dim promotions = {
            New Object() {3, "Happy hour", Nothing, #12/1/2026#, Nothing, 1, 0, 0, 1},
            New Object() {1, "Lunch", "10% off", #1/1/2026#, #12/31/2026#, 1, 0, 0, 1},
            New Object() {2, "Expired", "", #1/1/2026#, #6/1/2026#, 1, 0, 0, 1},
            New Object() {4, "Inactive", "", #1/1/2026#, Nothing, 0, 0, 0, 1},
            New Object() {5, "Deleted", "", #1/1/2026#, Nothing, 1, 1, 0, 1},
            New Object() {6, "Golf", "", #1/1/2026#, Nothing, 1, 0, 1, 1},
            New Object() {7, "Other type", "", #1/1/2026#, Nothing, 1, 0, 0, 2},
            New Object() {8, "Future", "", #1/1/2027#, Nothing, 1, 0, 0, 1},
            New Object() {9, "Other group", "", #1/1/2026#, Nothing, 1, 0, 0, 1}}
        For Each promotion In promotions
            Insert("PromotionPriceGroup", promotion)
            Insert("PromotionLink", If(promotion(0) = 9, 4, 3), promotion(0))
        Next

        Dim list As List(Of Data_MemberPromotion) = Nothing
        ' The query date falls inside Lunch's range and after Happy hour's open-ended start, but
        ' after Expired's end and before Future's start. IDs 4 to 7 drop out on their activated,
        ' deleted, golf and type values.
        Assert.True(History.ListMemberPromotion(dbUtil, conn, 7, #12/16/2026#, list, resultText), resultText)
        ' Lunch comes back before Happy hour, the reverse of insertion order, and Happy hour's
        ' null description arrives as an empty string.
        Assert.Equal({"Lunch:10% off", "Happy hour:"}, list.Select(Function(p) p.szPromotionName & ":" & p.szPromotionDescription))
    End Sub

    Private Sub InsertUDDFields()
        ' Group ID 1 carries order 2 and group ID 2 carries order 1, so the expected list starts
        ' with group 2's Birthday and Wedding.
        Insert("UserDefineDataGroup", 1, "Second", 2, 0)
        Insert("UserDefineDataGroup", 2, "First", 1, 0)
        ' ID, group, name, type, property, deleted, display at front.
        Insert("UserDefineData", 1, 1, "Nick", 1, 1, 0, 1)
        ' The expected text shows type 1 as plain text, 2 as a number, 3 as several options joined
        ' with commas, 4 as one option and 5 as a date.
        Insert("UserDefineData", 2, 1, "Spend", 2, 1, 0, 1)
        Insert("UserDefineData", 3, 1, "Colours", 3, 1, 0, 1)
        Insert("UserDefineData", 4, 1, "Size", 4, 1, 0, 1)
        Insert("UserDefineData", 5, 2, "Birthday", 5, 1, 0, 1)
        Insert("UserDefineData", 6, 2, "Wedding", 5, 1, 0, 1)
        Insert("UserDefineData", 7, 2, "Secret", 1, 1, 0, 0)
        Insert("UserDefineOption", 3, 1, "Red")
        Insert("UserDefineOption", 3, 2, "Blue")
        Insert("UserDefineOption", 3, 3, "Green")
        Insert("UserDefineOption", 4, 1, "M")
        Insert("UserDefineOption", 4, 2, "L")
        ' UDD, option, member or staff, member, text, value, date.
        Insert("UserDefineValue", 1, 0, 1, 7, "Bob", Nothing, Nothing)
        Insert("UserDefineValue", 2, 0, 1, 7, Nothing, 1234.5, Nothing)
        ' Colours holds options 2 then 1 but is shown as Red, Blue, in option order.
        Insert("UserDefineValue", 3, 2, 1, 7, Nothing, Nothing, Nothing)
        Insert("UserDefineValue", 3, 1, 1, 7, Nothing, Nothing, Nothing)
        Insert("UserDefineValue", 4, 2, 1, 7, Nothing, Nothing, Nothing)
        Insert("UserDefineValue", 5, 0, 1, 7, Nothing, Nothing, #2/29/2000#)
        ' Wedding is a date field with no date stored, which is shown as a dash.
        Insert("UserDefineValue", 6, 0, 1, 7, Nothing, Nothing, Nothing)
        Insert("UserDefineValue", 7, 0, 1, 7, "hidden", Nothing, Nothing)
    End Sub

    Private Function UDDEntries(ByVal memberID As Integer) As String()
        Dim list As List(Of Data_MemberDisplayUDDData) = Nothing
        Assert.True(History.ListMemberUDDData(dbUtil, conn, memberID, list, resultText), resultText)
        Return list.Select(Function(u) u.szUDDName & "=" & u.szUDDData).ToArray()
    End Function

    <Fact>
    Public Sub ListMemberUDDData_GivesOneEntryPerShownFieldInGroupOrder()
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        InsertUDDFields()
        Assert.Equal({"Birthday=Tuesday, 29 February 2000", "Wedding=-", "Nick=Bob", "Spend=1,234.5", "Colours=Red, Blue", "Size=L"}, UDDEntries(7))
    End Sub

    <Fact>
    Public Sub ListMemberUDDData_NoValuesGiveAnEmptyList_AndWithoutDisplayAtFrontEveryFieldShows()
        InsertUDDFields()
        Assert.Empty(UDDEntries(8))
        ' Without that column the module still succeeds and shows every field, Secret included,
        ' though its display at front is 0.
        Exec("ALTER TABLE UserDefineData DROP COLUMN DisplayAtFront")
        Assert.Contains("Secret=hidden", UDDEntries(7))
    End Sub

    Private Sub InsertProducts()
        ' ID, code, name, department, product set.
        Insert("Products", 1, "A", "Apple", 1, 0)
        Insert("Products", 2, "B", "Bread", 1, 1)
        Insert("Products", 3, "C", "Cake", 1, 0)
    End Sub

    Private Function TopSales(ByVal count As Integer) As String()
        Dim list As List(Of Data_MemberTopSale) = Nothing
        Assert.True(History.ListMemberTopSale(dbUtil, conn, 7, 1, count, list, resultText), resultText)
        Return list.Select(Function(t) t.szProductCode & " " & t.szProductName & " " & t.fTotalAmount.ToString("0.##", CultureInfo.InvariantCulture)).ToArray()
    End Function

    <Fact>
    Public Sub ListMemberTopSale_GivesTheSummaryLargestFirst()
        InsertProducts()
        Insert("MemberTopSaleProduct", 7, "A", 5)
        Insert("MemberTopSaleProduct", 7, "B", 20)
        Insert("MemberTopSaleProduct", 7, "C", 10)
        ' The summary's amounts come back largest first and are cut at the count of 2, so A with 5
        ' is dropped.
        Assert.Equal({"B Bread 20", "C Cake 10"}, TopSales(2))
    End Sub

    <Fact>
    Public Sub ListMemberTopSale_WithoutSummary_SumsThePaidLinesAtTheShop_AndANullSummaryAmountIsZero()
        InsertProducts()
        Insert("ProductDept", 1, 1)
        Insert("ProductGroup", 1)
        ' Transaction, computer, shop, status, member, sale date, paid time: 1 is the only paid one at shop 1.
        Insert("OrderTransaction", 1, 1, 1, 2, 7, #12/1/2026#, #12/1/2026 12:00:00 PM#)
        Insert("OrderTransaction", 2, 1, 1, 1, 7, #12/2/2026#, #12/2/2026 12:00:00 PM#)
        Insert("OrderTransaction", 3, 1, 2, 2, 7, #12/3/2026#, #12/3/2026 12:00:00 PM#)
        ' Detail, transaction, computer, product, amount, order status.
        Insert("OrderDetail", 1, 1, 1, 1, 2, 1)
        ' Worked totals: Apple is 2 + 3 = 5, so lines with order status 1 and 5 both count. Bread
        ' is 4, because its status 3 line of 50 is left out. Cake's null amount makes 0.
        Insert("OrderDetail", 2, 1, 1, 1, 3, 5)
        Insert("OrderDetail", 3, 1, 1, 2, 4, 1)
        Insert("OrderDetail", 4, 1, 1, 2, 50, 3)
        Insert("OrderDetail", 5, 1, 1, 3, Nothing, 1)
        ' These lines, 10 on unpaid transaction 2 and 100 on transaction 3 at shop 2, must not
        ' reach any total.
        Insert("OrderDetail", 1, 2, 1, 2, 10, 1)
        Insert("OrderDetail", 1, 3, 1, 3, 100, 1)
        Assert.Equal({"A Apple 5", "B Bread 4", "C Cake 0"}, TopSales(5))

        ' Once the member has any summary row, the summary alone is used. A and B from the orders
        ' vanish, and the null amount reads as 0.
        Insert("MemberTopSaleProduct", 7, "C", Nothing)
        Assert.Equal({"C Cake 0"}, TopSales(5))
    End Sub

    Private Function PurchaseHistory() As List(Of Data_MemberPurchaseHistory)
        Dim list As List(Of Data_MemberPurchaseHistory) = Nothing
        Assert.True(History.ListMemberPurchaseHistory(dbUtil, conn, 7, 1, list, resultText), resultText)
        Return list
    End Function

    <Fact>
    Public Sub ListMemberPurchaseHistory_GivesTheSummaryNewestFirst()
        Insert("MemberSaleHistory", 7, #12/1/2026#, #12/1/2026 12:30:00 PM#, 15.5, "Central")
        Insert("MemberSaleHistory", 7, #12/10/2026#, #12/10/2026 7:00:00 PM#, 30, "North")
        Insert("MemberSaleHistory", 8, #12/11/2026#, #12/11/2026 7:00:00 PM#, 99, "North")
        Dim list = PurchaseHistory()
        Assert.Equal({"2026-12-10 2026-12-10 19:00 30 North", "2026-12-01 2026-12-01 12:30 15.5 Central"},
                     list.Select(Function(h) h.dUseDate.ToString("yyyy-MM-dd ") & h.dUseDateTime.ToString("yyyy-MM-dd HH:mm ") & h.fTotalPrice.ToString("0.##", CultureInfo.InvariantCulture) & " " & h.szUseShopName))
    End Sub

    <Fact>
    Public Sub ListMemberPurchaseHistory_WithoutSummary_GivesTheTenNewestPaidTransactionsAtTheShop()
        Insert("ProductLevel", 1, "Central")
        Insert("ProductLevel", 2, "North")
        ' Days 1 to 11 are paid at shop 1; day 20 is unpaid and day 21 is at shop 2.
        For Each t In {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 20, 21}
            ' Transaction t is at shop 2 only for day 21 and has the unpaid status 1 only for day
            ' 20.
            Insert("OrderTransaction", t, 1, If(t = 21, 2, 1), If(t = 20, 1, 2), 7, New Date(2026, 12, t), New Date(2026, 12, t, 18, 0, 0))
            Insert("OrderDetail", 1, t, 1, 1, 1, 1)
            Insert("OrderDetail", 2, t, 1, 1, 1, 5)
            ' Discount amounts are t and 0.5, so day 11 totals 11.5. The order-detail amounts of 1
            ' play no part in the expected total.
            Insert("OrderDiscountDetail", 1, t, 1, t)
            Insert("OrderDiscountDetail", 2, t, 1, 0.5)
        Next
        Dim list = PurchaseHistory()
        ' Eleven paid days qualify, and the ten newest, days 11 down to 2, are returned. Day 1
        ' falls past the limit.
        Assert.Equal(Enumerable.Range(2, 10).Reverse().Select(Function(t) New Date(2026, 12, t)), list.Select(Function(h) h.dUseDate))
        Assert.Equal(New Date(2026, 12, 11, 18, 0, 0), list(0).dUseDateTime)
        Assert.Equal(11.5D, list(0).fTotalPrice)
        Assert.Equal("Central", list(0).szUseShopName)
    End Sub

    <Fact>
    Public Sub ListMemberPurchaseHistory_NullSaleDate_ReturnsFalseWithTheError()
        ' A null sale date can't convert to Date. The module reports that as False with the
        ' exception's type name in the message, rather than throwing.
        Insert("MemberSaleHistory", 7, Nothing, #12/1/2026 12:30:00 PM#, 15.5, "Central")
        Dim list As List(Of Data_MemberPurchaseHistory) = Nothing
        Assert.False(History.ListMemberPurchaseHistory(dbUtil, conn, 7, 1, list, resultText))
        Assert.Contains("InvalidCastException", resultText)
    End Sub
End Class
