''' <summary>
''' Two enumerations whose values are counted from zero in declaration order. The first lists the
''' HTTP verbs: bracketed names let keywords such as Get be used, and each name's ToString text
''' matches its verb. The second is the gateway command list, where most names join a family prefix
''' and an action.
''' </summary>
Public Enum EnumHttpMethod
    [GET]
    [HEAD]
    [POST]
    [PUT]
    [PATCH]
    [DELETE]
    [OPTIONS]
    [TRACE]
End Enum
Namespace xGateway
''' <summary>
''' Each value is the member's position, so every number depends on all members above it: None is 0,
''' CC_Sale 1 and Check_Sale 14. Stored or transmitted numbers match only while no member is
''' inserted, removed or reordered.
''' </summary>
Public Enum EnumCommandType

    ''' <summary>
    ''' Zero, so an unassigned command field reads as None.
    ''' </summary>
    None

    CC_Sale
    CC_AuthOnly
    CC_Capture

    CC_PostAuth
    CC_VoidRelease

    CC_Credit
    CC_Void
    CC_CreditVoid
    CC_Refund
    CC_Save
    CC_VoidRefund
    CC_Settle
    CC_Balance

    ''' <summary>
    ''' The Check family starts at 14, right after the thirteen CC members.
    ''' </summary>
    Check_Sale
    Check_Credit
    Check_Void
    Check_Save
    Check_Refund
    Check_VoidRefund

    Report_Approved
    Report_Declined
    Report_Log
    Report_All
    Report_Auth
    Report_Transaction
    Report_Transactions
    Report_Liability
    Report_RequestResponse

    Report_GiftApproved
    Report_GiftSummary
    Report_GiftDetailed

    Report_Batch
    Report_Close
    Report_CurDay
    Report_PrevDay
    Report_ThirdDay
    Report_EBTWApl

    ''' <summary>
    ''' Ebtfs, Ebtcb and Ebtw each keep their own actions, so an action such as Void appears once
    ''' per family.
    ''' </summary>
    Ebtfs_AuthOnly
    Ebtfs_Sale
    Ebtfs_Return
    Ebtfs_Credit
    Ebtfs_Balance
    Ebtfs_Voucher
    Ebtfs_Void

    Ebtcb_AuthOnly
    Ebtcb_Cash
    Ebtcb_Sale
    Ebtcb_Balance
    Ebtcb_Void

    Ebtw_AuthOnly
    Ebtw_Capture
    Ebtw_Sale
    Ebtw_Balance
    Ebtw_Voucher
    Ebtw_Void

    Fraud_Submit
    Fraud_ReSubmit
    Fraud_Adjust
    Fraud_Save

    Gift_Issue
    Gift_Redeem
    Gift_Balance
    Gift_AddCard
    Gift_Deactivate
    Gift_Activate
    PrepaidGift_Activate
    PrepaidGift_Deactivate
    PrepaidGift_Reload
    PrepaidGift_ReloadVoid

    Admin_GiftAddCard
    Gift_Expire

    Grant_Void
    Grant_Recommendation

    Trn_Signature

    EMV_CAPK
    File_EMVRead

    OOS_Validate

    Report_RecentBatches

    EMV_AID

    CC_Encrypt

    Cash_Sale

    CC_Adjust
    CC_Authenticate3D

    Device_SendData
    Device_GetData
    Device_GetSignature
    Device_GetFormEvent
    Device_ShowWelcomeScreen
    Device_Download
    Device_GetScreenshot
    Device_GetSignatureData
    Device_ShowItems
    Device_Initialize
    Device_PromptForConfirmation

    Report_MerMCC
    ERP_UpdateStatus
    ERP_FulfillOrder
    ERP_CancelOrder

    Settle_Closed

    Check_Adjust

    L3

    Xfer_Out
    Xfer_In

    Admin_BuildResponseOutgoing

    Report_Net

    Xfer_Void
    Xfer_Refund

    CC_Uncapture

    Report_Related

    Settle_GetUnsettledBatches
    Settle_Batch

    Report_GetUnsettledBatches
    Settle_ClearingFile

    Settle_GetUnprocessedClearingFiles
    Settle_ProcessAckFile

    CC_Lookup

    EbtOnline_Initiate
    EbtOnline_Balance
    EbtOnline_FsSale
    EbtOnline_CbSale
    EbtOnline_Refund
    EbtOnline_Void

    CC_SplitCapture

    Report_InProgressTransactions

    Admin_FieldEdit
    Admin_SetError

    CC_AuthClose

    Crypto_Initiate
    ''' <summary>
    ''' New members go at the end of the list, so existing numbers stay unchanged.
    ''' </summary>
    Crypto_Sale

    ''' <summary>
    ''' Commands of the payment engine and of the programs and devices it works with.
    ''' </summary>
    Device_GetNoWait
    ''' <summary>
    ''' From here on, names drop the family_action pattern and mix casing; Enum.Parse matches these
    ''' names exactly only unless ignoreCase is passed.
    ''' </summary>
    UpdateItems
    getEBTWbalance
    setEBTWbalance
    AVS_ONLY
    eWic_OfflineSale
    xGetAplUrls
    eplclient
    RefundEBTCash
    GiftIssueReturn
    GiftIssueVoidReturn
    IssueReversal
    IssueVoidPostAuth
    IssueVoidTipAdj
    LeadAuth
    GetManagementData
    PaySimpleSale
    PaySimpleAuth
    PaySimpleBalanceInquiry
    PaySimpleCredit
    PontoOptimumCalculatePoints
    PontoOptimumRedeemPoints
    PontoVasPatientLoyaltyIssuance
    PontoVasPoints
    PontoVasRedeemerIssuance
    PontoVasRefund
    PontoVasRevoke
    PontoVasVoucherRedemption
    PontoVasVoucherRefund
    PontoVasVoucherRevoke
End Enum
End Namespace
