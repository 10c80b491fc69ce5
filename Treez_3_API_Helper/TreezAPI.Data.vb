Partial Public Class TreezAPI

#Region "Resources of the web service"
    ''' <summary>Resource names under {domain}/treez/ for the store and its inventory and cash.</summary>
    Public Class StoreAPI
        Public Const StorePath As String = "store"
        Public Const InventoryAdjustmentsPath As String = "inventoryadjustments"
        Public Const AdjustmentReasonsPath As String = "adjustmentreasons"
        Public Const CashMovementNamesPath As String = "cashmovementnames"
        Public Const CashMovementsPath As String = "cashmovements"

        ''' <summary>Resource names of the sales and purchasing transactions.</summary>
        Public Class Transactions
            Public Const TicketsPath As String = "tickets"
            Public Const TaxesPath As String = "taxes"
            Public Const TaxTypesPath As String = "taxtypes"
            Public Const InvoicesPath As String = "invoices"
            Public Const VendorCreditsPath As String = "vendorcredits"
        End Class

        ''' <summary>Resource names of the payments.</summary>
        Public Class Payments
            Public Const PaymentsPath As String = "payments"
            Public Const PaymentTypesPath As String = "paymenttypes"
        End Class
    End Class
#End Region

#Region "Data classes"
    ' Every value a caller reads with .Value starts at 0 and every String at "", so a field the service leaves out
    ' never reads as Nothing.

    ''' <summary>One summary row of a business day: one customer type × one product type.</summary>
    Public Class Ticket
        Public Property TxnDate As Date?
        ''' <summary>"Adult Use", "Medical Use", "Medical 3rd Party", or "" when not broken out.</summary>
        Public Property CustomerType As String = ""
        Public Property ProductType As String = ""
        ''' <summary>Net sales (after discount); returns included when they are not shown separately.</summary>
        Public Property TxnSales As Decimal? = 0D
        ''' <summary>Discount given on the sales (positive).</summary>
        Public Property TxnDiscount As Decimal? = 0D
        ''' <summary>Net amount returned (negative); 0 when returns are netted into TxnSales.</summary>
        Public Property TxnReturns As Decimal? = 0D
        ''' <summary>Discount given back on the returned lines (negative).</summary>
        Public Property TxnDiscountReturns As Decimal? = 0D
        ''' <summary>Non-inventory fees charged (e.g. exit bags).</summary>
        Public Property TxnNonInvFeesAmt As Decimal? = 0D
        Public Property Excise_Tax_Amount As Decimal? = 0D
        Public Property AL_Cost As Decimal? = 0D
        Public Property AL_CostArmsLength As Decimal? = 0D
        Public Property Cost As Decimal? = 0D
        Public Property CostArmsLength As Decimal? = 0D
    End Class

    ''' <summary>The payments of one type within one deposit break of a business day.</summary>
    Public Class PayTypePayment
        Public Property PaymentType As String = ""
        ''' <summary>1 = paid at or before the deposit cutoff, 2 = after it.</summary>
        Public Property DepositBreak As Integer? = 1
        Public Property GrossReceiptsPaid As Decimal? = 0D
        Public Property PaymentFeeAmount As Decimal? = 0D
        Public Property ProcessorFeeAmount As Decimal? = 0D
        Public Property ProcessorTipAmount As Decimal? = 0D
        Public Property PaymentTypeCount As Integer? = 0
    End Class

    ''' <summary>A tax; Tax_Charged is the total charged on the day asked for (0 for a tax-type list).</summary>
    Public Class Tax
        Public Property Area_Tax_Name As String = ""
        ''' <summary>"Sales" or "Excise".</summary>
        Public Property Area_Tax_Type As String = ""
        Public Property Area_Tax_Rate As Decimal? = 0D
        Public Property Tax_Charged As Decimal? = 0D
    End Class

    ''' <summary>One item line of a received purchase order (bill) or of a return to a vendor (vendor credit).</summary>
    Public Class Invoice
        Public Property Vendor As String = ""
        Public Property TreezPO As String = ""
        ''' <summary>The vendor's invoice or credit number (Treez external ID); "" when none was entered.</summary>
        Public Property VendorInvoice As String = ""
        ''' <summary>The product type of the line.</summary>
        Public Property ItemName As String = ""
        Public Property TreezItemID As String = ""
        ''' <summary>Line cost without excise; -1 when Treez is missing the amount.</summary>
        Public Property LineAmount As Decimal
        Public Property LineExciseTaxAmount As Decimal
        Public Property ManualCredit As Decimal
        Public Property RevertCredit As Decimal
    End Class

    ''' <summary>One inventory adjustment; TotalCost positive raises the stock, negative lowers it.</summary>
    Public Class InventoryAdjustment
        Public Property [Date] As Date?
        ''' <summary>The adjustment reason.</summary>
        Public Property Type As String = ""
        ''' <summary>May be empty when Treez has no product type for the item.</summary>
        Public Property Product_Type As String = ""
        Public Property TotalCost As Decimal
        Public Property PreExciseCost As Decimal
    End Class

    ''' <summary>A payment (declared by the program, not filled by any call).</summary>
    Public Class Payment
    End Class

    ''' <summary>One movement of cash between two from/to names (registers, safe, deposits...).</summary>
    Public Class CashMovement
        Public Property FromAccount As String = ""
        Public Property ToAccount As String = ""
        Public Property Amount As Decimal
    End Class
#End Region

End Class
