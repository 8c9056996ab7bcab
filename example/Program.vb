' Prints a member's promotions, UDD values, top sales and purchase history.
' Arguments: connection string, member ID, shop ID, number of top sales.
Module Program
    Sub Main(ByVal args() As String)
        ' Member and shop are parsed before connecting. A missing argument, or one CInt can't
        ' convert, throws here. The top-sale count in args(3) is parsed only at the third listing,
        ' after the first two have printed.
        Dim memberID As Integer = CInt(args(1))
        Dim shopID As Integer = CInt(args(2))
        ' One message buffer serves all four calls. Each call that returns False leaves its error
        ' here, and the Else branch prints it in place of that section's rows.
        Dim resultText As String = ""
        Dim dbUtil As New CDBUtil()
        Dim promotions As List(Of Data_MemberPromotion) = Nothing
        Dim uddData As List(Of Data_MemberDisplayUDDData) = Nothing
        Dim topSales As List(Of Data_MemberTopSale) = Nothing
        Dim purchases As List(Of Data_MemberPurchaseHistory) = Nothing

        Using conn As New MySqlConnection(args(0))
            conn.Open()
            Console.WriteLine("Promotions:")
            ' A failed listing replaces only its own section's rows, so later sections still run.
            ' Date.Today is the day on which the promotions must be in force.
            If History.ListMemberPromotion(dbUtil, conn, memberID, Date.Today, promotions, resultText) Then
                promotions.ForEach(Sub(p) Console.WriteLine("  " & p.szPromotionName & ": " & p.szPromotionDescription))
            Else
                Console.WriteLine(resultText)
            End If
            Console.WriteLine("UDD data:")
            If History.ListMemberUDDData(dbUtil, conn, memberID, uddData, resultText) Then
                uddData.ForEach(Sub(u) Console.WriteLine("  " & u.szUDDName & ": " & u.szUDDData))
            Else
                Console.WriteLine(resultText)
            End If
            Console.WriteLine("Top sales:")
            If History.ListMemberTopSale(dbUtil, conn, memberID, shopID, CInt(args(3)), topSales, resultText) Then
                topSales.ForEach(Sub(t) Console.WriteLine("  " & t.szProductCode & " " & t.szProductName & " " & t.fTotalAmount))
            Else
                Console.WriteLine(resultText)
            End If
            Console.WriteLine("Purchase history:")
            If History.ListMemberPurchaseHistory(dbUtil, conn, memberID, shopID, purchases, resultText) Then
                purchases.ForEach(Sub(h) Console.WriteLine("  " & h.dUseDate.ToShortDateString() & " " & h.dUseDateTime.ToShortTimeString() & " " & h.fTotalPrice & " " & h.szUseShopName))
            Else
                Console.WriteLine(resultText)
            End If
        End Using
    End Sub
End Module
