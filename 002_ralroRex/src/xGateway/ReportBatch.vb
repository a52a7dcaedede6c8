' Models a batch report response as a flat set of string properties and provides helpers that work
' on a solvodexDictionary keyed by those property names. The nested R class turns each property
' into its name string by reading an expression tree, so the mapping and totalling code refers to
' keys through compiled members rather than typed text, except for the EWic keys.
' ReportBatchResponseMapping pairs x-prefixed field names with those property names.
' AddBatchTotals reads per-brand sale and credit figures from a dictionary keyed by the same
' names, then writes derived per-brand and overall totals back into it. The imported namespace
' supplies the Expression and MemberExpression types that R relies on.
Imports System.Linq.Expressions

Namespace xGateway
''' <summary>
''' ReportBatch holds no members of its own here; all behaviour lives in the nested Response type
''' and its helpers.
''' </summary>
Public Class ReportBatch


    ''' <summary>
    ''' Every property is a String, counts and amounts included, so arithmetic happens through
    ''' conversion helpers as in AddBatchTotals. The property names double as dictionary keys
    ''' through R, so renaming a property changes the key string seen by every caller of R and of
    ''' ReportBatchResponseMapping.
    ''' </summary>
    Public Class Response

#Region " Properties "

        ''' <summary>
        ''' Merchant_Info has no matching R field and no entry in ReportBatchResponseMapping, so
        ''' neither helper ever fills or reads it.
        ''' </summary>
        Public Property Merchant_Info As String
        Public Property Batch As String
        ''' <summary>
        ''' Date and time are kept as separate raw strings; nothing in this class parses or
        ''' validates them.
        ''' </summary>
        Public Property Batch_Date As String
        Public Property Batch_Time As String
        ''' <summary>
        ''' Total_Count, Total_Amount and the plain Sale_* and Credit_* properties below are both
        ''' targets of the gateway mapping and keys that AddBatchTotals writes through AddOrUpdate.
        ''' A dictionary that has gone through both may therefore hold computed values under these
        ''' names rather than the gateway's.
        ''' </summary>
        Public Property Total_Count As String
        Public Property Total_Amount As String
        Public Property Sale_Count As String
        Public Property Sale_Amount As String
        Public Property Credit_Count As String
        Public Property Credit_Amount As String
        Public Property Debit_Count As String
        Public Property Debit_Amount As String
        ''' <summary>
        ''' Combined and per-family aggregates like these are only carried over from gateway fields;
        ''' AddBatchTotals does not compute any of them.
        ''' </summary>
        Public Property Visa_MC_Disc_Count As String
        Public Property Visa_MC_Disc_Amount As String
        Public Property Credit_Card_Count As String
        Public Property Credit_Card_Amount As String
        Public Property EMV_Pin_Count As String
        Public Property EBT_Count As String
        Public Property EBT_Amount As String
        Public Property Amex_Count As String
        Public Property Amex_Amount As String
        Public Property EMV_Pin_Amount As String
        ''' <summary>
        ''' The Visa, MC, Discover and Amex sale and credit pairs are the only per-brand inputs that
        ''' AddBatchTotals reads.
        ''' </summary>
        Public Property Visa_Sale_Count As String
        Public Property Visa_Sale_Amount As String
        Public Property Visa_Credit_Count As String
        Public Property Visa_Credit_Amount As String
        ''' <summary>
        ''' This property is spelled with Ds, and that spelling is what the R.Visa_DS_* fields
        ''' return as their value, because R reads the name from the property rather than from its
        ''' own field name.
        ''' </summary>
        Public Property Visa_Ds_Sale_Count As String
        Public Property Visa_Ds_Sale_Amount As String
        Public Property Visa_Ds_Credit_Count As String
        Public Property Visa_Ds_Credit_Amount As String
        Public Property MC_Sale_Count As String
        Public Property MC_Sale_Amount As String
        Public Property MC_Credit_Count As String
        Public Property MC_Credit_Amount As String
        Public Property Discover_Sale_Count As String
        Public Property Discover_Sale_Amount As String
        Public Property Discover_Credit_Count As String
        Public Property Discover_Credit_Amount As String
        Public Property Amex_Sale_Count As String
        Public Property Amex_Sale_Amount As String
        Public Property Amex_Credit_Count As String
        Public Property Amex_Credit_Amount As String
        Public Property EBT_Sale_Count As String
        Public Property EBT_Sale_Amount As String
        Public Property EBT_Credit_Count As String
        Public Property EBT_Credit_Amount As String
        ''' <summary>
        ''' R declares no EWic fields, so ReportBatchResponseMapping refers to these four properties
        ''' through literal strings that must be kept equal to these names by hand.
        ''' </summary>
        Public Property EWic_Sale_Count As String
        Public Property EWic_Sale_Amount As String
        Public Property EWic_Credit_Count As String
        Public Property EWic_Credit_Amount As String
        Public Property Debit_Sale_Count As String
        Public Property Debit_Sale_Amount As String
        Public Property Debit_Credit_Count As String
        Public Property Debit_Credit_Amount As String
        Public Property EMV_Pin_Sale_Count As String
        Public Property EMV_Pin_Sale_Amount As String
        Public Property EMV_Pin_Credit_Count As String
        Public Property EMV_Pin_Credit_Amount As String
        Public Property Diners_Sale_Count As String
        Public Property Diners_Sale_Amount As String
        Public Property Diners_Credit_Count As String
        Public Property Diners_Credit_Amount As String
        Public Property CB_Sale_Count As String
        Public Property CB_Sale_Amount As String
        Public Property CB_Credit_Count As String
        Public Property CB_Credit_Amount As String
        Public Property JCB_Sale_Count As String
        Public Property JCB_Sale_Amount As String
        Public Property JCB_Credit_Count As String
        Public Property JCB_Credit_Amount As String
        Public Property Gift_Sale_Count As String
        Public Property Gift_Sale_Amount As String
        Public Property Gift_Credit_Count As String
        Public Property Gift_Credit_Amount As String
        Public Property Other_Sale_Count As String
        Public Property Other_Sale_Amount As String
        Public Property Other_Credit_Count As String
        Public Property Other_Credit_Amount As String
        Public Property Check_Sale_Count As String
        Public Property Check_Sale_Amount As String
        Public Property Other2_Sale_Count As String
        Public Property Other2_Sale_Amount As String
        Public Property Other2_Credit_Count As String
        Public Property Other2_Credit_Amount As String

#End Region

#Region " Subclasses "

#Region " Mapping Utilities "

        ''' <summary>
        ''' AddBatchTotals changes the dictionary passed in and returns that same instance. Every
        ''' input value goes through NzInt or NzDec with 0 as the second argument. Results are
        ''' written back as strings: counts through Nz, amounts through FormatCurrency. Callers
        ''' therefore receive formatted text, not numbers. The steps must run in the order written,
        ''' because the later totals read keys that earlier lines have just written.
        ''' </summary>
        Public Shared Function AddBatchTotals(data As solvodexDictionary) As solvodexDictionary

            ' Per-brand total counts are net figures, sale count minus credit count. For example,
            ' Visa_Sale_Count 10 and Visa_Credit_Count 3 give Visa_Total_Count 7. These keys are
            ' written with Add rather than AddOrUpdate and have no matching Response property or R
            ' field.
            data.Add("Visa_Total_Count", Nz(NzInt(data(R.Visa_Sale_Count), 0) - NzInt(data(R.Visa_Credit_Count), 0), ""))
            data.Add("MC_Total_Count", Nz(NzInt(data(R.MC_Sale_Count), 0) - NzInt(data(R.MC_Credit_Count), 0), ""))
            data.Add("Amex_Total_Count", Nz(NzInt(data(R.Amex_Sale_Count), 0) - NzInt(data(R.Amex_Credit_Count), 0), ""))
            data.Add("Discover_Total_Count", Nz(NzInt(data(R.Discover_Sale_Count), 0) - NzInt(data(R.Discover_Credit_Count), 0), ""))

            ' Per-brand amounts follow the same net rule but pass through FormatCurrency, which
            ' formats with the current culture. For example, Visa sales of 120.00 and credits of
            ' 20.50 give 99.50, shown as $99.50 under en-US.
            data.Add("Visa_Total_Amount", FormatCurrency(NzDec(data(R.Visa_Sale_Amount), 0) - NzDec(data(R.Visa_Credit_Amount), 0)))
            data.Add("MC_Total_Amount", FormatCurrency(NzDec(data(R.MC_Sale_Amount), 0) - NzDec(data(R.MC_Credit_Amount), 0)))
            data.Add("Amex_Total_Amount", FormatCurrency(NzDec(data(R.Amex_Sale_Amount), 0) - NzDec(data(R.Amex_Credit_Amount), 0)))
            data.Add("Discover_Total_Amount", FormatCurrency(NzDec(data(R.Discover_Sale_Amount), 0) - NzDec(data(R.Discover_Credit_Amount), 0)))

            ' Overall sale and credit counts are built only from Visa, MC, Amex and Discover;
            ' Diners, Debit, EBT, EMV Pin and the other families are not part of these sums. They
            ' are written through AddOrUpdate with False as the last argument, to the same keys
            ' that the gateway mapping targets.
            data.AddOrUpdate("Sale_Count", Nz(NzInt(data(R.Visa_Sale_Count), 0) + NzInt(data(R.MC_Sale_Count), 0) + NzInt(data(R.Amex_Sale_Count), 0) + NzInt(data(R.Discover_Sale_Count), 0), ""), False)
            data.AddOrUpdate("Credit_Count", Nz(NzInt(data(R.Visa_Credit_Count), 0) + NzInt(data(R.MC_Credit_Count), 0) + NzInt(data(R.Amex_Credit_Count), 0) + NzInt(data(R.Discover_Credit_Count), 0), ""), False)
            ' Total_Count reads the Sale_Count and Credit_Count written on the two lines above, so
            ' it must stay after them. It adds the two counts, unlike the per-brand totals, which
            ' subtract. For example, 12 sales and 3 credits give 15.
            data.AddOrUpdate("Total_Count", Nz(NzInt(data(R.Sale_Count), 0) + NzInt(data(R.Credit_Count), 0), ""), False)

            ' Sale_Amount sums the same four brands' sale amounts. For example, Visa 100, MC 50,
            ' Amex 0 and Discover 25 give 175, stored as a currency-formatted string.
            ' Credit_Amount repeats this for credits.
            data.AddOrUpdate("Sale_Amount", FormatCurrency(NzDec(data(R.Visa_Sale_Amount), 0) + NzDec(data(R.MC_Sale_Amount), 0) + NzDec(data(R.Amex_Sale_Amount), 0) + NzDec(data(R.Discover_Sale_Amount), 0)), False)
            data.AddOrUpdate("Credit_Amount", FormatCurrency(NzDec(data(R.Visa_Credit_Amount), 0) + NzDec(data(R.MC_Credit_Amount), 0) + NzDec(data(R.Amex_Credit_Amount), 0) + NzDec(data(R.Discover_Credit_Amount), 0)), False)
            ' Total_Amount subtracts credits from sales, reading back the formatted strings stored
            ' on the two lines above. It therefore has to run after them, and its result rests on
            ' what NzDec yields for currency-formatted text. For example, 175 in sales and 40 in
            ' credits give 135, formatted again as currency.
            data.AddOrUpdate("Total_Amount", FormatCurrency(NzDec(data(R.Sale_Amount), 0) - NzDec(data(R.Credit_Amount), 0)), False)

            ' Returning the same dictionary that was passed in lets a caller use the result
            ' directly or keep its own reference; both point to the updated data.
            Return data

        End Function

        ''' <summary>
        ''' Each call builds a new dictionary, so a caller that changes the result does not affect
        ''' later calls. Keys are x-prefixed field names and values are Response property names
        ''' taken from R. Because the values come from R, the Visa DS rows hold the Ds spelling of
        ''' the property, for example Visa_Ds_Sale_Count. The EWic rows are the only ones that use
        ''' literal strings.
        ''' </summary>
        Public Shared Function ReportBatchResponseMapping() As solvodexDictionary
            ' Each pair goes through the collection initializer, which calls the dictionary's Add
            ' once per entry in the order listed here.
            Return New solvodexDictionary From {
                {"xBatch", R.Batch},
                {"xBatchDate", R.Batch_Date},
                {"xBatchTime", R.Batch_Time},
                {"xTotalCount", R.Total_Count},
                {"xTotalAmount", R.Total_Amount},
                {"xSaleCount", R.Sale_Count},
                {"xSaleAmount", R.Sale_Amount},
                {"xCreditCount", R.Credit_Count},
                {"xCreditAmount", R.Credit_Amount},
                {"xDebitCount", R.Debit_Count},
                {"xDebitAmount", R.Debit_Amount},
                {"xVisaMcDiscCount", R.Visa_MC_Disc_Count},
                {"xVisaMcDiscAmount", R.Visa_MC_Disc_Amount},
                {"xCreditCardCount", R.Credit_Card_Count},
                {"xCreditCardAmount", R.Credit_Card_Amount},
                {"xEMVPinCount", R.EMV_Pin_Count},
                {"xEMVPinAmount", R.EMV_Pin_Amount},
                {"xEBTCount", R.EBT_Count},
                {"xEBTAmount", R.EBT_Amount},
                {"xAmexCount", R.Amex_Count},
                {"xAmexAmount", R.Amex_Amount},
                {"xVisaSaleCount", R.Visa_Sale_Count},
                {"xVisaSaleAmount", R.Visa_Sale_Amount},
                {"xVisaCreditCount", R.Visa_Credit_Count},
                {"xVisaCreditAmount", R.Visa_Credit_Amount},
                {"xVisaDSSaleCount", R.Visa_DS_Sale_Count},
                {"xVisaDSSaleAmount", R.Visa_DS_Sale_Amount},
                {"xVisaDSCreditCount", R.Visa_DS_Credit_Count},
                {"xVisaDSCreditAmount", R.Visa_DS_Credit_Amount},
                {"xMCSaleCount", R.MC_Sale_Count},
                {"xMCSaleAmount", R.MC_Sale_Amount},
                {"xMCCreditCount", R.MC_Credit_Count},
                {"xMCCreditAmount", R.MC_Credit_Amount},
                {"xDiscoverSaleCount", R.Discover_Sale_Count},
                {"xDiscoverSaleAmount", R.Discover_Sale_Amount},
                {"xDiscoverCreditCount", R.Discover_Credit_Count},
                {"xDiscoverCreditAmount", R.Discover_Credit_Amount},
                {"xDinersSaleCount", R.Diners_Sale_Count},
                {"xDinersSaleAmount", R.Diners_Sale_Amount},
                {"xDinersCreditCount", R.Diners_Credit_Count},
                {"xDinersCreditAmount", R.Diners_Credit_Amount},
                {"xAmexSaleCount", R.Amex_Sale_Count},
                {"xAmexSaleAmount", R.Amex_Sale_Amount},
                {"xAmexCreditCount", R.Amex_Credit_Count},
                {"xAmexCreditAmount", R.Amex_Credit_Amount},
                {"xEBTSaleCount", R.EBT_Sale_Count},
                {"xEBTSaleAmount", R.EBT_Sale_Amount},
                {"xEBTCreditCount", R.EBT_Credit_Count},
                {"xEBTCreditAmount", R.EBT_Credit_Amount},
                {"xEwicSaleCount", "EWic_Sale_Count"},
                {"xEwicSaleAmount", "EWic_Sale_Amount"},
                {"xEwicCreditCount", "EWic_Credit_Count"},
                {"xEwicCreditAmount", "EWic_Credit_Amount"},
                {"xDebitSaleCount", R.Debit_Sale_Count},
                {"xDebitSaleAmount", R.Debit_Sale_Amount},
                {"xDebitCreditCount", R.Debit_Credit_Count},
                {"xDebitCreditAmount", R.Debit_Credit_Amount},
                {"xEMVPinSaleCount", R.EMV_Pin_Sale_Count},
                {"xEMVPinSaleAmount", R.EMV_Pin_Sale_Amount},
                {"xEMVPinCreditCount", R.EMV_Pin_Credit_Count},
                {"xEMVPinCreditAmount", R.EMV_Pin_Credit_Amount}
            }
        End Function

#End Region

#Region " Reference "

        ''' <summary>
        ''' Each shared read-only field holds the name of one Response property, computed once when
        ''' R is first touched. The lambda is converted to an Expression(Of Func(Of Response,
        ''' String)); its Body is cast to MemberExpression and Member.Name gives the property name.
        ''' The compiler checks that the property exists, so a rename cannot leave a stale key
        ''' unnoticed. If a lambda body were anything other than a direct property access,
        ''' DirectCast would throw during type initialization, and every field of R would then be
        ''' unusable.
        ''' </summary>
        Public NotInheritable Class R
            ''' <summary>
            ''' This yields "Batch"; each following field repeats the same pattern for one property.
            ''' </summary>
            Public Shared ReadOnly Batch As String = DirectCast(CType(Function(x As Response) x.Batch, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Batch_Date As String = DirectCast(CType(Function(x As Response) x.Batch_Date, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Batch_Time As String = DirectCast(CType(Function(x As Response) x.Batch_Time, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' These Total, Sale and Credit names are the keys that AddBatchTotals writes as
            ''' overall results and also reads back when forming Total_Count and Total_Amount.
            ''' </summary>
            Public Shared ReadOnly Total_Amount As String = DirectCast(CType(Function(x As Response) x.Total_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Total_Count As String = DirectCast(CType(Function(x As Response) x.Total_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Sale_Count As String = DirectCast(CType(Function(x As Response) x.Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Credit_Count As String = DirectCast(CType(Function(x As Response) x.Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Amount As String = DirectCast(CType(Function(x As Response) x.Debit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Count As String = DirectCast(CType(Function(x As Response) x.Debit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' Combined Visa, MC and Discover names are exposed for the mapping only; no code in
            ''' this class computes them.
            ''' </summary>
            Public Shared ReadOnly Visa_MC_Disc_Amount As String = DirectCast(CType(Function(x As Response) x.Visa_MC_Disc_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_MC_Disc_Count As String = DirectCast(CType(Function(x As Response) x.Visa_MC_Disc_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Credit_Card_Amount As String = DirectCast(CType(Function(x As Response) x.Credit_Card_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Credit_Card_Count As String = DirectCast(CType(Function(x As Response) x.Credit_Card_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Amount As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Count As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Amount As String = DirectCast(CType(Function(x As Response) x.EBT_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Count As String = DirectCast(CType(Function(x As Response) x.EBT_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Amount As String = DirectCast(CType(Function(x As Response) x.Amex_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Count As String = DirectCast(CType(Function(x As Response) x.Amex_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' The Visa, MC, Discover and Amex sale and credit fields from here onward are the
            ''' inputs that AddBatchTotals reads for its per-brand and overall sums.
            ''' </summary>
            Public Shared ReadOnly Visa_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Visa_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Visa_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Visa_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Visa_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' The field is named with DS, but the lambda targets the Ds property, so the string
            ''' value is Visa_Ds_Sale_Count. Code that compares against a literal must use the
            ''' property's spelling, not the field's. The same holds for the next three fields.
            ''' </summary>
            Public Shared ReadOnly Visa_DS_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Visa_Ds_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_DS_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Visa_Ds_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_DS_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Visa_Ds_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Visa_DS_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Visa_Ds_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly MC_Sale_Count As String = DirectCast(CType(Function(x As Response) x.MC_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly MC_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.MC_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly MC_Credit_Count As String = DirectCast(CType(Function(x As Response) x.MC_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly MC_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.MC_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Discover_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Discover_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Discover_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Discover_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Discover_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Discover_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Discover_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Discover_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Amex_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Amex_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Amex_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Amex_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Amex_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            ''' <summary>
            ''' EBT, Debit and EMV Pin names are used as mapping targets only; AddBatchTotals leaves
            ''' these families out of its sums.
            ''' </summary>
            Public Shared ReadOnly EBT_Sale_Count As String = DirectCast(CType(Function(x As Response) x.EBT_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.EBT_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Credit_Count As String = DirectCast(CType(Function(x As Response) x.EBT_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EBT_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.EBT_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Debit_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Debit_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Debit_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Debit_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Debit_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Sale_Count As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Credit_Count As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly EMV_Pin_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.EMV_Pin_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name


            ''' <summary>
            ''' Diners names appear in the response mapping, but the Diners figures are not part of
            ''' any total that AddBatchTotals computes.
            ''' </summary>
            Public Shared ReadOnly Diners_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Diners_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Diners_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Diners_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Diners_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Diners_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Diners_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Diners_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name

            ''' <summary>
            ''' CB, JCB, Gift and the Other families follow the same sale and credit, count and
            ''' amount pattern as the card brands above.
            ''' </summary>
            Public Shared ReadOnly CB_Sale_Count As String = DirectCast(CType(Function(x As Response) x.CB_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly CB_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.CB_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly CB_Credit_Count As String = DirectCast(CType(Function(x As Response) x.CB_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly CB_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.CB_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name

            Public Shared ReadOnly JCB_Sale_Count As String = DirectCast(CType(Function(x As Response) x.JCB_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly JCB_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.JCB_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly JCB_Credit_Count As String = DirectCast(CType(Function(x As Response) x.JCB_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly JCB_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.JCB_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name

            Public Shared ReadOnly Gift_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Gift_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Gift_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Gift_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Gift_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Gift_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Gift_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Gift_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name

            Public Shared ReadOnly Other_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Other_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Other_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Other_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Other_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name

            ''' <summary>
            ''' Check has only sale entries, matching Response, which declares no Check credit
            ''' properties.
            ''' </summary>
            Public Shared ReadOnly Check_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Check_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Check_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Check_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name

            ''' <summary>
            ''' Other2 mirrors Other with its own four names; each field resolves to the property
            ''' spelled exactly as in Response.
            ''' </summary>
            Public Shared ReadOnly Other2_Sale_Count As String = DirectCast(CType(Function(x As Response) x.Other2_Sale_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other2_Sale_Amount As String = DirectCast(CType(Function(x As Response) x.Other2_Sale_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other2_Credit_Count As String = DirectCast(CType(Function(x As Response) x.Other2_Credit_Count, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly Other2_Credit_Amount As String = DirectCast(CType(Function(x As Response) x.Other2_Credit_Amount, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name

        End Class

#End Region

#End Region

    End Class

End Class
End Namespace
